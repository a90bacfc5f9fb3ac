using System;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Threading;
using Chaos.NaCl;
using DOMHID;
using Microsoft.VisualBasic;
using SOLTEDOR.Box.Crypto;
using SOLTEDOR.Communication;
using SOLTEDOR.Communication.Encryption;
using SOLTEDOR.Communication.Keys;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;
using STKCom2;

namespace dalbevio5
{
    /// <summary>
    /// Das Paket-Modul unter sollebex (014) und dalbevio52 (015). Es baut und entpackt Pakete im Format, das auch
    /// SoltedorPacket (004) und SoltedorCommunicationEncryption (001) lesen und schreiben: Ziel, Quelle, Pakettyp,
    /// Timeout, Len, [Nonce 24], Kommando, Länge, Daten, dann CRC32 (ungekoppelt) oder die 16 Byte Signatur
    /// (gekoppelt: RTI_Signature oder RTI_NonceEnabled, mit RTI_Crypto verschlüsselt, Schlüssel RTI_SharedKey32).
    /// Im DLL_Mode 2 schickt es ein Paket über die übergebene Schnittstelle und gibt die Antwort zurück.
    /// Zahlen, Schlüssel und Daten kommen als Hex-Text; ein gebautes Paket als Zeichenkette, ein Zeichen je Byte.
    /// </summary>
    public class dalbevio
    {
        // Send_PacketData: die Schnittstellen (1 und 2 wie in dalbevio52) und die Fehler (0 = Antwort da).
        const byte InterfaceSerial = 0, InterfaceUsb = 1, InterfaceRf = 2, InterfaceUdp = 3;
        const int SendNoInterface = 1, SendFailed = 2, SendNoReply = 3;

        // xsock meldet eine ausgebliebene Antwort als Fehler: seine Basis plus WSAETIMEDOUT.
        const int XsockTimedOut = unchecked((int)0x80040000) + 10060;

        // Unpack_PacketData: 0 = ok, sonst kein ganzes Paket, falsche Adressen oder falsche Prüfsumme/Signatur.
        const int UnpackNoPacket = 1, UnpackWrongAddress = 2, UnpackBadCheck = 3;

        // Kopf bis einschließlich Len; Len zählt die Bytes danach.
        const int HeaderLength = 13;

        // Funkrahmen: Länge, 7 Byte Kopf (0x80, Flags, Zieltyp, Paketnummer, Sync-Wort der Quelle low/high,
        // Protokollversion), dann das Paket; so liest dalbevio52 die Broadcasts der Schlösser.
        const int RadioHeaderLength = 8;
        byte RadioPacketNumber;

        SoltedorAddress Source = new SoltedorAddress();
        int DataLength;
        string DataHex = "";

        /// <summary>
        /// 1: nur Pakete bauen und entpacken (sollebex); 2: auch senden (dalbevio52).
        /// </summary>
        public int DLL_Mode { get; set; }

        public int RTI_AliveTime { get; set; }
        public byte RTI_Crypto { get; set; }
        public byte RTI_Signature { get; set; }
        public bool RTI_NonceEnabled { get; set; }
        public byte RTI_Interface { get; set; }
        public string RTI_InterfaceData6 { get; set; } = "";
        public string RTI_SharedKey32 { get; set; } = "";
        public string RTI_PublicKey32 { get; set; } = "";

        /// <summary>
        /// Die Schnittstellen für Send_PacketData: talteria.xcomm (seriell, 0), DOMHID.DeviceComm (USB, 1),
        /// STKCom2Dll (Funk, 2: der Stick auf dem Sync-Wort, das dalbevio52 gesetzt hat), sylevio.xsock (UDP, 3).
        /// </summary>
        public object Comm_Object { get; set; }
        public object USB_Object { get; set; }
        public object RF_Object { get; set; }
        public object Socket_Object { get; set; }
        public int RF_SyncWord16 { get; set; }
        public bool ScrollLockEnabled { get; set; }

        public void Set_SourceDevice(byte typ, int snr)
        {
            this.Source = Address(typ, snr);
        }

        /// <summary>
        /// Die Länge der Daten für das nächste Paket; die Adresse wird nicht gebraucht.
        /// </summary>
        public void Set_DataAddr(byte len, int addr = 0)
        {
            this.DataLength = len;
        }

        public void Set_DataHexBuf(string hex)
        {
            this.DataHex = hex ?? "";
        }

        /// <summary>
        /// Der nächste Paketzähler, als vorzeichenloser 32-Bit-Wert: &amp;H7FFFFFFF wird &amp;H80000000, -1 wird 0.
        /// </summary>
        public int IncrIntUInt(int v)
        {
            return unchecked(v + 1);
        }

