/*
 * Round-trip tests for the card file classes. Each file is filled in memory, turned into bytes
 * with BuildByteData, parsed into a fresh empty instance with FillFromByteData and rebuilt, and
 * the test checks both the bytes and the parsed fields. The shared ParseBack helper does that step
 * and returns the parsed copy, so the assertions after it check what survives the card bytes
 * rather than what was set on the original object. Further tests check the checksum trailers, the
 * multi-user booking slots, the DESFire key-setting bytes, per-card key diversification, and how
 * transponder type codes map to names, sizes and file layouts.
 */
using System;
using System.Linq;
using SOLTEDOR.Enums.Transponder;
using SOLTEDOR.HelpFunctions.Encryption.KeyDiversification;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.KeyDiversification;
using SOLTEDOR.Transponders;
using SOLTEDOR.Transponders.Helper;
using SOLTEDOR.Transponders.MultiUserFiles;
using SOLTEDOR.Transponders.TransponderData;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;
using Xunit;

namespace Soltedor.Tests
{
    public class TranspondersTests
    {
        /// <summary>
        /// Seven-byte UID reused by every test; the Transponder constructor accepts it, while an
        /// eight-byte UID is rejected for Mifare_1K in the type test below.
        /// </summary>
        static readonly byte[] Uid = { 0x04, 0x78, 0x2E, 0x21, 0x80, 0x1D, 0x80 };

        /// <summary>Builds the file, parses its bytes into the empty one and checks that it builds the same bytes.</summary>
        static T ParseBack<T>(T file, T empty) where T : SoltedorBinaryBase
        {
            // Comparing the rebuilt bytes, not single fields, catches any field that
            // FillFromByteData skips or reads from another offset than BuildByteData writes it to.
            byte[] bytes = file.BuildByteData();
            empty.FillFromByteData(bytes);
            Assert.Equal(bytes, empty.BuildByteData());
            // The filled copy is returned, not the original, so callers assert on values that came
            // through the bytes.
            return empty;
        }

