/*
 * Tests the shared helper library: hex, bit, IP and date conversions, CRC checksums, the
 * little-endian binary writer and reader that serialise device records, salted SHA-512 hashing,
 * lambda property names, console messages and AES-128 key diversification. Most tests pin exact
 * byte or number values, so any change to a byte order, padding or rounding rule shows up as a
 * failing assertion. SampleRecord serves as a small chained record for the round trip through the
 * writer and the reader.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using SOLTEDOR.HelpFunctions.Encryption.KeyDiversification;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools.Sicherheit;
using Xunit;

namespace Soltedor.Tests
{
    /// <summary>A record of the kind the dialogs and transponder files chain: a byte and a 2-byte id.</summary>
    public class SampleRecord : SoltedorBinaryBase
    {
        /// <summary>
        /// Written as one byte, then a two-byte id.
        /// </summary>
        public byte Kind;
        public ushort Id;
        public override void BuildByteData(SoltedorBinaryWriter writer) { writer.Write(Kind); writer.Write(Id); }
        /// <summary>
        /// Must read the same widths in the same order as BuildByteData writes them, or every later
        /// field in the stream shifts.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader) { Kind = reader.ReadByte(); Id = reader.ReadUInt16(); }
    }

    public class HelpFunctionsTests
    {
        [Fact]
        public void Conversions_HexBitsAndIp()
        {
            byte[] bytes = { 0x0A, 0x1B, 0xFF };
            Assert.Equal("0A.1B.FF", bytes.ByteArrayToHexString(true));
            Assert.Equal("0A1BFF", bytes.ToHexString());
            // Hex parsing ignores case; an odd number of digits is refused with ArgumentException.
            Assert.Equal(bytes, TypConvertierungen.HexStringToByteArray("0a1bFF"));
            Assert.Throws<ArgumentException>(() => TypConvertierungen.HexStringToByteArray("ABC"));
            Assert.Equal(new byte[] { 3, 4 }, ArrayHelper.SliceArrayToEnd(new byte[] { 1, 2, 3, 4 }, 2));

            // 192 becomes the top byte 0xC0, so the result has its high bit set; masking to 32
            // bits makes the comparison independent of any sign extension.
            Assert.Equal(0xC0A80164L, TypConvertierungen.IPAddressStringToInteger("192.168.1.100") & 0xFFFFFFFFL);
            Assert.Equal("192.168.1.100", TypConvertierungen.IntegerToIPAddressString(TypConvertierungen.IPAddressStringToInteger("192.168.1.100")));

            // The first argument is bit 0: true, false, true gives 1 + 4 = 5.
            Assert.Equal(5, TypConvertierungen.BooleansToInt(true, false, true));
            Assert.Equal(new[] { true, false, true, false }, TypConvertierungen.IntToBooleans(5, 4));
            // More than 32 bits can't come from an int.
            Assert.Throws<ArgumentException>(() => TypConvertierungen.IntToBooleans(5, 33));

            // Bit 0 of a BitArray is the LSB when read from bytes but the MSB when written to bytes.
            BitArray bits = TypConvertierungen.ByteArrayToBitArray(new byte[] { 0x01 });
            Assert.True(bits[0]);
            Assert.Equal(new byte[] { 0x80 }, TypConvertierungen.BitArrayToByteArray(bits));
            // 200 read as a signed byte is 200 - 256 = -56.
            Assert.Equal(-56, TypConvertierungen.SignedCharToInteger((char)200));
        }

        [Fact]
        public void Checksums_MatchTheirCheckValues()
        {
            byte[] data = Encoding.ASCII.GetBytes("123456789");
            // Check values for the usual "123456789" input; an empty input is expected to give
            // 0xFFFF.
            Assert.Equal(0x6F91, CRC16_32.CRC16ComputeChecksum(data));
            Assert.Equal(0x340BC6D9u, CRC16_32.CRC32ComputeChecksum(data));
            // The byte form puts the low byte of 0x6F91 first.
            Assert.Equal(new byte[] { 0x91, 0x6F }, CRC16_32.CRC16_ComputeChecksumBytes(data));
            Assert.Equal(0xFFFF, CRC16_32.CRC16ComputeChecksum(new byte[0]));
        }

        [Fact]
        public void DeviceDates_UnixSecondsAndMinuteIntervals()
        {
            var date = new DateTime(2024, 3, 5, 14, 7, 0);
            long unix = DatumUhrzeit.ConvertDatumInUnixZeit(date);
            Assert.Equal(1709647620, unix);
            Assert.Equal(date, DatumUhrzeit.ConvertUnixZeitInDateTime(unix));
            // Out of the DateTime range gives the empty date.
            Assert.Equal(DateTime.MinValue, DatumUhrzeit.ConvertUnixZeitInDateTime(long.MaxValue));

            // 14:07 lies inside the 5-minute step 14:05-14:10: rounded up by default, down on request.
            long up = TypConvertierungen.DateTimeToMinuteIntervals(date, 5);
            Assert.Equal(new DateTime(2024, 3, 5, 14, 10, 0), TypConvertierungen.MinuteIntervalToDateTime(up, 5));
            Assert.Equal(up - 1, TypConvertierungen.DateTimeToMinuteIntervals(date, 5, true));

            // MinValue as the end is expected to mean an open end, so any time after the start
            // lies inside.
            Assert.True(DatumUhrzeit.IstZeitpunktInZeitspanne(date, date.AddDays(-1), DateTime.MinValue));
            Assert.False(DatumUhrzeit.IstZeitpunktInZeitspanne(date, date.AddDays(1), date.AddDays(2)));
            // MinValue is skipped and the later date is clamped, so the device maximum date is
            // returned.
            Assert.Equal(DatumUhrzeit.MaxGeraeteDate, DatumUhrzeit.GetSmallerDateOr2099(DateTime.MinValue, new DateTime(2200, 1, 1)));
        }

        [Fact]
        public void BinaryWriterAndReader_RoundTripTheDeviceFormats()
        {
            var begin = new DateTime(2024, 1, 1, 10, 5, 0);
            var record = new SampleRecord { Kind = 7, Id = 0x1234 };
            var stream = new MemoryStream();
            using (var writer = new SoltedorBinaryWriter(stream))
            {
                // All multi-byte values are written low byte first, so 0x01020304 appears as 04 03
                // 02 01.
                writer.Write((uint)0x01020304);
                writer.Write(record);
                writer.WriteIntAsBytes(0x0A0B0C, 3);
                // Three bytes of 5-minute steps; the start time lies exactly on a step, so it
                // reads back unchanged.
                writer.WriteDateTimeInMinutes(begin, 3, 5);
                writer.WriteIPAddress("127.0.0.1");
                writer.WritePort(443);
                // Bit 0 set becomes 0x80 when written, and the reader maps 0x80 back to index 7.
                writer.Write(TypConvertierungen.ByteArrayToBitArray(new byte[] { 0x01 }));
                // Digits are written as ASCII characters, left-padded with '0' to the given width:
                // "42" in three places gives "042".
                writer.WriteNumberAsAsciiDigits("42", 3);
                writer.WriteNumberAsAsciiDigits("1F", 2);
                writer.WriteNullTerminatedAsciiString("box", 8);
                writer.Write((byte)200);
                // Pads with zeros to 40 bytes; the data fills 34, so six zero bytes follow.
                writer.FillWithZeroToLength(40);
                writer.Flush();
            }
            byte[] bytes = stream.ToArray();
            Assert.Equal(40, bytes.Length);
            // The first 10 bytes are 4 for the uint, 3 for the record and 3 for the 3-byte int;
            // bytes 10 to 12 hold the date and are skipped.
            Assert.Equal("04030201" + "073412" + "0C0B0A", bytes.Take(10).ToArray().ToHexString());
            // From byte 13 on: 4 bytes of IP, the port 443 as 0x01BB low byte first, the bit byte,
            // 3 plus 2 ASCII digits, "box" zero-padded to 8 bytes, and 200 as 0xC8, 21 bytes in
            // all.
            Assert.Equal("7F000001" + "BB01" + "80" + "303432" + "3146" + "626F780000000000" + "C8",
                bytes.Skip(13).Take(21).ToArray().ToHexString());

            using (var reader = new SoltedorBinaryReader(new MemoryStream(bytes)))
            {
                Assert.Equal(0x01020304u, reader.ReadUInt32());
                var read = (SampleRecord)reader.ReadObject(new SampleRecord());
                Assert.Equal(7, read.Kind);
                Assert.Equal(0x1234, read.Id);
                Assert.Equal(0x0A0B0C, reader.ReadBytesAsInteger(3));
                Assert.Equal(begin, reader.ReadDateTimeInMinutes(3, 5));
                Assert.Equal("127.0.0.1", reader.ReadIPAddressToString());
                Assert.Equal(443, reader.ReadPort());
                Assert.True(reader.ReadBitArray(1)[7]);
                Assert.Equal(42, reader.ReadAsciiDigitsAsInteger(3));
                Assert.Equal(0x1F, reader.ReadAsciiDigitsAsHex(2));
                Assert.Equal("box", reader.ReadString(8));
                // One byte is one char, so a signed temperature byte reads back whole.
                Assert.Equal(-56, TypConvertierungen.SignedCharToInteger(reader.ReadChar()));
                Assert.False(reader.IsAtEnd());
                // The six padding bytes remain, and after reading them the reader is at the end.
                Assert.Equal("000000000000", reader.ReadHexString(6));
                Assert.True(reader.IsAtEnd());
            }

            // A record read through the byte[] form of the base class.
            var copy = new SampleRecord();
            // The byte[] overloads of the base class go through the same writer and reader
            // methods.
            copy.FillFromByteData(record.BuildByteData());
            Assert.Equal(0x1234, copy.Id);
        }

        [Fact]
        public void SaltedHash_IsSha512OfPasswordAndSalt()
        {
            var generator = new SaltedHashGenerator { Encoder = Encoding.UTF8 };
            byte[] salt = SaltedHashGenerator.CreateNewSalt(16);
            Assert.Equal(16, salt.Length);
            byte[] expected;
            using (var sha = SHA512.Create())
            {
                // The expected hash is SHA-512 over the UTF-8 password bytes followed directly by
                // the salt.
                expected = sha.ComputeHash(Encoding.UTF8.GetBytes("geheim").Concat(salt).ToArray());
            }
            Assert.Equal(expected, generator.CreateSaltedHash("geheim", salt));
            Assert.Equal(expected.ToHexString(), generator.CreateSaltedHashAsString("geheim", salt));
            Assert.NotEqual(expected, generator.CreateSaltedHash("geheim", SaltedHashGenerator.CreateNewSalt(16)));
            // An empty password gives null instead of a hash.
            Assert.Null(generator.CreateSaltedHash("", salt));
        }

        [Fact]
        public void ReflectionHelper_NamesThePropertyOfALambda()
        {
            Assert.Equal("Message", ReflectionHelper.GetPropertyName<Exception>(e => e.Message));
            Assert.Equal("Length", ReflectionHelper.GetPropertyName<string>(s => s.Length));
        }

        [Fact]
        public void UserMessageConsole_PrintsToTheConsole()
        {
            TextWriter original = Console.Out;
            var output = new StringWriter();
            // Console.Out is redirected to capture output, and the finally restores it so other
            // tests keep the real console.
            Console.SetOut(output);
            try
            {
                IUserMessage messages = new UserMessageConsole();
                messages.Print("Tür 1 programmiert");
                messages.PrintError("Tür 2 antwortet nicht");
            }
            finally
            {
                Console.SetOut(original);
            }
            // Print and PrintError are expected to write to the same standard output, each as one
            // line.
            Assert.Equal("Tür 1 programmiert" + Environment.NewLine + "Tür 2 antwortet nicht" + Environment.NewLine, output.ToString());
        }

        [Fact]
        public void KeyDiversification_MatchesTheAN10922Vector()
        {
            byte[] key = TypConvertierungen.HexStringToByteArray("00112233445566778899AABBCCDDEEFF");
            byte[] uidAndAid = TypConvertierungen.HexStringToByteArray("04782E21801D803042F5");
            byte[] systemIdentifier = TypConvertierungen.HexStringToByteArray("4E585020416275");
            var diversificator = new KeyDiversificatorAes128SamAv2();

            byte[] expected = TypConvertierungen.HexStringToByteArray("A8DD63A3B89D54B37CA802473FDA9175");
            Assert.Equal(expected, diversificator.DiversifyAes128SamAv2(uidAndAid.Concat(systemIdentifier).ToArray(), key, null, 0));
            // The system identifier can be appended to the input by the caller, with null and 0,
            // or passed on its own with its 7-byte length; both forms must yield the same key.
            Assert.Equal(expected, diversificator.DiversifyAes128SamAv2(uidAndAid, key, systemIdentifier, 7));
        }
    }
}
