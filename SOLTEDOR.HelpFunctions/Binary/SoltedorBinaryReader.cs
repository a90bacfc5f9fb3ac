using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Text;

namespace SOLTEDOR.HelpFunctions.Tools.Binary
{
    /// <summary>
    /// BinaryReader für die Geräte-Datenformate: Zahlen little-endian, Text in einer 1-Byte-Kodierung (Latin-1),
    /// damit ReadChar genau ein Byte liest.
    /// </summary>
    public class SoltedorBinaryReader : BinaryReader
    {
        public SoltedorBinaryReader(Stream input) : base(input, Encoding.GetEncoding(28591))
        {
        }

        public bool IsAtEnd()
        {
            return BaseStream.Position >= BaseStream.Length;
        }

        /// <summary>
        /// Füllt das Objekt aus dem Strom und gibt es zurück.
        /// </summary>
        public ISoltedorBinaryCompatible ReadObject(ISoltedorBinaryCompatible obj)
        {
            obj.FillFromByteData(this);
            return obj;
        }

        /// <summary>
        /// Gegenstück zu SoltedorBinaryWriter.Write(BitArray), siehe TypConvertierungen.ByteArrayToBitArray.
        /// </summary>
        public BitArray ReadBitArray(int byteCount)
        {
            return TypConvertierungen.ByteArrayToBitArray(ReadBytes(byteCount));
        }

        /// <summary>
        /// Liest byteCount Bytes als Hex-Text (7 Bytes ergeben 14 Zeichen).
        /// </summary>
        public string ReadHexString(int byteCount)
        {
            return TypConvertierungen.ByteArrayToHexString(ReadBytes(byteCount));
        }

        /// <summary>
        /// Liest ein ASCII-Hex-Zeichen als Zahl.
        /// </summary>
        public byte ReadHexStringAsByte()
        {
            return (byte)ReadHexStringAsInteger(1);
        }

        /// <summary>
        /// Liest charCount ASCII-Hex-Zeichen als Zahl.
        /// </summary>
        public int ReadHexStringAsInteger(int charCount)
        {
            return TypConvertierungen.HexStringToInteger(ReadBytesAsAscii(charCount));
        }

        public int ReadAsciiDigitsAsHex(int charCount)
        {
            return ReadHexStringAsInteger(charCount);
        }

        /// <summary>
        /// Liest charCount ASCII-Dezimalziffern als Zahl.
        /// </summary>
        public int ReadAsciiDigitsAsInteger(int charCount)
        {
            return int.Parse(ReadBytesAsAscii(charCount));
        }

        public string ReadBytesAsAscii(int count)
        {
            return TypConvertierungen.ByteArrayToString(ReadBytes(count));
        }

        /// <summary>
        /// Gegenstück zu SoltedorBinaryWriter.WriteIntAsBytes: count Bytes little-endian.
        /// </summary>
        public int ReadBytesAsInteger(int count)
        {
            byte[] bytes = ReadBytes(count);
            int value = 0;
            for (int i = bytes.Length - 1; i >= 0; i--)
            {
                value = (value << 8) | bytes[i];
            }
            return value;
        }

        /// <summary>
        /// Liest die Anzahl der Intervalle zu minutesPerStep Minuten seit 1970.
        /// </summary>
        public DateTime ReadDateTimeInMinutes(int byteCount, int minutesPerStep)
        {
            return TypConvertierungen.MinuteIntervalToDateTime(ReadBytesAsInteger(byteCount), minutesPerStep);
        }

        public string ReadIPAddressToString()
        {
            return new IPAddress(ReadBytes(4)).ToString();
        }

        public ushort ReadPort()
        {
            return ReadUInt16();
        }

        /// <summary>
        /// Liest ein Textfeld fester Länge; es endet am ersten Null-Byte.
        /// </summary>
        public string ReadString(int length)
        {
            string text = TypConvertierungen.ByteArrayToString(ReadBytes(length));
            int end = text.IndexOf('\0');
            return end < 0 ? text : text.Substring(0, end);
        }
    }
}
