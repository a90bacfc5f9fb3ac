/*
 * Represents a SOLTEDOR address: one type byte plus a serial, normally four bytes, which makes
 * five bytes on the wire. It converts between that binary form, byte arrays and hex text of the
 * form TT.SS.SS.SS.SS, and implicit conversions let a string and an address stand in for each
 * other. Equality and hashing compare the type and the serial content. The broadcast checks look
 * for a four-byte serial with every byte 0xFF.
 */
using System;
using System.Text;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums;

namespace SOLTEDOR.Dialogs
{
    [Serializable]
    public class SoltedorAddress : SoltedorBinaryBase
    {
        public byte AddressType
        {
            get;
            set;
        }

        /// <summary>
        /// Four bytes by default and as read by FillFromByteData, but the byte[] and string
        /// constructors keep whatever length they are given.
        /// </summary>
        public byte[] Serial
        {
            get;
            set;
        }

        public SoltedorAddress()
        {
            this.AddressType = 0x00;
            this.Serial = new byte[4];
        }

        public SoltedorAddress(byte typ, byte[] serial)
            : this()
        {
            this.AddressType = typ;
            this.Serial = serial;
        }

        /// <summary>
        /// Both strings are hex. The type must fit in one byte, so values above FF make
        /// Convert.ToByte throw an OverflowException.
        /// </summary>
        public SoltedorAddress(string typ, string serial)
            : this()
        {
            this.AddressType = Convert.ToByte(typ, 16);
            this.Serial = TypConvertierungen.HexStringToByteArray(serial);
        }

        /// <summary>
        /// Characters 0 and 1 give the type, character 2 is skipped as a separator, and the text
        /// from index 3 on goes to the serial. Null, empty or text of up to three characters keeps
        /// type 0 and four zero bytes.
        /// </summary>
        public SoltedorAddress(string address)
            : this()
        {
            if (!string.IsNullOrEmpty(address) && address.Length > 3)
            {
                this.AddressType = Convert.ToByte(address.Substring(0, 2), 16);
                this.Serial = TypConvertierungen.HexStringToByteArray(address.Substring(3));
            }
        }

        public string GetTypeAsString()
        {
            return TypConvertierungen.ByteToHexString(this.AddressType);
        }

        public int GetSerialAsHexInt()
        {
            return Convert.ToInt32(this.GetSerialAsString(), 16);
        }

        public string GetSerialAsString()
        {
            return TypConvertierungen.ByteArrayToHexString(this.Serial, false, '.');
        }

        /// <summary>
        /// Two addresses are equal when their type bytes match and ArrayHelper reports the serials
        /// equal. Any other object, and null, is unequal.
        /// </summary>
        public override bool Equals(object obj)
        {
            SoltedorAddress adr = obj as SoltedorAddress;

            if (adr == null)
            {
                return false;
            }

            if (adr.AddressType != this.AddressType)
            {
                return false;
            }

            return ArrayHelper.ArraysAreEqual(adr.Serial, this.Serial);
        }

        /// <summary>
        /// Combines the serial text with the type byte, so equal addresses hash alike as long as
        /// equal serials format to the same text.
        /// </summary>
        public override int GetHashCode()
        {
            return this.GetSerialAsString().GetHashCode() ^ AddressType;
        }

        /// <summary>
        /// Gives the type as two hex digits, a dot, then the serial bytes in hex separated by dots.
        /// ToStringAsIdentityValue builds the same text.
        /// </summary>
        public override string ToString()
        {
            var builder = new StringBuilder();

            builder.Append(this.AddressType.ToString("X2"));
            builder.Append(".");
            builder.Append(TypConvertierungen.ByteArrayToHexString(this.Serial, false, '.'));

            return builder.ToString();
        }

        /// <summary>
        /// Gibt eine kurze Version der Adresse im Format (Typ.Serial) zurück.
        /// </summary>
        public string ToStringAsIdentityValue()
        {
            var builder = new StringBuilder();

            builder.Append(this.AddressType.ToString("X2"));
            builder.Append(".");
            builder.Append(this.GetSerialAsString());

            return builder.ToString();
        }

        /// <summary>
        /// Gibt true wenn es sich um eine Master-Broadcast-Adresse handelt, sonst false
        /// </summary>
        public bool IsMasterBroadcastAddress()
        {
            // A master broadcast needs both the broadcast serial and address type 1.
            if (this.IsBroadcastAddress() == false) return false;
            if (AddressType != 1) return false;
            return true;
        }


        /// <summary>
        /// Gibt true wenn es sich um eine Broadcast-Adresse handelt, sonst false
        /// </summary>
        public bool IsBroadcastAddress()
        {
            // Only a serial of exactly four bytes, all 0xFF, counts. An all-0xFF serial of any
            // other length does not.
            if (Serial.Length != 4) return false;

            foreach (byte b in Serial)
            {
                if (b != 0xff) return false;
            }
            return true;
        }

        /// <summary>
        /// Erstellt eine neue SOLTEDOR-Adresse aus einem Byte-Array.
        /// Im Byte-Array muss die Länge exakt 5 Bytes haben und der Adresstyp
        /// an der ersten Stelle im Array stehen.
        /// </summary>
        /// <param name="arr">Byte-Array, das SOLTEDOR-Adresse im Format als Byte-Array enthält</param>
        public static SoltedorAddress FromByteArray(byte[] arr)
        {
            // Requiring five bytes guarantees the sliced serial is exactly four bytes long.
            if (arr.Length != 5)
            {
                throw new ArgumentException("Die Länge des Byte-Arrays muss 5 sein.", "arr");
            }

            SoltedorAddress adr = new SoltedorAddress();
            adr.AddressType = arr[0];
            adr.Serial = ArrayHelper.SliceArrayToEnd(arr, 1);

            return adr;
        }

        /// <summary>
        /// Expects a serial of at most four bytes. A longer serial makes BlockCopy throw, and a
        /// shorter one leaves trailing zero bytes.
        /// </summary>
        internal byte[] ToByteArray()
        {
            var bytes = new byte[5];

            bytes[0] = this.AddressType;
            Buffer.BlockCopy(this.Serial, 0, bytes, 1, this.Serial.Length);

            return bytes;
        }

        /// <summary>
        /// Writes the type first and then the serial as stored, matching the order FillFromByteData
        /// reads back.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.AddressType);
            writer.Write(this.Serial);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.AddressType = reader.ReadByte();
            // Always reads four serial bytes, whatever length the serial had when it was written.
            this.Serial = reader.ReadBytes(4);
        }

        public static implicit operator string(SoltedorAddress address)
        {
            // A null address turns into the text NotSet instead of throwing.
            return address == null ? "NotSet" : address.ToStringAsIdentityValue();
        }

        public static implicit operator SoltedorAddress(string address)
        {
            // Goes through the string constructor, so short or empty text gives a zero address
            // rather than an exception.
            return new SoltedorAddress(address);
        }
    }
}