        [Fact]
        public void TransponderImage_BuildsAndParsesBackToTheSameContent()
        {
            // The same card owns the header and is the event's transponder, so its type and UID
            // are checked in both parsed files.
            var card = new Transponder((byte)TransponderTypeIdentifier.Mifare_DF4K, Uid);

            var areas = new SOLTEDORObject_01_AreaAuthorisationsFile();
            // Area ID 2 linked to week schedule 5; the parsed copy returns 5 as
            // Week_Shedule_SystemID for ID 2.
            areas.Add(new SOLTEDORObjectAreaAuthorisation(2, 5));
            var devices = new SOLTEDORObject_02_DeviceAuthorisationsFile();
            devices.Add(new SOLTEDORObjectDeviceAuthorisation(0x0102, 3));
            devices.Add(new SOLTEDORObjectDeviceAuthorisation(0x0304, 4));
            // Monday and S2 point at day schedule 1, which is defined next with twelve
            // quarter-hour bytes of 0xF0.
            var week = new SOLTEDORObject_03_PrivateWeekSheduleFile { MO_Day_Shedule = 1, S2_Day_Shedule = 1 };
            week.Add(new SOLTEDORObjectPrivateDayShedule { Day_Shedule_systemID = 1, QuatarHours = Enumerable.Repeat((byte)0xF0, 12).ToArray() });
            var blacklist = new SOLTEDORObject_04_BlacklistFile();
            blacklist.Add(new SOLTEDORObjectBlacklist((byte)TransponderTypeIdentifier.Mifare_1K, new byte[] { 1, 2, 3, 4 }));
            var whitelist = new SOLTEDORObject_05_WhitelistFile();
            whitelist.Add(new SOLTEDORObjectWhitelist((byte)TransponderTypeIdentifier.Mifare_S70, new byte[] { 5, 6, 7, 8 }));
            // A one-byte UID; after parsing it comes back padded with zeros to seven bytes, { 9,
            // 0, 0, 0, 0, 0, 0 }.
            whitelist.Add(new SOLTEDORObjectWhitelist((byte)TransponderTypeIdentifier.iClass_2K, new byte[] { 9 }));
            var events = new SOLTEDORObject_07_EventsFile();
            events.Add(new SOLTEDORObjectEvent(0x40, 1) { DateTime = new byte[] { 1, 2, 3, 4 }, EventTransponder = card, Device_SystemID = new byte[] { 0, 7 } });
            var systemEvents = new SOLTEDORObject_06_SystemEventsFile();
            systemEvents.Add(new SOLTEDORObjectSystemEvent { SystemEventTypeIdentifiert = 2, DateTime = new byte[4], Device_SystemID = new byte[] { 0, 8 } });

            // The header's counts and area CRC32 are taken from the files built above, so those
            // files must be filled first; two device entries give Device_Count as the two bytes {
            // 0, 2 }.
            var header = new SOLTEDORObject_00_HeaderFile(new byte[] { 0x10, 0, 0, 1 }, card)
            {
                WeekSheduleID = 1,
                From_Date = new byte[] { 1, 2, 3 },
                To_Date = new byte[] { 4, 5, 6 },
                Blacklist_Count = blacklist.GetBlacklistLength(),
                Device_Count = devices.GetDeviceAuthorisationListCount(),
                Area_File_CRC32 = CRC16_32.CRC32_ComputeChecksumBytes(areas.BuildByteData()),
                Header_Info_Gesperrt = true,
                Header_Info_Header_Version = 5,
                Card_Intelligent_Area_Max_Count = 100,
            };
            // The blocked flag and the header version share the Header_Info byte; blocked with
            // version 5 is expected to give 0x8A.
            Assert.Equal(0x8A, header.Header_Info);

            // The constructor gets a NULL-type transponder with a zero UID; the test checks only
            // the ReplacementTransponder set below.
            var master = new SOLTEDORObject_08_MasterCardFile(new Transponder(TransponderTypeIdentifier.NULL, new byte[7]))
            {
                ObjectID = new byte[] { 0x10, 0, 0, 1 },
                KEY_SM_PUB = Enumerable.Range(0, 32).Select(i => (byte)i).ToArray(),
                ReplacementTransponder = new Transponder(TransponderTypeIdentifier.Mifare_DF8K, Uid),
                SS_IP = new byte[] { 127, 0, 0, 1 },
                FutureUse_byte_14 = 0xEE,
            };
            var rfOnline = new SOLTEDORObject_0A_RFOnlineFile { RFNM_Type_and_SNR = new byte[] { 0x30, 0, 0, 0x12, 0x34 }, RF_SYNC = new byte[] { 0xD3, 0x91 } };

            // The header file builds to 48 bytes, and the card type and UID come back through
            // FileTransponder.
            var headerRead = ParseBack(header, new SOLTEDORObject_00_HeaderFile());
            Assert.Equal(48, header.BuildByteData().Length);
            Assert.Equal(TransponderTypeIdentifier.Mifare_DF4K, headerRead.FileTransponder.TypeIdentifier);
            Assert.Equal(Uid, headerRead.FileTransponder.UID);
            Assert.Equal(new byte[] { 1, 2, 3 }, headerRead.From_Date);
            Assert.Equal(new byte[] { 0, 2 }, headerRead.Device_Count);
            Assert.Equal(240, headerRead.Card_Intelligent_Area_Max_Count);
            Assert.True(headerRead.Header_Info_Gesperrt);
            Assert.Equal(5, headerRead.Header_Info_Header_Version);

            // The area ID is the position in the file: ID 2 alone pads IDs 0 and 1.
            var areasRead = ParseBack(areas, new SOLTEDORObject_01_AreaAuthorisationsFile());
            // The count is 3, not 1, because positions 0 and 1 are filled ahead of ID 2; asking
            // for ID 3, past the end, gives null.
            Assert.Equal(3, areasRead.GetAreaAuthorisationListCountAsInt());
            Assert.Equal(5, areasRead.GetSOLTEDORObjectAreaAuthorisationForAreaSystemID(2).Week_Shedule_SystemID);
            Assert.Null(areasRead.GetSOLTEDORObjectAreaAuthorisationForAreaSystemID(3));

            // Device IDs are reversed on the card.
            Assert.Equal(new byte[] { 0x02, 0x01, 3, 0x04, 0x03, 4 }, devices.BuildByteData());
            // Parsing reverses the bytes again, so the second device, 0x0304, reads back as {
            // 0x03, 0x04 } at index 1.
            var devicesRead = ParseBack(devices, new SOLTEDORObject_02_DeviceAuthorisationsFile());
            Assert.Equal(new byte[] { 0x03, 0x04 }, devicesRead.GetDeviceAuthorisationForIndex(1).Device_SystemID);

            // The parsed week file reports a Header_Length of 24, and byte 11 of day schedule 1 is
            // still 0xF0.
            var weekRead = ParseBack(week, new SOLTEDORObject_03_PrivateWeekSheduleFile());
            Assert.Equal(24, weekRead.Header_Length);
            Assert.Equal(0xF0, weekRead.GetSOLTEDORObjectPrivateDaySheduleForDaySheduleSystemID(1).QuatarHours[11]);

            // The blacklist entry keeps its card type through parsing.
            Assert.Equal(TransponderTypeIdentifier.Mifare_1K, ParseBack(blacklist, new SOLTEDORObject_04_BlacklistFile()).GetSOLTEDORObjectBlacklistForIndex(0).TypeIdentifier);
            var whitelistRead = ParseBack(whitelist, new SOLTEDORObject_05_WhitelistFile());
            Assert.Equal(2, whitelistRead.GetWhitelistLength());
            Assert.Equal(new byte[] { 9, 0, 0, 0, 0, 0, 0 }, whitelistRead.GetSOLTEDORObjectWhitelistForIndex(1).UID);

            // The event keeps its type 0x40 and the full UID of the embedded card.
            var eventRead = ParseBack(events, new SOLTEDORObject_07_EventsFile()).GetSOLTEDORObjecEventForIndex(0);
            Assert.Equal(0x40, eventRead.EventTypeIdentifiert);
            Assert.Equal(Uid, eventRead.EventTransponder.UID);
            Assert.Equal(8, ParseBack(systemEvents, new SOLTEDORObject_06_SystemEventsFile()).GetSOLTEDORObjectSystemEventForIndex(0).Device_SystemID[1]);

            // The master card file is 320 bytes; the 32-byte key, the replacement card type and
            // spare byte 14 are checked after parsing.
            var masterRead = ParseBack(master, new SOLTEDORObject_08_MasterCardFile(new Transponder(TransponderTypeIdentifier.NULL, new byte[7])));
            Assert.Equal(320, master.BuildByteData().Length);
            Assert.Equal(TransponderTypeIdentifier.Mifare_DF8K, masterRead.ReplacementTransponder.TypeIdentifier);
            Assert.Equal(31, masterRead.KEY_SM_PUB[31]);
            Assert.Equal(0xEE, masterRead.FutureUse_byte_14);

            // The RF online object is a fixed layout; RF_SYNC comes back unchanged.
            var rfOnlineRead = ParseBack(rfOnline, new SOLTEDORObject_0A_RFOnlineFile());
            Assert.Equal(new byte[] { 0xD3, 0x91 }, rfOnlineRead.RF_SYNC);
        }

