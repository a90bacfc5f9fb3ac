using System;
using System.Text;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Packet
{
    /// <summary>
    /// Klasse für ein Datenpaket für SOLTEDOR. Es besitzt eine Empfänger-, Absenderadresse,
    /// die eigentlichen SOLTEDOR Daten, welche detailliert in SOLTEDORDialog dekodiert/enkodiert werden
    /// und eventuell eine Signatur.
    /// </summary>
    public class SoltedorPacket : SoltedorBinaryBase
    {
        /// <summary>
        /// Die Adresse des Empfängers (Targetadresse)
        /// </summary>
        public SoltedorAddress Target
        {
            get;
            set;
        }

        /// <summary>
        /// Die Adresse des Senders (Source-Adresse)
        /// </summary>
        public SoltedorAddress Source
        {
            get;
            set;
        }

        /// <summary>
        /// Welche Art des Pakets, durch die Dioalg ausgelöst wird.
        /// (HF, LF, Internal, RS485, UDP, RouteReply, RouteRequestpacket)
        /// 
        /// Das Packet type sagt auch, ob es sich hierbei um einen Dialog aus einem Request handelt oder
        /// um einen Dialog eines Response-Pakets.
        /// </summary>
        public PacketType PacketType { get; set; }

        /// <summary>
        /// Legt fest, wie lange der SOLTEDOR Master warten will, bis das Paket vom Empfänger komplett verarbeitet wurde
        /// Angabe in 50ms Schritten
        /// 1 = 50ms, 2 = 100ms, 3 = 150ms, ..., <=127
        /// </summary>
        public byte Timeout { get; set; }

        /// <summary>
        /// Länge der nachfolgenden Kommando Daten (ohne Nonce, Signatur), 
        /// inkl 1 Byte Dialog Kommando, 1 Byte für Dialog Länge Feld
        /// </summary>
        public byte Len { get; set; }


        /// <summary>
        /// True when the Response flag is set in PacketType.
        /// </summary>
        public bool IsResponse
        {
            get
            {
                return this.PacketType.HasFlag(PacketType.Response);
            }
        }

        public int TimeoutInMilliseconds
        {
            // Example: a Timeout of 20 gives 1000 ms.
            get { return this.Timeout * 50; }
        }

        /// <summary>
        /// Die Zufallszahlen für die Signatur (optional)
        /// </summary>
        public byte[] Nonce
        {
            get;
            set;
        }

        /// <summary>
        /// Die eigentlichen Daten des Dialoges. Hierbei handelt es sich um die Rohdaten,
        /// welche nachher in SOLTEDORDialog dekodiert/encodiert werden.
        /// </summary>
        public byte[] Data
        {
            get;
            set;
        }

        /// <summary>
        /// Die gesamte Signatur(optional)
        /// </summary>
        public byte[] Signature
        {
            get;
            set;
        }

        /// <summary>
        /// Das gesamte Paket im ByteArray enkodiert
        /// </summary>
        public byte[] RawPacket
        {
            get;
            set;
        }

        /// <summary>
        /// Standard-Konstruktor ohne Argumente
        /// </summary>
        public SoltedorPacket()
        {
            this.Data = new byte[0];
            this.Signature = new byte[0];
            this.RawPacket = new byte[0];
            this.Nonce = new byte[0];

            this.Source = new SoltedorAddress();
            this.Target = new SoltedorAddress();
        }

        public void ReadRawPacket()
        {
            this.FillFromByteData(this.RawPacket);
        }


        /// <summary>
        /// Schreibt die Byte-Repräsentation dieses Paketes
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Target);
            writer.Write(this.Source);
            writer.Write((byte)this.PacketType);
            writer.Write(this.Timeout);

            int nonceLen = 0;
            int sigLen = 4;
            if (this.PacketType.HasFlag(PacketType.Encrypted))
            {
                nonceLen = 24;
                sigLen = 16;
            }

            // Len counts the fixed nonce and signature sizes, not the actual lengths of the
            // arrays. Example: 10 data bytes in an encrypted packet give 10 + 24 + 16 = 50.
            this.Len = (byte)(this.Data.Length + sigLen + nonceLen);

            writer.Write(this.Len);

            if (this.Nonce != null && this.Nonce.Length > 0)
            {
                writer.Write(this.Nonce);
            }

            writer.Write(this.Data);

            if (this.Signature != null && this.Signature.Length > 0)
            {
                writer.Write(this.Signature);
            }
        }

        /// <summary>
        /// Füllt dieses Paket-Objekt anhand der gelesenen Bytes
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.Target = new SoltedorAddress();
            reader.ReadObject(this.Target);

            this.Source = new SoltedorAddress();
            reader.ReadObject(this.Source);

            this.PacketType = (PacketType)reader.ReadByte();
            this.Timeout = reader.ReadByte();
            this.Len = reader.ReadByte();

            int nonceLen = 0;
            int sigLen = 4;
            if (this.PacketType.HasFlag(PacketType.Encrypted))
            {
                nonceLen = 24;
                sigLen = 16;
                this.Nonce = reader.ReadBytes(nonceLen);
            }

            // A Len smaller than the nonce and signature allowance makes this negative, and
            // ReadBytes then throws.
            int len = this.Len - sigLen - nonceLen;

            this.Data = reader.ReadBytes(len);

            this.Signature = reader.ReadBytes(sigLen);
        }

        public static SoltedorPacket FromByteArray(byte[] arr)
        {
            SoltedorPacket newPacket = new SoltedorPacket();

            // Eleven to 256 bytes are accepted. The ten bytes of the two addresses alone are not
            // enough.
            if (arr.Length > 256 || arr.Length <= 10)
            {
                throw new ArgumentException(string.Format("ByteArray too big or to small. (SOLTEDOR Header missing) Size: {0} Bytes", arr.Length), "arr");
            }

            newPacket.RawPacket = arr;
            newPacket.FillFromByteData(arr);

            return newPacket;
        }

        /// <summary>
        /// Verarbeitet die Rohdaten, sodass ein lesbarer String für den Benutzer
        /// mit dargestellt werden kann.
        /// </summary>
        public string AsReadableByteString()
        {
            var b = new StringBuilder();
            this.AppendWithDelimiter(b, this.Target, '.');
            this.AppendWithDelimiter(b, this.Source, '.');
            string packetType = "--";
            if (this.PacketType != PacketType.PacketNotInitialized)
            {
                packetType = TypConvertierungen.ByteToHexString((byte)this.PacketType);
            }
            this.AppendWithDelimiter(b, packetType, '.');
            this.AppendWithDelimiter(b, this.Timeout, '.');
            this.AppendWithDelimiter(b, this.Len, '.');
            if (this.PacketType.HasFlag(PacketType.Encrypted))
            {
                this.AppendWithDelimiter(b, this.Nonce, '.');
            }
            this.AppendWithDelimiter(b, this.Data, '.');
            b.Append(TypConvertierungen.ByteArrayToHexString(this.Signature, false, '.'));


            return b.ToString();
        }

        private void AppendWithDelimiter(StringBuilder sb, string data, char delimiter)
        {
            sb.Append(data);
            sb.Append(delimiter);
        }

        private void AppendWithDelimiter(StringBuilder sb, byte data, char delimiter)
        {
            sb.Append(TypConvertierungen.ByteToHexString(data));
            sb.Append(delimiter);
        }

        private void AppendWithDelimiter(StringBuilder sb, byte[] data, char delimiter)
        {
            sb.Append(TypConvertierungen.ByteArrayToHexString(data, false, '.'));
            sb.Append(delimiter);
        }
    }
}
