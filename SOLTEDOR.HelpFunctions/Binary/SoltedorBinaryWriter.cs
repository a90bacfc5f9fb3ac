using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Text;

namespace SOLTEDOR.HelpFunctions.Tools.Binary
{
    /// <summary>
    /// BinaryWriter für die Geräte-Datenformate, Gegenstück zu SoltedorBinaryReader.
    /// Hat bewusst kein eigenes Write(string): SoltedorAddress wandelt sich implizit in string,
    /// soll aber über Write(ISoltedorBinaryCompatible) binär geschrieben werden.
    /// </summary>
    public class SoltedorBinaryWriter : BinaryWriter
    {
        public SoltedorBinaryWriter(Stream output) : base(output, Encoding.GetEncoding(28591))
        {
        }

        public void Write(ISoltedorBinaryCompatible obj)
        {
            obj.BuildByteData(this);
        }

        /// <summary>
        /// Bit 0 wird das höchstwertige Bit des ersten Bytes (TypConvertierungen.BitArrayToByteArray).
        /// </summary>
        public void Write(BitArray bits)
        {
            Write(TypConvertierungen.BitArrayToByteArray(bits));
        }

        /// <summary>
        /// Füllt mit Null-Bytes auf, bis der Strom totalLength Bytes lang ist.
        /// </summary>
        public void FillWithZeroToLength(int totalLength)
        {
            while (BaseStream.Position < totalLength)
            {
                Write((byte)0);
            }
        }

        /// <summary>
        /// Schreibt value in count Bytes, little-endian.
        /// </summary>
        public void WriteIntAsBytes(int value, int count)
        {
            for (int i = 0; i < count; i++)
            {
                Write((byte)(value >> (8 * i)));
            }
        }

        /// <summary>
        /// Schreibt die Ziffern als ASCII, links mit '0' auf count Zeichen aufgefüllt.
        /// </summary>
        public void WriteNumberAsAsciiDigits(string digits, int count)
        {
            WriteAsciiAsBytes(digits.PadLeft(count, '0'), count);
        }

        /// <summary>
        /// Schreibt den Text als ASCII in ein Feld von genau count Bytes (Rest mit 0 aufgefüllt).
        /// </summary>
        public void WriteAsciiAsBytes(string text, int count)
        {
            byte[] field = new byte[count];
            byte[] ascii = Encoding.ASCII.GetBytes(text);
            Array.Copy(ascii, field, Math.Min(ascii.Length, count));
            Write(field);
        }

        /// <summary>
        /// Schreibt den Text in ein Feld von count Bytes, das mit mindestens einem Null-Byte endet.
        /// </summary>
        public void WriteNullTerminatedAsciiString(string text, int count)
        {
            WriteAsciiAsBytes(text.Length < count ? text : text.Substring(0, count - 1), count);
        }

        public void WriteIPAddress(string ip)
        {
            Write(IPAddress.Parse(ip).GetAddressBytes());
        }

        public void WritePort(ushort port)
        {
            Write(port);
        }

        /// <summary>
        /// Schreibt die Anzahl der Intervalle zu minutesPerStep Minuten seit 1970 in byteCount Bytes.
        /// </summary>
        /// <param name="doFloor">abrunden statt aufrunden, siehe TypConvertierungen.DateTimeToMinuteIntervals</param>
        public void WriteDateTimeInMinutes(DateTime value, int byteCount, int minutesPerStep, bool doFloor = false)
        {
            WriteIntAsBytes((int)TypConvertierungen.DateTimeToMinuteIntervals(value, minutesPerStep, doFloor), byteCount);
        }
    }
}