        [Fact]
        public void MirrorCard_StoresItsDatesReversedAndReadsThemBack()
        {
            // The constructor takes the card; only the two three-byte dates are set.
            var mirror = new SOLTEDOR_04_MirrorCardFile(new Transponder(TransponderTypeIdentifier.Mifare_1K, Uid))
            {
                Valid_From = new byte[] { 1, 2, 3 },
                Valid_To = new byte[] { 4, 5, 6 },
            };
            // 254 data bytes plus a two-byte trailer give 256; the dates start at offset 13, each
            // written in reverse, so { 1, 2, 3 } becomes 3, 2, 1 and { 4, 5, 6 } becomes 6, 5, 4.
            byte[] bytes = mirror.BuildByteData();
            Assert.Equal(254 + 2, bytes.Length);
            Assert.Equal(new byte[] { 3, 2, 1, 6, 5, 4 }, bytes.Skip(13).Take(6).ToArray());

            // Reading undoes the reversal, so both dates come back in the order they were set.
            var read = ParseBack(mirror, new SOLTEDOR_04_MirrorCardFile(new Transponder(TransponderTypeIdentifier.NULL, new byte[7])));
            Assert.Equal(new byte[] { 1, 2, 3 }, read.Valid_From);
            Assert.Equal(new byte[] { 4, 5, 6 }, read.Valid_To);
        }