        /// <summary>
        /// Baut das Paket für das Kommando cmd2 ("U" = 0x55, "J6" = 0x4A + 6 * 16 = 0xAA) mit den ersten
        /// Set_DataAddr Bytes aus Set_DataHexBuf. Der Pakettyp bekommt seine Signatur- und Verschlüsselungsbits aus
        /// den RTI-Werten; counter geht in die Nonce. rdata ist die Länge und dann das Paket, ein Zeichen je Byte.
        /// False, wenn weniger Daten da sind als Set_DataAddr sagt oder cmd2 nicht ein oder zwei Zeichen hat.
        /// </summary>
        public bool Build_CommandData(byte dstTyp, int dstSnr, string cmd2, int counter, byte timeout, byte pktType, ref string rdata)
        {
            rdata = "";
            if (this.DataHex.Length < 2 * this.DataLength || string.IsNullOrEmpty(cmd2) || cmd2.Length > 2) return false;

            var routing = new SoltedorRouting
            {
                Address = Address(dstTyp, dstSnr),
                SharedKey = this.RTI_SharedKey32,
                Signature = this.RTI_Signature,
                Nonce = (byte)(this.RTI_NonceEnabled ? 1 : 0),
                Crypto = this.RTI_Crypto,
            };
            var dialog = new RawDialogRequest
            {
                Command = (byte)(cmd2[0] + (cmd2.Length == 2 ? 16 * Convert.ToByte(cmd2.Substring(1), 16) : 0)),
                RawPayload = TypConvertierungen.HexStringToByteArray(this.DataHex.Substring(0, 2 * this.DataLength)),
                Timeout = timeout,
                PacketType = ((PacketType)pktType & ~(PacketType.NonceEncrypted | PacketType.Encrypted)) | routing.PacketType,
            };

            var encryption = new SoltedorCommunicationEncryption();
            encryption.InitEncryption(this.Source, new SoltedorDevice { Routing = routing });
            byte[] packet = encryption.EncryptPacket(dialog, NoncePart.CreateNewNonce(counter)).RawPacket;

            rdata = Chars(new[] { (byte)packet.Length }) + Chars(packet);
            return true;
        }

        public int Unpack_PacketData(byte dstTyp, int dstSnr, string hex, ref byte cmd, ref string retinfo)
        {
            byte stat = 0;
            return Unpack_PacketData(dstTyp, dstSnr, hex, ref cmd, ref stat, ref retinfo);
        }

        /// <summary>
        /// Prüft ein empfangenes Paket von dstTyp/dstSnr an die Quelle aus Set_SourceDevice (Länge, Adressen, CRC32
        /// oder Signatur) und entschlüsselt es. cmd ist das Kommando, stat das Statusbyte der Antwort (das erste
        /// Datenbyte) und retinfo die Daten nach Kommando und Länge als Hex-Text.
        /// </summary>
        public int Unpack_PacketData(byte dstTyp, int dstSnr, string hex, ref byte cmd, ref byte stat, ref string retinfo)
        {
            retinfo = "";
            byte[] raw;
            SoltedorPacket packet;
            try
            {
                raw = TypConvertierungen.HexStringToByteArray(hex);
                if (raw.Length < HeaderLength || raw[HeaderLength - 1] != raw.Length - HeaderLength) return UnpackNoPacket;
                packet = SoltedorPacket.FromByteArray(raw);
            }
            catch (ArgumentException)
            {
                return UnpackNoPacket;
            }
            if (!packet.Target.Equals(this.Source) || !packet.Source.Equals(Address(dstTyp, dstSnr))) return UnpackWrongAddress;

            // Gekoppelt: Nonce und 16 Byte Signatur mit dem Shared Key, sonst die CRC32 am Ende.
            bool signed = packet.PacketType.HasFlag(PacketType.NonceEncrypted);
            byte[] key = signed ? (byte[])(CryptoKey)this.RTI_SharedKey32 : null;
            int checkLength = raw.Length - (signed ? 16 : 4);
            byte[] body = ArrayHelper.SliceArray(raw, 0, checkLength);
            byte[] check = ArrayHelper.SliceArrayToEnd(raw, checkLength);
            if (signed ? key.Length != 32 || !SoltedorCrypto.Verify(check, packet.Nonce, body, key)
                       : !CryptoBytes.ConstantTimeEquals(check, CRC16_32.CRC32_ComputeChecksumBytes(body))) return UnpackBadCheck;

            byte[] data = packet.PacketType.HasFlag(PacketType.Encrypted) ? SoltedorCrypto.Decrypt(packet.Nonce, packet.Data, key) : packet.Data;
            if (data.Length < 2) return UnpackNoPacket;
            cmd = data[0];
            if (data.Length > 2) stat = data[2];
            retinfo = TypConvertierungen.ByteArrayToHexString(ArrayHelper.SliceArrayToEnd(data, 2));
            return 0;
        }

        /// <summary>
        /// CRC16 der Daten auf einem Transponder, wie sie die Transponder-Dateien tragen.
        /// </summary>
        public short CRC16_DataOnTrsp(byte[] b)
        {
            return unchecked((short)CRC16_32.CRC16ComputeChecksum(b));
        }

