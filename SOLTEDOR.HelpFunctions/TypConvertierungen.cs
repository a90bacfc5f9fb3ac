using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
    /// <summary>
    /// Shared static conversion helpers; every member is stateless except the logger and the
    /// precomputed hex lookup table.
    /// </summary>
    public static class TypConvertierungen
    {
        static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        #region ByteArray und String Konvertierung
        /// <summary>
        /// Returns an empty string for null input or a decoding failure; bytes above 127 come back
        /// as '?' under ASCIIEncoding.
        /// </summary>
        public static string ByteArrayToString(byte[] ByteArray)
        {
            if (ByteArray is null) return "";
            try
            {
                return new ASCIIEncoding().GetString(ByteArray);
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Enthält der übergebene string keine hexadezimalen Zeichen werden alles Zeichen entfernt, die ungleich 0-9 und A-F sind. Groß- und Kleinschreibung ist erlaubt.
        /// </summary>
        /// <param name="hexString"></param>
        /// <returns>Hexadezimaler String, der nur gültige Zeichen enthält.</returns>
        public static string CleanHexString(string hexString)
        {
            // Keeps the original case of each letter; only the test is case-insensitive, so "a1"
            // stays "a1".
            char[] Char_A_F = new char[] { 'A', 'B', 'C', 'D', 'E', 'F' };

            StringBuilder stringBuilder = new StringBuilder();

            // Throws NullReferenceException on null input; an empty string gives an empty result.
            foreach (char c in hexString.ToCharArray())
            {
                if (char.IsDigit(c) == true) // '0'..'9'
                {
                    stringBuilder.Append(c);
                }
                else if (Char_A_F.Contains(char.ToUpperInvariant(c)) == true) // 'A'..'F' or 'a'..'f'
                {
                    stringBuilder.Append(c);
                }
            }

            return stringBuilder.ToString();
        }

        /// <summary>
        /// Interpretert die übergebenen RohDaten als Hex-Zahl.
        /// </summary>
        /// <returns>ASCII-String</returns>
        public static string HexStringToASCIIString(string hexString)
        {
            // Throws ArgumentException for an odd-length string, via HexStringToByteArray.
            byte[] buffer = HexStringToByteArray(hexString);
            return System.Text.Encoding.ASCII.GetString(buffer);
        }

        /// <summary>
        /// ASCII-String in Byte-Array umwandeln
        /// </summary>
        /// <param name="Bytewerte"></param>
        /// <returns></returns>
        public static byte[] StringToByteArray(string Bytewerte)
        {
            // Null or empty input gives null, not an empty array, so callers must check for null.
            if (string.IsNullOrEmpty(Bytewerte)) return null;
            try
            {
                return new ASCIIEncoding().GetBytes(Bytewerte);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// ASCII-String in Byte-Array umwandeln, mit Wunschgröße.
        /// </summary>
        /// <param name="Bytewerte">ASCII-String</param>
        /// <param name="festeLaenge">Gewünschtes Ergebnis Byte-Array Größe</param>
        /// <returns></returns>
        public static byte[] StringToByteArray(string Bytewerte, int festeLaenge)
        {
            // Pads with zero bytes when the string is shorter than festeLaenge. A longer string
            // makes CopyTo throw, because it is never truncated.
            byte[] ArrayReturn = new byte[festeLaenge];
            if (string.IsNullOrEmpty(Bytewerte)) return ArrayReturn;
            StringToByteArray(Bytewerte).CopyTo(ArrayReturn, 0);
            return ArrayReturn;
        }

        static public void PrintArrayAsIntegerValues(IEnumerable myArr)
        {
            foreach (object obj in myArr)
                Console.Write("{0,8}", obj);
            Console.WriteLine();
        }
        #endregion

        #region Hex
        /// <summary>
        /// Erstellt ein vorberechnetes Lookup-Table für HexString zu Byte[] (32Bit)
        /// </summary>
        /// <returns></returns>
        private static uint[] CreateHexByteLookup32Bit()
        {
            // Each entry packs the two hex characters of one byte into a uint: the high digit in
            // the low 16 bits and the low digit in the high 16 bits. Example: for 0x3C, '3' (0x33)
            // goes in the low half and 'C' (0x43) in the high half, giving 0x00430033.
            uint[] lookup32 = new uint[256];
            for (int i = 0; i < 256; i++)
            {
                string s = i.ToString("X2");  // Zahlen als Hex-String: Jede Hex-Zelle auf 2 Ziffer mit fuehrenden Nullen auffuellen.
                lookup32[i] = ((uint)s[0]) + ((uint)s[1] << 16);
            }
            return lookup32;
        }

        /// <summary>
        /// Built once when the class is first used. ByteArrayToHexString only reads it.
        /// </summary>
        private static readonly uint[] _hexLookup32Bit = CreateHexByteLookup32Bit();

        /// <summary>
        /// Konvertiert ein Byte[] in ein Hex-String.
        /// </summary>
        /// <param name="bytes">Input-Daten</param>
        /// <param name="insertChars">Trennzeichen einfügen</param>
        /// <returns></returns>
        public static string ToHexString(this byte[] bytes, bool insertChars = false, char charToInsert = '.')
        {
            return ByteArrayToHexString(bytes, insertChars, charToInsert);
        }

        /// <summary>
        /// Konvertiert ein Byte[] in ein Hex-String.
        /// </summary>
        /// <param name="bytes">Input-Daten</param>
        /// <param name="insertChars">Trennzeichen einfügen</param>
        /// <returns></returns>
        public static string ByteArrayToHexString(this byte[] bytes, bool insertChars = false, char charToInsert = '.')
        {
            // Both null and empty input return "", which also keeps the length formula
            // bytes.Length * 3 - 1 from going negative.
            if (bytes is null) return "";
            if (bytes.Length == 0) return "";
            // Die Länge des Ausgabestrings hängt davon ab, ob wir Trenn-Charakter haben wollen oder nicht.
            // 3 Characters von der Eingabe:
            //       2 Ascii-Chars fuer das Byte, dass in Hex dargestellt werden soll.
            //     + 1 falls der Trennungs-Character zwischendurch kommt.

            int stepWidthsAfterOneByteConvertion = 2;
            // Example: 3 bytes give 6 characters, or 8 with separators ("0A.1B.2C").
            int lengthOfConvertedString = bytes.Length * 2;

            if (insertChars)
            {
                stepWidthsAfterOneByteConvertion = 3;
                lengthOfConvertedString = bytes.Length * 3 - 1; // "-1": Kein Trennungszeichen am Ausgabestring-Ende!
            }

            char[] convertedBuffer = new char[lengthOfConvertedString];

            var lookup32UnsafeP = _hexLookup32Bit;
            for (int i = 0; i < bytes.Length; i++)
            {
                // With separators each byte takes 3 slots, so byte i starts at 3*i and its
                // separator sits at 3*i-1.
                int index = stepWidthsAfterOneByteConvertion * i;
                // Erstes Byte des Arrays "bytes" muss nicht mit Trennzeichen markiert werden.
                if (insertChars && i > 0) 
                {
                    convertedBuffer[index - 1] = charToInsert;
                }

                // Für jedes Byte aus dem Eingabearray erhalten wir zwei Hex-Zeichen, die als Ausgabe erzeugt werden müssen.
                uint lookup = lookup32UnsafeP[bytes[i]];
                // The low 16 bits hold the first (high) hex digit and the high 16 bits hold the
                // second.
                convertedBuffer[index] = ((char)lookup);
                convertedBuffer[index + 1] = ((char)(lookup >> 16));
            }

            return new string(convertedBuffer);
        }

        /// <summary>
        /// Konvertiert ein Byte in ein Hex-String.
        /// </summary>
        /// <returns></returns>
        public static string ByteToHexString(byte Byte)
        {
            return Byte.ToString("X2"); // X - Hexadezimalzahl. 2-stellig. Beispiel: z.B. "0F"
        }
        #endregion

        #region ByteArray Vergleich
        /// <summary>
        /// Vergleicht zwei Byte-Arrays miteinander.
        /// </summary>
        /// <param name="sData1"></param>
        /// <param name="sData2"></param>
        /// <returns></returns>
        public static bool ByteArrayCompare(Byte[] sData1, Byte[] sData2)
        {
            // Null on either side counts as unequal, even when both are null.
            if (sData1 == null || sData2 == null) return false;
            if (sData1.Length != sData2.Length) return false;
            for (int i = 0; i < sData1.Length; i++)
                if (sData1[i] != sData2[i]) return false;
            return true;
        }
        #endregion

        #region Bit zu Byte Konverter ausblenden.
        // Bei dieser Funktion ist letztendlich nur das erste Byte relevant.
        // Alles danach wird einfach wegkonvertiert.
        public static byte BitArrayToByte(BitArray BitArray)
        {
            // Only the first 8 bits are kept. The target is sized to hold every bit, so
            // BitArray.CopyTo does not throw for longer BitArrays.
            var ByteArray = new byte[Math.Max(1, (BitArray.Length + 7) / 8)];
            BitArray.CopyTo(ByteArray, 0);
            return ByteArray[0];
        }

        /// <summary>
        /// Konvertiert ein BitArray in einer ByteArray.
        /// </summary>
        /// <param name="bitArray"></param>
        /// <returns></returns>
        public static byte[] BitArrayToByteArray(BitArray bitArray)
        {
            // The length is rounded up, so a bit count that is not a multiple of 8 fills a last
            // partial byte.
            byte[] ret = Enumerable.Repeat((byte)0, ((bitArray.Length + 7) / 8)).ToArray();
            for (int i = 0; i < bitArray.Length; i++)
            {
                if (bitArray[i])
                {
                    int bytepos = i / 8;
                    // Bit 0 maps to the MSB (0x80) of each byte. This is the reverse of
                    // ByteArrayToBitArray, which maps bit 0 to the LSB, so the two do not
                    // round-trip.
                    int bitpos = 7 - (i % 8);
                    byte part = (byte)(1 << bitpos);
                    ret[bytepos] |= part;
                }
            }
            return ret;
        }

        public static BitArray ByteToBitArray(byte byteValue)
        {
            return ByteArrayToBitArray(new byte[] { byteValue });
        }

        /// <summary>
        /// Konvertiert ein ByteArray in ein BitArray
        /// </summary>
        /// <param name="bytes"></param>
        /// <returns></returns>
        public static BitArray ByteArrayToBitArray(byte[] bytes)
        {
            // BitArray(byte[]) puts the LSB of each byte first.
            return new BitArray(bytes);
        }
        #endregion

        #region Endianness und Strings Konvertierung
        /// <summary>
        /// Konvertiert einen Big-Endian in einen Little-Endian String.
        /// </summary>
        /// <param name="HexString"></param>
        /// <returns></returns>
        public static string BigEndianToLittleEndian(string HexString)
        {
            // Odd length returns null, while HexStringToByteArray throws for the same case.
            if (HexString.Length % 2 != 0) return null;

            StringBuilder tmp = new StringBuilder();
            char[] tmpChar = HexString.ToCharArray();
            // Reverses the order of the byte pairs, not of the characters: "A1B2C3" becomes
            // "C3B2A1".
            for (int i = 1; i < ((HexString.Length) / 2) + 1; i++)
            {
                int tmpIndex = HexString.Length - (2 * i);
                tmp.Append(tmpChar[tmpIndex]);
                tmp.Append(tmpChar[tmpIndex + 1]);
            }
            return tmp.ToString();
        }

        /// <summary>
        /// Konvertiert einen Hex-String in ein Byte-Array. 
        /// </summary>
        /// <param name="hexString"></param>
        /// <returns></returns>
        public static byte[] HexStringToByteArray(string hexString)
        {
            // Throws on null (NullReferenceException) and on odd length. Invalid characters are
            // not rejected.
            if ((hexString.Length % 2) != 0)
                throw new ArgumentException(String.Format(System.Globalization.CultureInfo.InvariantCulture, "The binary key cannot have an odd number of digits: {0}", hexString));

            byte[] HexAsBytes = new byte[hexString.Length / 2];
            for (int index = 0; index < HexAsBytes.Length; index++)
            {
                HexAsBytes[index] = (byte)((GetHexVal(hexString[index << 1]) << 4) + GetHexVal(hexString[(index << 1) + 1]));
            }

            return HexAsBytes;
        }

        /// <summary>
        /// Interpretiert ein Hex-Zeichen in ein Numerischen Integer-Wert.
        /// </summary>
        /// <param name="hex"></param>
        /// <returns></returns>
        private static int GetHexVal(char hex)
        {
            int val = (int)hex;
            // Maps '0'-'9' by subtracting 48, 'A'-'F' by 55 and 'a'-'f' by 87, with no validation.
            // Any other character gives a meaningless value, which is then truncated into the
            // byte.
            return val - (val < 58 ? 48 : (val < 97 ? 55 : 87));
        }

        /// <summary>
        /// Gibt ein Bit aus einem Byte-Array aus.
        /// </summary>
        /// <param name="Input"></param>
        /// <param name="BitNumber"></param>
        /// <returns></returns>
        public static Boolean GetDataBit(Byte[] Input, int BitNumber)
        {
            // Bit numbering is LSB-first within each byte: bit 9 is bit 1 of Input[1].
            return GetDataBit(Input[BitNumber / 8], BitNumber % 8);
        }

        /// <summary>
        /// Gibt ein Bit in einem Byte aus
        /// </summary>
        /// <param name="Byte"></param>
        /// <param name="BitNumber"></param>
        /// <returns></returns>
        public static Boolean GetDataBit(byte Byte, int BitNumber)
        {
            // Evaluates as Byte & (1 << BitNumber), because shift binds tighter than &.
            return (Byte & 1 << BitNumber) > 0;
        }

        /// <summary>
        /// Wandelt Integer-Wert in ein Hex-String um.
        /// </summary>
        /// <param name="IntValue">Integer-Wert</param>
        /// <param name="Laenge">Gewünschte Hex-String länge. Der String wird solange mit führenden Nullen aufgefüllt für die gewählte Länge. (8 = 0x000..)</param>
        /// <returns>Hex-String</returns>
        public static string IntToHexString(int IntValue, int Laenge)
        {
            // A negative IntValue prints in two's complement, for example -1 gives "FFFFFFFF".
            // Laenge only sets a minimum width and never truncates.
            if (Laenge == 0)
                return string.Format("{0:X}", IntValue);
            else
                return string.Format("{0:X" + Laenge.ToString() + "}", IntValue);
        }

        /// <summary>
        /// Wandelt ein DecString in ein HexString um.
        /// </summary>
        /// <param name="DecString"></param>
        /// <param name="Laenge"></param>
        /// <returns></returns>
        public static string DecStringToHexString(string DecString, int Laenge)
        {
            // Throws FormatException or OverflowException for non-numeric input; no exception is
            // caught here.
            int iValue = Convert.ToInt32(DecString);
            if (Laenge == 0)
                return string.Format("{0:X}", iValue);
            else
                return string.Format("{0:X" + Laenge.ToString() + "}", iValue);
        }

        /// <summary>
        /// Wandelt ein HexString in einen Integer-Wert.
        /// </summary>
        /// <param name="hexstr"></param>
        /// <returns></returns>
        public static int HexStringToInteger(String hexstr)
        {
            // An unparsable string is logged and gives 0, so 0 also stands for failure. Hex values
            // above 7FFFFFFF parse as negative numbers.
            int tmp = 0;
            try
            {
                tmp = int.Parse(hexstr, System.Globalization.NumberStyles.HexNumber);
            }
            catch (Exception ex)
            {
                logger.Error("Error: HexStringToInteger({0})", hexstr, ex);
            }

            return tmp;
        }

        /// <summary>
        /// Wandelt ein Hexstring in einen Long-Wert.
        /// </summary>
        /// <param name="hexstr"></param>
        /// <returns></returns>
        public static long HexStringToLong(String hexstr)
        {
            // Like HexStringToInteger, a failure is logged and returns 0.
            long tmp = 0;
            try
            {
                tmp = long.Parse(hexstr, System.Globalization.NumberStyles.HexNumber);
            }
            catch (Exception ex)
            {
                logger.Error("Error: HexStringToLong({0})", hexstr, ex);
            }

            return tmp;
        }

        /// <summary>
        /// valueprecision here is 8
        /// important is ALWAYS that 
        /// int value = 150 * 60 * 1000; 
        /// is represented as 0x68 0x52 0x24 0x00 <-> little endian!!!!
        /// </summary>
        /// <param name="hexstr">string scheme must be value to higher byte</param>
        /// <returns></returns>
        public static int ValH8IntLoHix(String hexstr)
        {
            // Needs at least 8 characters, otherwise Substring throws. The byte pairs are
            // reversed: "68522400" becomes "00245268", which is 0x245268 = 2380392.
            return HexStringToInteger(hexstr.Substring(6, 2) + hexstr.Substring(4, 2) + hexstr.Substring(2, 2) + hexstr.Substring(0, 2));
        }
        #endregion

        #region ByteArray vs FileSystem
        /// <summary>
        /// Gibt die Datei in Teilstücken zurück. (geringerer Speicherverbrauch)
        /// Werden die Daten jedes mal an die Iteration um DataBlockMaxSize Länge weiter gegeben!!!!
        /// </summary>
        /// <param name="FileName"></param>
        /// <param name="DataBlockMaxSize">Maximale Größe eines Datenteilstückes.</param>
        public static IEnumerable<byte[]> FileToByteArrays(string FileName, int DataBlockMaxSize)
        {
            // Because this is an iterator, the file opens only on the first MoveNext. It is closed
            // when enumeration ends or the enumerator is disposed.
            FileStream myFile = new FileStream(FileName, FileMode.Open, FileAccess.Read);
            try
            {
                byte[] DataBlock = new byte[DataBlockMaxSize];
                int DataBlockSize;

                while ((DataBlockSize = myFile.Read(DataBlock, 0, DataBlockMaxSize)) > 0)
                {
                    if (DataBlockSize != DataBlockMaxSize) // Letzte Datenpaket, die kleiner als "DataBlockMaxSize" ist.
                    {
                        byte[] LastDataBlock = new byte[DataBlockSize];
                        Array.Copy(DataBlock, LastDataBlock, DataBlockSize);
                        yield return LastDataBlock;
                    }
                    else
                    {
                        // Full blocks yield the same array instance every time, and the next read
                        // overwrites it. Callers must copy a block before asking for the next one.
                        // Only the shorter last block is a fresh array.
                        yield return DataBlock;
                    }
                }
                DataBlock = null;
            }
            finally
            {
                myFile.Dispose();
            }
            myFile = null;
        }

        /// <summary>
        /// Wandelt eine Datei in ein ByteArray um.
        /// </summary>
        /// <param name="FileName"></param>
        /// <returns></returns>
        public static byte[] FileToByteArray(string FileName)
        {
            byte[] m_buffer = null;

            FileStream fs = null;
            try
            {
                // Returns null if opening or reading fails; the exception is logged and not
                // rethrown.
                fs = new FileStream(FileName, FileMode.Open, FileAccess.Read);
                // Code - Datei
                using (BinaryReader br = new BinaryReader(fs))
                {
                    // Ownership of the stream passes to the BinaryReader, whose Dispose closes it.
                    // Clearing fs keeps the finally block from disposing it twice.
                    fs = null;
                    // Anzahl Bytes bestimmen
                    long FileLength = new FileInfo(FileName).Length;

                    // Code-Datei in Array einlesen
                    m_buffer = br.ReadBytes((int)FileLength);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                logger.Error("Fehler in FileToByteArray!", e);
            }
            finally
            { 
                if(fs != null)
                    fs.Dispose();
            }

            return m_buffer;
        }

        /// <summary>
        /// Einzelnes ByteArray kann mit dieser Funktion in mehrere BytArrays aufgeteilt werden. 
        /// cutToByteArrayMaxLength wird die Maximale Größe des Arrays angeben.
        /// </summary>
        /// <param name="ByteArray"></param>
        /// <param name="cutToByteArrayMaxLength"></param>
        /// <returns></returns>
        public static IEnumerable<byte[]> ByteArrayToByteArrays(byte[] ByteArray, int cutToByteArrayMaxLength)
        {
            // An empty array gives an empty list. A cutToByteArrayMaxLength of 0 or less never
            // advances the offset and never ends.
            List<byte[]> ByteArrays = new List<byte[]>();
            int ByteArrayOffset = 0;
            while (ByteArrayOffset != ByteArray.Length)
            {
                byte[] SubByteArray = new byte[Math.Min(cutToByteArrayMaxLength, ByteArray.Length - ByteArrayOffset)];
                Array.Copy(ByteArray, ByteArrayOffset, SubByteArray, 0, Math.Min(SubByteArray.Length, ByteArray.Length - ByteArrayOffset));
                ByteArrayOffset += SubByteArray.Length;

                ByteArrays.Add(SubByteArray);
            }

            return ByteArrays;
        }

        /// <summary>
        /// Kommen Byte-Array Teilstücke rein, können diese mit dieser Funktion zu einem ByteArray wieder hintereinander gelegt werden.
        /// </summary>
        /// <param name="ByteArrays"></param>
        /// <returns></returns>
        public static byte[] ListOfByteArraysToByteArray(IEnumerable<byte[]> ByteArrays)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                foreach (byte[] ByteArray in ByteArrays)
                {
                    ms.Write(ByteArray, 0, ByteArray.Length);
                }

                // Null elements in the sequence throw a NullReferenceException.
                return ms.ToArray();
            }
        }

        /// <summary>
        /// schreibt ein Bytearray in eine Datei
        /// </summary>
        /// <param name="FileName"></param>
        /// <param name="ByteArray">Byte-Array, welches hinter her in Datei geschrieben werden soll.</param>
        /// <param name="append">Falls TRUE, wird das ByteArray hinter die Datei geschrieben. FALSE wird die Datei neu erstellt.</param>
        public static void ByteArrayToFile(string FileName, byte[] ByteArray, Boolean append)
        {
            // Create truncates an existing file. Append creates the file if it is missing.
            using (FileStream fs = new FileStream(FileName, append ? FileMode.Append : FileMode.Create, FileAccess.Write))
            {
                fs.Write(ByteArray, 0, ByteArray.Length);
            }
        }
        #endregion

        #region IP Konvertierung
        /// <summary>
        /// Wandelt ein String IP-Adresse in eine Integer-Zahl
        /// </summary>
        /// <param name="ip"></param>
        /// <returns></returns>
        public static int IPAddressStringToInteger(string ip)
        {
            if (string.IsNullOrEmpty(ip))
                return 0;
            string[] IPparts = ip.Split(new char[] { '.', ',' });

            StringBuilder stringBuffer = new StringBuilder();
            // Fewer than 4 parts are accepted and just give a smaller number. A part above 255
            // gives more than 2 hex digits and shifts the result.
            if (IPparts.Length > 4)
                throw new System.ArgumentException("Mehr als 4 Felder in der IP-Adresse.", "ip");

            foreach (string temp in IPparts)
            {
                stringBuffer.Append(DecStringToHexString(temp, 2));
            }
            return HexStringToInteger(stringBuffer.ToString());
        }

        /// <summary>
        /// Wandelt ein Integer-Wert in einer IP-Adresse um.
        /// </summary>
        /// <param name="ip"></param>
        /// <returns></returns>
        public static string IntegerToIPAddressString(int ip)
        {
            StringBuilder builder = new StringBuilder();
            // Pads to 8 hex digits so there are always four octets, most significant first; this
            // reverses IPAddressStringToInteger.
            string hexValue = IntToHexString(ip, 8);
            for (int idx = 0; idx < 4; idx++)
            {
                int val = HexStringToInteger(hexValue.Substring(idx * 2, 2));
                if (builder.Length != 0)
                    builder.Append(".");
                builder.Append(val);
            }
            return builder.ToString();
        }
        #endregion

        #region Integer Konvertierung
        /// <summary>
        /// Konvertiert ein Integer in ein Byte-Array. (Schreibt den Überhang weg)
        /// </summary>
        /// <param name="value"></param>
        /// <param name="ArrayLength"></param>
        /// <returns></returns>
        public static byte[] IntegerToByteArray(int value, int ArrayLength)
        {
            var byteArray = new byte[ArrayLength];
            for (int i = 0; i < ArrayLength; i++)
            {
                // Byte i comes from bits 8*i and up and is stored from the end, so the layout is
                // big-endian. Example: value 0x01020304 with length 2 gives {0x03, 0x04}. Above
                // length 4 the shift count wraps modulo 32, so the extra bytes repeat earlier
                // ones.
                int shift = i << 3;
                byteArray[(ArrayLength - 1) - i] = (byte)((value & (0xff << shift)) >> shift);
            }
            return byteArray;
        }

        /// <summary>
        /// Wandelt mehrere boolsche Ergebnisse in ein Integer-Wert.
        /// </summary>
        /// <param name="bits"></param>
        /// <returns></returns>
        public static int BooleansToInt(params bool[] bits)
        {
            // bits[0] is the least significant bit. More than 31 entries overflow the sign bit and
            // then wrap.
            int value = 0;
            int multiplier = 1;
            for (int i = 0; i < bits.Length; i++)
            {
                if (bits[i]) value += multiplier;
                multiplier *= 2;
            }
            return value;
        }

        public static bool[] IntToBooleans(int value, int length)
        {
            // Lengths up to 32 are allowed; bit i of value goes to index i. A negative length
            // throws from the array allocation.
            if (length > 32) throw new System.ArgumentException("Parameter too big. Integer doesn't have more bytes.", "length");

            var boolArray = new bool[length];
            for (int i = 0; i < length; i++)
            {
                if ((value & (1 << i)) != 0)
                {
                    boolArray[i] = true;
                }
                else
                {
                    boolArray[i] = false;
                }
            }
            return boolArray;
        }

        /// <summary>
        /// Konvertiert ein Long-Value in DateTime. 
        /// </summary>
        /// <param name="value"></param>
        /// <param name="intervallLength">Intervall-Länge in Minuten.</param>
        /// <returns></returns>
        public static DateTime MinuteIntervalToDateTime(long value, int intervallLength)
        {
            // value * intervallLength * 60 seconds since 1970. Example: 100 intervals of 15
            // minutes give 90000 seconds.
            return DatumUhrzeit.ConvertUnixZeitInDateTime(value * intervallLength * 60);
        }

        /// <summary>
        /// Konvertiert ein DateTime in ein Long-Value.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="intervalLength">Intervall-Länge in Minuten.</param>
        /// <returns></returns>
        public static long DateTimeToMinuteIntervals(DateTime value, int intervalLength, bool doFloor = false)
        {
            System.TimeSpan unixTimestamp = TimeSpanSince1970(value);
            // Rounds up by default, so a time just past an interval boundary counts as the next
            // interval. doFloor rounds down instead.
            var intervall = unixTimestamp.TotalMinutes / intervalLength;
            if (doFloor)
            {
                intervall = Math.Floor(intervall);
            }
            else
            {
                intervall = Math.Ceiling(intervall);
            }

            return (long)intervall;
        }

        public static TimeSpan TimeSpanSince1970(DateTime value)
        {
            // The epoch has DateTimeKind.Unspecified, so value is subtracted as given, with no UTC
            // conversion.
            return value - DatumUhrzeit.MinGeraeteDate;
        }
        #endregion        

        // ZvH-Strukturen mit signed char
        public static int SignedCharToInteger(char charValue)
        {
            // Treats the char code as one byte in two's complement: 200 becomes -56. Codes above
            // 255 are not range-checked and give values of 128 or more.
            int value = charValue;
            if (value > 127)
            {
                value = -128 + (value - 128);
            }
            return value;
        }
    }
}