        [Fact]
        public void ChecksumFiles_EndInTheCrc16OfTheirData()
        {
            // Same 254 + 2 layout as the mirror card: the last two bytes must equal the CRC16 of
            // the first 254.
            var rfOnline = new SOLTEDOR_02_RFOnlineFile { RF_CHANNEL = 7, SL_IP = new byte[] { 127, 0, 0, 1 } };
            byte[] bytes = rfOnline.BuildByteData();
            Assert.Equal(254 + 2, bytes.Length);
            byte[] data = bytes.Take(254).ToArray();
            Assert.Equal(CRC16_32.CRC16_ComputeChecksumBytes(data), bytes.Skip(254).ToArray());
            // The CRC16 property returns the same two bytes, so it matches the built data.
            Assert.Equal(rfOnline.CRC16, bytes.Skip(254).ToArray());

            var read = ParseBack(rfOnline, new SOLTEDOR_02_RFOnlineFile());
            Assert.Equal(rfOnline.CRC16, read.CRC16);
            Assert.Equal(7, read.RF_CHANNEL);
            // CRC16 takes exactly two bytes; a four-byte value throws from the setter.
            Assert.Throws<ArgumentOutOfRangeException>(() => read.CRC16 = new byte[4]);

            // The firmware-update file carries a CRC32 over its bytes 8 to 107 at 108.
            var update = new SOLTEDOR_03_FWUpdateFile { FW_Length = new byte[] { 0, 1, 0, 0 }, CHANNR = 3 };
            // 142 data bytes plus a two-byte trailer; the CRC32 over the 100 bytes at offsets 8 to
            // 107 sits at offsets 108 to 111.
            byte[] updateBytes = update.BuildByteData();
            Assert.Equal(142 + 2, updateBytes.Length);
            Assert.Equal(CRC16_32.CRC32_ComputeChecksumBytes(updateBytes.Skip(8).Take(100).ToArray()), updateBytes.Skip(108).Take(4).ToArray());
            Assert.Equal(update.BL_Config_CRC32, ParseBack(update, new SOLTEDOR_03_FWUpdateFile()).BL_Config_CRC32);

            // The master card file has the same 144-byte total as the update file and keeps its
            // card type through FileTransonder.
            var masterCard = new SOLTEDOR_01_MasterCardFile(new Transponder(TransponderTypeIdentifier.Mifare_DF, Uid));
            Assert.Equal(142 + 2, masterCard.BuildByteData().Length);
            Assert.Equal(TransponderTypeIdentifier.Mifare_DF, ParseBack(masterCard, new SOLTEDOR_01_MasterCardFile(new Transponder(TransponderTypeIdentifier.NULL, new byte[7]))).FileTransonder.TypeIdentifier);

            // 0xB8 is accepted and survives parsing, while 0xFF is rejected by the setter.
            var header = new SOLTEDOR_00_HeaderFile(new byte[4], new Transponder(TransponderTypeIdentifier.CEPAS, Uid)) { ManifectorTransponderTypeIdentifier = 0xB8 };
            Assert.Equal(0xB8, ParseBack(header, new SOLTEDOR_00_HeaderFile(new byte[4], new Transponder(TransponderTypeIdentifier.NULL, new byte[7]))).ManifectorTransponderTypeIdentifier);
            Assert.Throws<ArgumentOutOfRangeException>(() => header.ManifectorTransponderTypeIdentifier = 0xFF);
        }