        public string Create_PublicFromPrivateKey(string privHex)
        {
            return new MontgomeryCurve25519KeyGenerator().CreatePublicFromPrivateKey(privHex);
        }

        public string Create_SharedFromPublicAndPrivateKey(string pubHex, string privHex)
        {
            return new MontgomeryCurve25519KeyGenerator().CreateSharedFromPublicAndPrivateKey(privHex, pubHex);
        }

        /// <summary>
        /// Schickt das Paket (Hex-Text) über die Schnittstelle und gibt die Antwort als Hex-Text in retinfo zurück.
        /// Gewartet wird der Timeout des Pakets (50 ms Schritte) und eine Sekunde für den Weg; über UDP so lange,
        /// wie ReceiveTimeout des xsock sagt. 0 = Antwort da.
        /// </summary>
        public int Send_PacketData(string hex, byte bInterface, ref string retinfo)
        {
            retinfo = "";
            if (this.DLL_Mode != 2) return SendNoInterface;
            byte[] reply;
            try
            {
                byte[] packet = TypConvertierungen.HexStringToByteArray(hex);
                int wait = (packet.Length > 11 ? packet[11] : 0) * 50 + 1000;
                switch (bInterface)
                {
                    case InterfaceSerial when this.Comm_Object is talteria.xcomm comm:
                        reply = SendSerial(comm, packet, wait);
                        break;
                    case InterfaceUsb when this.USB_Object is DeviceComm usb:
                        reply = usb.Write(packet) ? usb.Read(wait) : null;
                        break;
                    case InterfaceRf when this.RF_Object is STKCom2Dll:
                        reply = SendRadio(packet, wait);
                        break;
                    case InterfaceUdp when this.Socket_Object is sylevio.xsock sock:
                        if (!sock.PortOpen) sock.PortOpen = true;
                        sock.Output = Chars(packet);
                        reply = Bytes(sock.xInput);
                        break;
                    default:
                        return SendNoInterface;
                }
            }
            catch (Exception) when (bInterface == InterfaceUdp && Information.Err().Number == XsockTimedOut)
            {
                return SendNoReply;
            }
            catch (Exception)
            {
                return SendFailed;
            }
            if (reply == null || reply.Length == 0) return SendNoReply;
            retinfo = TypConvertierungen.ByteArrayToHexString(reply);
            return 0;
        }

        /// <summary>
        /// Ein Paket sagt seine Länge selbst: 13 Bytes Kopf und dann Len (Byte 12) weitere. Null, wenn es in der
        /// Wartezeit nicht ganz ankommt.
        /// </summary>
        static byte[] SendSerial(talteria.xcomm comm, byte[] packet, int wait)
        {
            if (!comm.PortOpen) comm.PortOpen = true;
            comm.DiscardInBuffer();
            comm.Output = Chars(packet);

            var reply = new StringBuilder();
            var watch = Stopwatch.StartNew();
            Func<bool> complete = () => reply.Length >= HeaderLength && reply.Length >= HeaderLength + Strings.Asc(reply[HeaderLength - 1]);
            while (!complete() && watch.ElapsedMilliseconds < wait)
            {
                Thread.Sleep(10);
                reply.Append(comm.Input);
            }
            return complete() ? Bytes(reply.ToString()) : null;
        }

        /// <summary>
        /// Schickt das Paket in einem Funkrahmen und gibt das Paket aus dem Antwortrahmen zurück; null ohne Antwort.
        /// </summary>
        byte[] SendRadio(byte[] packet, int wait)
        {
            byte[] frame = new byte[RadioHeaderLength + packet.Length];
            frame[0] = (byte)(frame.Length - 1);
            frame[1] = 0x80;
            frame[3] = packet[0];
            frame[4] = ++this.RadioPacketNumber;
            frame[5] = (byte)this.RF_SyncWord16;
            frame[6] = (byte)(this.RF_SyncWord16 >> 8);
            frame[7] = 1;
            packet.CopyTo(frame, RadioHeaderLength);

            byte[] received = new byte[256];
            uint result = STKCom2Dll.STK_SetRFPacketAndSendAndWait(ref frame[0], (ushort)frame.Length, (uint)wait, ref received[0], false, false);
            if (result != 0 || received[0] < RadioHeaderLength) return null;
            return ArrayHelper.SliceArray(received, RadioHeaderLength, received[0] + 1 - RadioHeaderLength);
        }

        static SoltedorAddress Address(byte typ, int snr)
        {
            return new SoltedorAddress(typ, BitConverter.GetBytes(snr).Reverse().ToArray());
        }

        /// <summary>
        /// Ein Zeichen je Byte, wie xcomm, xsock und die Aufrufer (Asc) es lesen.
        /// </summary>
        static string Chars(byte[] bytes)
        {
            return string.Concat(bytes.Select(b => Strings.Chr(b)));
        }

        static byte[] Bytes(string chars)
        {
            return chars.Select(c => (byte)(Strings.Asc(c) & 0xFF)).ToArray();
        }
    }
}