        [Fact]
        public void MultiUserBookingFile_KeepsItsSlotsThroughCardBytes()
        {
            var file = new MultiUserDataFile { TransponderTyp = (byte)TransponderTypeIdentifier.Mifare_DF4K, TransponderUID = Uid, ObjectId = new byte[] { 0, 0, 0, 9 } };
            // Three usable slots; only the first is booked, with device type 0x12 and serial
            // 0A0B0C0D.
            file.ResizeBookingEntries(3);
            file.BookingEntries[0].DeviceType = 0x12;
            file.BookingEntries[0].DeviceSerial = new byte[] { 0x0A, 0x0B, 0x0C, 0x0D };
            // The built data is MultiUserModeConstants.DataLength bytes long, and its last two
            // bytes are the CRC16 of the first 94.
            byte[] bytes = file.BuildByteData();
            Assert.Equal(MultiUserModeConstants.DataLength, bytes.Length);
            Assert.Equal(CRC16_32.CRC16_ComputeChecksumBytes(bytes.Take(94).ToArray()), bytes.Skip(94).ToArray());

            var read = ParseBack(file, new MultiUserDataFile());
            // After parsing there are ten entries: one used, two free and the rest not usable, so
            // CountFreeAndUsedEntries gives 3.
            Assert.Equal(10, read.BookingEntries.Count);
            Assert.Equal(3, read.CountFreeAndUsedEntries());
            Assert.True(read.BookingEntries[0].IsUsedEntry());
            Assert.True(read.BookingEntries[1].IsFreeEntry());
            Assert.True(read.BookingEntries[3].IsNotUsableEntry());

            // Shrinking to no usable slot hands back the booked device; resetting frees it instead.
            Assert.Equal(new[] { "12.0A0B0C0D" }, ParseBack(file, new MultiUserDataFile()).ResizeBookingEntries(0));
            Assert.Equal(new[] { "12.0A0B0C0D" }, read.ResetBookingEntries());
            Assert.True(read.BookingEntries[0].IsFreeEntry());
        }

        [Fact]
        public void DesfireKeySettings_PackTheirBytes()
        {
            // With these settings the test expects 0x21 for byte 1 and 0x83 for byte 2.
            var settings = new DesfireKeySettings { ApplicationMasterKeyChangeable = true, AuthenticationLevel = 2, PossibleNumberOfApplicationKeys = 3, TypeOfEncryption = 2 };
            Assert.Equal(0x21, settings.GetKeySettingsByte1());
            Assert.Equal(0x83, settings.GetKeySettingsByte2());
            // 0x0E has bit 0 clear and bits 1 to 3 set; the changeable flag reads false and the
            // other three flags read true.
            settings.SetKeySettingsByte1(0x0E);
            Assert.False(settings.ApplicationMasterKeyChangeable);
            Assert.True(settings.ApplicationMasterKeyNeededForReadingFiles && settings.ApplicationMasterKeyNeededForCreatingFiles && settings.ApplicationMasterKeyConfigChangeable);
        }

        [Fact]
        public void MultiUserKeys_AreDiversifiedPerCardAndKeyNumber()
        {
            // The same base key is passed for all four keys, so any difference between them comes
            // from the diversification input.
            byte[] baseKey = TypConvertierungen.HexStringToByteArray("00112233445566778899AABBCCDDEEFF");
            var keys = MultiUserModeDiversifiedKeys.CalculateDiviersifiedKeys(Uid, 'D', baseKey, baseKey, baseKey, baseKey);

            // The read key's diversification input is the UID followed by F5 33 44, the byte 1 and
            // the character 'D' that was passed in.
            byte[] readInput = Uid.Concat(new byte[] { 0xF5, 0x33, 0x44, 1, (byte)'D' }).ToArray();
            Assert.Equal(new KeyDiversificatorAes128SamAv2().DiversifyAes128SamAv2(readInput, baseKey, null, 0), keys.ReadKey);
            Assert.Equal(16, keys.DataKey.Length);
            Assert.NotEqual(keys.ReadKey, keys.WriteKey);
            Assert.NotEqual(keys.ApplicationMasterKey, keys.DataKey);
            // Classic key A is the first six bytes of the read key, and key B the first six bytes
            // of the write key.
            Assert.Equal(keys.ReadKey.Take(6).ToArray(), keys.CreateClassicKeyA());
            Assert.Equal(keys.WriteKey.Take(6).ToArray(), keys.CreateClassicKeyB());
        }

        [Fact]
        public void TransponderTypes_DecideNamesSizesAndFileLayout()
        {
            // Type 0xFF is rejected, and so is an eight-byte UID for Mifare_1K.
            Assert.Throws<ArgumentOutOfRangeException>(() => new Transponder(0xFF, Uid));
            Assert.Throws<ArgumentOutOfRangeException>(() => new Transponder(TransponderTypeIdentifier.Mifare_1K, new byte[8]));
            // Type codes are accepted as hex strings or as bytes; an unparsable string gives
            // "Unknown" for the name and None for the file system.
            Assert.Equal("HID iClass", TransponderHelpers.GetTransponderTypAsString("AE"));
            Assert.Equal("32K", TransponderHelpers.GetTransponderTypSizeAsString("AE"));
            Assert.Equal("Classic", TransponderHelpers.GetTransponderTypAsString((byte)TransponderTypeIdentifier.Mifare_1K));
            Assert.Equal("Unknown", TransponderHelpers.GetTransponderTypAsString("zz"));
            Assert.Equal(TransponderFileSystemType.Offset, TransponderHelpers.GetTransponderFileSystem("08"));
            Assert.Equal(TransponderFileSystemType.None, TransponderHelpers.GetTransponderFileSystem("zz"));
            // The two bytes are big-endian; 0x10000 does not fit in two bytes and throws.
            Assert.Equal(new byte[] { 0x12, 0x34 }, TransponderHelpers.Create2ByteByteArrayFromInt(0x1234));
            Assert.Throws<ArgumentOutOfRangeException>(() => TransponderHelpers.Create2ByteByteArrayFromInt(0x10000));

            // DESFire cards take files by number, Classic cards by sector; other types have no layout.
            var desfire = new TransponderWithData((byte)TransponderTypeIdentifier.Mifare_DF2KEV2, Uid);
            // DESFire types store the entry as a TransponderFile; the sector arguments are 0 here.
            desfire.Add(TransponderFileIdentifierSoltedor.KeyFile, 0, 0, new byte[] { 1 });
            var file = Assert.IsType<TransponderFile>(desfire.GetData()[TransponderFileIdentifierSoltedor.KeyFile]);
            // For KeyFile the test expects the identifier 0xFFFFFF01.
            Assert.Equal(0xFFFFFF01u, (uint)file.GetFileIdentifier());

            var classic = new TransponderWithData((byte)TransponderTypeIdentifier.Mifare_1K, Uid);
            // Classic types store a TransponderSector that keeps the start sector given, here 4.
            classic.Add(TransponderFileIdentifierSoltedor.Blacklist, 4, 2, new byte[] { 1 });
            var sector = Assert.IsType<TransponderSector>(classic.GetData()[TransponderFileIdentifierSoltedor.Blacklist]);
            Assert.Equal(0xFFFFFF04u, (uint)sector.GetFileIdentifier());
            Assert.Equal(4, sector.GetSectorStart());
            // A second entry for the same identifier throws ArgumentException.
            Assert.Throws<ArgumentException>(() => classic.Add(TransponderFileIdentifierSoltedor.Blacklist, 4, 2, new byte[] { 1 }));

            var iclass = new TransponderWithData((byte)TransponderTypeIdentifier.iClass_2K, Uid);
            // iClass_2K has no layout, so adding any file throws.
            Assert.Throws<ArgumentOutOfRangeException>(() => iclass.Add(TransponderFileIdentifierSoltedor.Config, 0, 0, new byte[] { 1 }));
        }
    }
}
