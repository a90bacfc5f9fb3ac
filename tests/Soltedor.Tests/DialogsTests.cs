/*
 * These tests pin the wire format of each dialog family. Request objects are built and their
 * layer-7 bytes are compared as hex. Response objects are filled from hex fixtures and their
 * parsed fields are asserted, and some are serialized again to prove a byte-exact round trip. The
 * helpers H, Hex, Layer7 and Parse let each fixture be written as space-grouped hex fields. A
 * reflection test walks the dialog assembly to check the naming pattern and the uniqueness of
 * registration keys. The tests share no state, and each one builds fresh dialogs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Dialogs.Mifare.Kommandos;
using SOLTEDOR.Dialogs.Mifare.Transponder;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Dialogs.ProductionData;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools;
using Xunit;

namespace Soltedor.Tests
{
    /// <summary>
    /// The protocol dialogs of 004: what a request puts on the wire (command, length, payload) and what a
    /// response makes of the device's bytes, family by family.
    /// </summary>
    public class DialogsTests
    {
        /// <summary>
        /// A 7-byte transponder UID, as 14 hex digits, spliced into fixtures and expected strings
        /// right after the type byte 09.
        /// </summary>
        const string Uid = "04782E21801D80";

        /// <summary>
        /// Spaces are removed first, so fixtures can group fields visually, for example "00
        /// 0A000000", without changing the bytes.
        /// </summary>
        static byte[] H(string hex) => TypConvertierungen.HexStringToByteArray(hex.Replace(" ", ""));

        /// <summary>
        /// Comparing hex strings instead of byte arrays makes a failing assertion show exactly
        /// which digits differ.
        /// </summary>
        static string Hex(byte[] bytes) => TypConvertierungen.ByteArrayToHexString(bytes);

        /// <summary>
        /// Gives command byte, length byte, then payload. For example, "8603050A00" is command
        /// 0x86, length 3, and the three payload bytes 05 0A00.
        /// </summary>
        static string Layer7(SoltedorDialog dialog) => Hex(dialog.BuildLayer7Data());

        /// <summary>
        /// FillFromByteData takes the payload without the command and length bytes, so response
        /// fixtures start directly with the status byte. That is also why the key-change test skips
        /// two bytes before parsing.
        /// </summary>
        static T Parse<T>(string hex) where T : SoltedorDialog, new()
        {
            var dialog = new T();
            dialog.FillFromByteData(H(hex));
            return dialog;
        }

        /// <summary>The rule of 001's SoltedorDialogFactory: name, direction, optional version, public parameterless constructor.</summary>
        [Fact]
        public void DialogClasses_RegisterUnderTheFactoryRuleWithoutCollision()
        {
            // Matches a name ending in Request or Response, optionally followed by _major_minor.
            // For RfnmIoWriteRequest_2_6 this gives Type=Request, Major=2, Minor=6.
            var rule = new Regex(@"(\w+)(?<Type>Response|Request)(_(?<Major>\d+)_(?<Minor>\d+))?$");
            var registered = new Dictionary<string, Type>();
            var left = new List<string>();
            // Only concrete subclasses are checked; abstract bases can never be instantiated or
            // registered.
            foreach (var type in typeof(SoltedorDialog).Assembly.GetTypes().Where(t => t.IsClass && !t.IsAbstract && t.IsSubclassOf(typeof(SoltedorDialog))))
            {
                var match = rule.Match(type.Name);
                if (!match.Success)
                {
                    // Names outside the pattern are collected instead of failing at once; the
                    // exact set is asserted after the loop.
                    left.Add(type.Name);
                    continue;
                }
                // CreateInstance needs a public parameterless constructor; a dialog without one
                // throws here and fails the test.
                var dialog = (SoltedorDialog)Activator.CreateInstance(type);
                // Requests get 0x100 added so a request and a response sharing a command byte get
                // different keys. ConfigOnline's command 0xAA becomes 0x1AA for the request and
                // 0x0AA for the response.
                int key = dialog.Command + (match.Groups["Type"].Value == "Request" ? 0x100 : 0);
                // Unversioned types have empty Major and Minor groups, so their ids end in "/.",
                // as in "1AA/.". Versioned ones give, for example, "1E5/2.6".
                string id = $"{key:X3}/{match.Groups["Major"].Value}.{match.Groups["Minor"].Value}";
                // The conditional only builds the diagnostic message; the lookup runs only when
                // the key exists.
                Assert.False(registered.ContainsKey(id), $"{type.Name} collides with {(registered.ContainsKey(id) ? registered[id].Name : "")}");
                registered.Add(id, type);
            }

            // The bases and the empty reply that stands for a timeout stay out.
            Assert.Equal(new[] { "CommandOnlySOLTEDORDialog", "EmptySoltedorDialog", "ProductionDataReadResponseBase", "StatusOnlySoltedorDialog" }, left.OrderBy(n => n));
            Assert.Equal(typeof(ConfigOnlineRequest), registered["1AA/."]);
            Assert.Equal(typeof(ConfigOnlineResponse), registered["0AA/."]);
            Assert.Equal(typeof(DeviceParameterReadResponse), registered["0B0/."]);
            Assert.Equal(typeof(BleScanlistReadResponse), registered["04A/."]);
            Assert.Equal(typeof(RfnmIoWriteRequest_2_6), registered["1E5/2.6"]);
            // RawDialogResponse reports command 0, so it holds key 000 and no other response may
            // use command 0.
            Assert.Equal(typeof(RawDialogResponse), registered["000/."]);
        }

        [Fact]
        public void SoltedorPacket_FramesAndUnframesPlainAndEncryptedPackets()
        {
            // PacketType 0 marks a request, and the timeout is given in protocol units, not
            // milliseconds.
            var packet = new SoltedorPacket
            {
                Target = "62.0012AB34",
                Source = "01.00000001",
                PacketType = 0,
                Timeout = 20,
                Data = new FirmwareVersionReadRequest().BuildLayer7Data(),
                Signature = H("01020304"),
            };
            // Target 5 bytes, source 5 bytes, packet type, timeout 0x14, length, data, signature.
            // The length 06 covers the 2 data bytes plus the 4 signature bytes.
            string plain = "620012AB34 0100000001 00 14 06 5500 01020304".Replace(" ", "");
            Assert.Equal(plain, Hex(packet.BuildByteData()));

            var read = SoltedorPacket.FromByteArray(H(plain));
            Assert.Equal(new SoltedorAddress("62.0012AB34"), read.Target);
            Assert.Equal("5500", Hex(read.Data));
            Assert.Equal("01020304", Hex(read.Signature));
            Assert.False(read.IsResponse);
            // The timeout byte 20 reads back as 1000 ms, i.e. 50 ms per unit.
            Assert.Equal(1000, read.TimeoutInMilliseconds);

            // A signed and encrypted reply: 24-byte nonce before the data, 16-byte MAC after it, Len = data + 40.
            string nonce = string.Concat(Enumerable.Repeat("AB", 24)), mac = string.Concat(Enumerable.Repeat("CD", 16));
            // Packet type 0x83 marks a response. The length 0x2C is 44, which is the 4 data bytes
            // plus 24 bytes of nonce and 16 bytes of MAC.
            var reply = SoltedorPacket.FromByteArray(H("0100000001 620012AB34 83 14 2C" + nonce + "AC0100" + "00" + mac));
            Assert.True(reply.IsResponse);
            Assert.Equal(nonce, Hex(reply.Nonce));
            Assert.Equal("AC010000", Hex(reply.Data));
            Assert.Equal(mac, Hex(reply.Signature));

            // Ten bytes hold the two addresses and nothing else, with no type, timeout or length
            // bytes, so parsing rejects the array.
            Assert.Throws<ArgumentException>(() => SoltedorPacket.FromByteArray(new byte[10]));
        }

        [Fact]
        public void SoltedorAddress_ParsesAndFormatsTypeDotSerial()
        {
            // The implicit conversion from string parses "type.serial": 0x62 becomes the type byte
            // and the eight hex digits become the 4-byte serial.
            SoltedorAddress address = "62.0012AB34";
            Assert.Equal(0x62, address.AddressType);
            Assert.Equal("0012AB34", Hex(address.Serial));
            Assert.Equal("62.0012AB34", address.ToString());
            Assert.Equal("62.0012AB34", (string)address);
            // The serial is read big-endian, so bytes 00 12 AB 34 give 0x0012AB34.
            Assert.Equal(0x0012AB34, address.GetSerialAsHexInt());
            Assert.Equal("620012AB34", Hex(address.BuildByteData()));
            // Equality and hash code both depend on value, not reference, so an address parsed
            // from bytes equals one parsed from text.
            Assert.Equal(address, SoltedorAddress.FromByteArray(H("620012AB34")));
            Assert.Equal(address.GetHashCode(), SoltedorAddress.FromByteArray(H("620012AB34")).GetHashCode());
            // Converting a null address to string yields "NotSet" and does not throw.
            Assert.Equal("NotSet", (string)(SoltedorAddress)null);

            // A serial of all FF bytes is a broadcast. Only type 01 makes it a master broadcast.
            Assert.True(new SoltedorAddress("01.FFFFFFFF").IsMasterBroadcastAddress());
            Assert.True(new SoltedorAddress("62.FFFFFFFF").IsBroadcastAddress());
            Assert.False(new SoltedorAddress("62.FFFFFFFF").IsMasterBroadcastAddress());
            // An address needs 5 bytes, so 4 are rejected.
            Assert.Throws<ArgumentException>(() => SoltedorAddress.FromByteArray(new byte[4]));
        }

        [Fact]
        public void MultiElementWrite_SplitsIntoDialogsOfAtMostTheMaximumAndChecksTheReplies()
        {
            // 25 identical datasets, chosen so the split can be checked at 10, 10 and 5.
            var permissions = Enumerable.Range(0, 25).Select(i => new PermissionDataset { TransponderTyp = 9, Wochenplan = 255 });

            var dialogs = SoltedorMultiElementWriteRequest<PermissionDataset>.CreateSOLTEDORMultiElementDialoge<PermissionWriteRequest>(permissions).ToList();

            // At most 10 records fit in one dialog, so 25 records become 10, 10 and 5.
            Assert.Equal(new[] { 10, 10, 5 }, dialogs.Select(d => (int)d.Anzahl));
            byte[] first = dialogs[0].BuildByteData();
            // One count byte, two fixed bytes, then ten 18-byte records: 183 bytes.
            Assert.Equal(1 + 2 + 10 * 18, first.Length);
            // Count 0x0A followed by the bytes 0080, which also appear after the count in the
            // permission write below.
            Assert.Equal("0A0080", Hex(first).Substring(0, 6));
            // A dialog that already holds its maximum refuses an eleventh record.
            Assert.Throws<ArgumentException>(() => dialogs[0].AddDatensatz(new PermissionDataset()));

            // "000A" is status 00 and count 10. Validation passes only when the status is OK and
            // the count equals the number sent.
            var reply = Parse<PermissionWriteResponse>("000A");
            SoltedorStatusCountResponse.ValidateStatusCountResponse(reply, 10);
            Assert.Throws<SOLTEDORDialogException>(() => SoltedorStatusCountResponse.ValidateStatusCountResponse(reply, 5));
            // Here the count matches (0x0A), but status 05 alone is enough to raise the dialog
            // exception.
            Assert.Throws<SOLTEDORDialogException>(() => SoltedorStatusCountResponse.ValidateStatusCountResponse(Parse<PermissionDeleteResponse>("050A"), 10));
        }

        [Fact]
        public void Alive_RequestCarriesHandlingAddressAndCpuId_ResponseGivesTheDeviceState()
        {
            var request = new AliveRequest { Handling = HandlingFlags.DEACTIVATE_SLEEP_MODE, TypUID = "62.0012AB34", CPUID = H("0102030405060708090A0B0C") };
            // Length 0x12 is 18: one handling byte (01 for DEACTIVATE_SLEEP_MODE), the 5-byte
            // address and the 12-byte CPU id.
            Assert.Equal("6212" + "01" + "620012AB34" + "0102030405060708090A0B0C", Layer7(request));

            // Status, address, CPU id, 32 filler bytes, FF, then download count 10 and upload
            // count 5 as little-endian 32-bit values, then three trailing bytes.
            var response = Parse<AliveResponse>("00 620012AB34 0102030405060708090A0B0C" + string.Concat(Enumerable.Repeat("11", 32)) + "FF 0A000000 05000000 00 01 01");
            Assert.Equal(StatusCode.OK, response.Status);
            Assert.Equal("62.0012AB34", response.TypUID.ToString());
            Assert.Equal(10, response.DownloadCount);
            Assert.Equal(5, response.UploadCount);
            Assert.Equal(1, response.Signatur);
            Assert.False(response.ContainsChannel);
        }

        [Fact]
        public void FirmwareVersion_RequestIsTheCommandAlone_ResponseGivesVersionsAndDates()
        {
            // A read with no parameters sends only the command with length 0.
            Assert.Equal("5500", Layer7(new FirmwareVersionReadRequest()));

            // Year E707 is little-endian 2023, then month 5, day 0x11 = 17, hour 0x0C = 12, minute
            // 0x1E = 30, second 0. This matches the DateTime asserted below.
            string date = "E707 05 11 0C 1E 00 14 8900";
            // Status 00, main version 2, sub version 6, then a byte before the first date. The
            // revision 6C1C0000 is 0x1C6C = 7276, and the CRC 78563412 reads little-endian as
            // 0x12345678.
            var response = Parse<FirmwareVersionReadResponse>("00 02 06 01" + date + "6C1C0000" + date + "00 00 78563412");

            Assert.Equal(2, response.Data.MainVersion);
            Assert.Equal(6, response.Data.SubVersion);
            Assert.Equal(new DateTime(2023, 5, 17, 12, 30, 0), response.Data.CompilationDate.FullDate);
            Assert.Equal(7276u, response.Data.SvnRevision);
            Assert.Equal(0x12345678u, response.Data.ApplicationCRC);
        }

        [Fact]
        public void Routing_ReadsEntriesByInterface_WritesAndDeletes()
        {
            Assert.Equal("6C0101", Layer7(new RoutingReadRequest()));
            // Deleting all entries still sends the 5 address bytes.
            Assert.Equal("6D06" + "00" + "0000000000", Layer7(new RoutingDeleteRequest()));

            string entry = "620012AB34" + string.Concat(Enumerable.Repeat("22", 32)) + "3C000000 00 00 00 00"
                + "01 7F000001 0FB8" + string.Concat(Enumerable.Repeat("00", 32)) + "0A000000 05000000";
            var response = Parse<RoutingReadResponse>("00" + entry);
            var ethernet = Assert.IsType<RoutingEthernetInterfaceDataset>(response.Daten.InterfaceDaten);
            Assert.Equal("127.0.0.1:47119", ethernet.ToString());
            Assert.Equal(60, response.Daten.AliveTime);
            Assert.Equal(10, response.Daten.DownloadCount);

            var write = new RoutingWriteRequest { Index = 1, Daten = response.Daten };
            // Length 0x5D is 93: the index byte plus the 92-byte entry, which is written back
            // exactly as it was read.
            Assert.Equal("6B5D01" + entry.Replace(" ", ""), Layer7(write));
            Assert.Equal(7, Parse<RoutingWriteResponse>("0007").Index);
            // A reply with an error status and no index byte leaves Index at 0 instead of failing.
            Assert.Equal(0, Parse<RoutingWriteResponse>("05").Index);
        }

        [Fact]
        public void ConfigurationTlv_RequestWritesTagSubtagLengthValue_ResponseIsLookedUpByTag()
        {
            var write = new ConfigurationWriteRequest();
            write.AddConfigEntry((ConfigurationTag)0x10, 2, H("AABB"));
            // Length 5 is tag 0x10, subtag 02, value length 02, and the two value bytes AABB.
            Assert.Equal("6E05" + "1002 02 AABB".Replace(" ", ""), Layer7(write));

            var read = new ConfigurationReadRequest();
            read.AddConfigEntry((ConfigurationTag)0x10, 2);
            // A read entry carries tag, subtag and a zero length, with no value.
            Assert.Equal("6F03100200", Layer7(read));

            // Two entries: 10/02 with value AABB, and 11/00 with length 0 and no value.
            var response = Parse<ConfigurationReadResponse>("00 1002 02 AABB 1100 00");
            Assert.Equal("AABB", Hex(response.GetValue((ConfigurationTag)0x10, 2)));
            // A tag that is present with an empty value gives null; an absent tag throws
            // ArgumentException instead.
            Assert.Null(response.GetValue((ConfigurationTag)0x11, 0));
            Assert.Throws<ArgumentException>(() => response.GetValue((ConfigurationTag)0x12, 0));
            // The same tag and subtag appearing twice makes the response invalid.
            Assert.Throws<SOLTEDORDialogException>(() => Parse<ConfigurationReadResponse>("00 100201AA 100201BB"));
        }

        [Fact]
        public void OnlineConfig_RequestWritesThe104ByteLayout_ResponseGivesTheNetworkSettings()
        {
            string config = "01 01 001A2B3C4D5E 7F000014 FFFFFF00 7F000001 00000000 7F000002"
                + "626F78" + string.Concat(Enumerable.Repeat("00", 61)) + "3C000000 00000000 00000000";
            var request = new ConfigOnlineRequest
            {
                Daten = new ConfigOnlineDataset
                {
                    Update = OnlineFunctionUpdate.Online_Funktionen,
                    Disable = OnlineFunctionDisable.DHCP,
                    MAC = H("001A2B3C4D5E"),
                    Device_IP = "127.0.0.20",
                    Device_Subnetmask = "255.255.255.0",
                    Device_Gateway = "127.0.0.1",
                    Server_IP = "127.0.0.2",
                    Server_Name = "box",
                    ARP_CheckTime = 60,
                }
            };
            // Setting only the listed properties yields exactly this layout, so every field left
            // unset serializes as zeros.
            Assert.Equal("AA68" + config.Replace(" ", ""), Layer7(request));
            // A read-only request changes nothing: update byte 0.
            Assert.Equal("AA680000", Layer7(new ConfigOnlineRequest()).Substring(0, 8));

            var response = Parse<ConfigOnlineResponse>("00" + config);
            Assert.Equal(OnlineFunctionDisable.DHCP, response.Data.Disable);
            Assert.Equal("127.0.0.20", response.Data.Device_IP);
            Assert.Equal("255.255.255.0", response.Data.Device_Subnetmask);
            Assert.Equal("box", response.Data.Server_Name);
            // ToString prints the network settings in readable form, showing the DHCP disable flag
            // as "off".
            Assert.Contains("Device_Gateway: 127.0.0.1", response.Data.ToString());
            Assert.Contains("DHCP: off", response.Data.ToString());
        }

        [Fact]
        public void Permissions_WriteDatesInFiveMinuteSteps_ReadCapsTheEndDate()
        {
            var request = new PermissionWriteRequest();
            request.AddDatensatz(new PermissionDataset
            {
                TransponderTyp = 9,
                TransponderUID = H(Uid),
                GueltigVon = new DateTime(1970, 1, 1, 0, 5, 0),
                GueltigBis = new DateTime(1970, 1, 1, 0, 10, 0),
                Wochenplan = 3,
            });
            request.AddDatensatz(new PermissionDataset { TransponderTyp = 9, TransponderUID = H(Uid), Wochenplan = 255 });
            // Dates count five-minute steps as 3 little-endian bytes: 00:05 gives 010000 and 00:10
            // gives 020000. An unset end date gives FFFFFF. Each 18-byte record is type, UID, one
            // byte, start, end, weekly plan and two zero bytes. Length 0x27 = 39 = 3 + 2 × 18.
            Assert.Equal(("8527" + "02 0080" + "09" + Uid + "00 010000 020000 03 00 00" + "09" + Uid + "00 010000 FFFFFF FF 00 00").Replace(" ", ""),
                Layer7(request));

            // Count 5 as one byte, then offset 10 as the little-endian 16-bit value 0A00.
            Assert.Equal("8603050A00", Layer7(new PermissionsReadRequest { Count = 5, Offset = 10 }));

            // The byte 01 after the UID reads as AuthMode se_only. The end-date field FFFFFF is
            // not returned raw but capped to MaxGeraeteDate.
            var response = Parse<PermissionsReadResponse>("00 01" + "09" + Uid + "01 010000 FFFFFF 03 00 00");
            var permission = Assert.IsType<PermissionDataset>(response.Elemente.Single());
            Assert.Equal(AuthModes.se_only, permission.AuthMode);
            Assert.Equal(new DateTime(1970, 1, 1, 0, 5, 0), permission.GueltigVon);
            Assert.Equal(DatumUhrzeit.MaxGeraeteDate, permission.GueltigBis);
        }

        [Fact]
        public void Schedules_WeeklyWriteAndRead_DailyCount()
        {
            var write = new WeeklyScheduleWriteRequest();
            write.AddDatensatz(new WeeklyScheduleDataset { SystemID = 2, DailyScheduleIds = H("0102030405060708090A") });
            // Length 0x0C is one count byte, system id 2 and ten daily schedule ids.
            Assert.Equal("8B0C" + "01" + "02" + "0102030405060708090A", Layer7(write));

            var read = Parse<WeeklySchedulesReadResponse>("00 01 02 0102030405060708090A");
            // Each daily id is printed zero-padded to three digits after the system id.
            Assert.Equal("# Week Schedule [002] 001  002  003  004  005  006  007  008  009  010  ", read.Elemente.Single().ToString());

            Assert.Equal("9400", Layer7(new DailyScheduleCountRequest()));
            // Status 00, then count 5.
            Assert.Equal(5, Parse<DailyScheduleCountResponse>("0005").Count);
            var day = new DailyScheduleDataset();
            // System id 02, then twelve mask bytes, the first F0 and the last 0F.
            day.FillFromByteData(H("02 F0 00000000000000000000 0F"));
            // Each mask byte prints its high nibble first and its low nibble second: a set nibble
            // shows as XXXX and a clear one as ----. So F0 starts with XXXX then ----.
            Assert.StartsWith("# Day Schedule [002] XXXX  ----  ", day.ToString());
            Assert.EndsWith("  ----  XXXX", day.ToString());
        }

        [Fact]
        public void Vacations_WriteBeginRoundedDownAndEndRoundedUp_ReadGivesTheDates()
        {
            var write = new VacationWriteRequest();
            // Begin and end are both 00:07. Begin rounds down to one five-minute step (010000);
            // end rounds up to two steps (020000).
            write.AddDatensatz(new VacationDataset { Nummer = 1, Beginn = new DateTime(1970, 1, 1, 0, 7, 0), Ende = new DateTime(1970, 1, 1, 0, 7, 0), Level = 3 });
            // Length 9 is the count byte plus an 8-byte record: number, begin 3 bytes, end 3
            // bytes, level.
            Assert.Equal("9509" + "01" + "01 010000 020000 03".Replace(" ", ""), Layer7(write));
            Assert.Equal("96021600", Layer7(new VacationReadRequest()));

            var read = Parse<VacationReadResponse>("00 01 01 010000 020000 03");
            var vacation = Assert.IsType<VacationDataset>(read.Elemente.Single());
            // The two steps of the end field read back as 00:10, not the 00:07 that was written.
            Assert.Equal(new DateTime(1970, 1, 1, 0, 10, 0), vacation.Ende);
            // The count is a little-endian 16-bit value after the status byte: 2C01 gives 0x012C =
            // 300.
            Assert.Equal(300, Parse<VacationCountResponse>("002C01").Count);
        }

        [Fact]
        public void SpecialFunctions_ReadRequestsAreTheCommandAlone_TimesAndDivSettings()
        {
            Assert.Equal("A500", Layer7(new SpecialFunctionDivReadRequest()));
            // A fresh times request already carries values: 10, 10, 20, 20, 20 as 16-bit
            // little-endian, then 04 and 08, for a length of 0x0C.
            Assert.Equal("AD0C" + "0A00 0A00 1400 1400 1400 04 08".Replace(" ", ""), Layer7(new SpecialFunctionTimesWriteRequest()));

            // Status, weekly schedule 7, five bytes, four area ids and four device ids as
            // little-endian 16-bit values, then three configuration bytes.
            var div = Parse<SpecialFunctionDivReadResponse>("00 07 0102030405 0100 0200 0300 0400 0A00 0B00 0C00 0D00 01 00 01");
            Assert.Equal(7, div.Daten.WeeklyScheduleNumber);
            Assert.Equal(new ushort[] { 1, 2, 3, 4 }, div.Daten.AreaIds);
            Assert.Equal(new ushort[] { 10, 11, 12, 13 }, div.Daten.DeviceIds);
            Assert.Equal(1, div.Daten.FlipFlopConfig);
        }

        [Fact]
        public void SpecialTransponders_WriteRecordsOfTenBytes_ReadThemBack()
        {
            Assert.Equal("BD0102", Layer7(new SpecialTransponderReadRequest { SpecialTransponderType = (SpecialTransponderType)2 }));

            var write = new SpecialTransponderWriteRequest();
            write.AddDatensatz(new SpecialTransponderDataset { SpecialTransponderType = (SpecialTransponderType)2, TransponderType = 9, UID = H(Uid), Mode = 1 });
            // Length 0x0B is the count plus one 10-byte record: special type, transponder type 09,
            // 7-byte UID, mode.
            Assert.Equal("BC0B" + "01" + "0209" + Uid + "01", Layer7(write));

            var read = Parse<SpecialTransponderReadResponse>("00 01 02 09" + Uid + "01");
            var transponder = Assert.IsType<SpecialTransponderDataset>(read.Elemente.Single());
            Assert.Equal(Uid, Hex(transponder.UID));
            Assert.Equal(1, transponder.Mode);
        }

        [Fact]
        public void Events_RequestGivesTheRange_ResponseNumbersTheEventsAndSplitsTheInfoByte()
        {
            // The two constructor arguments are sent in order as little-endian 32-bit values.
            Assert.Equal("F508" + "01000000" + "05000000", Layer7(new EventReadRequest(1, 5)));

            // Status and a header of little-endian fields, then one event: code 0x40, info byte
            // B5, time 00105E5F = 0x5F5E1000 = 1600000000, type 09 and the UID.
            string bytes = "00 0A000000 05000000 0700 01000000" + "40 B5 00105E5F 09" + Uid;
            var response = Parse<EventReadResponse>(bytes);
            var e = Assert.IsType<EventDataset>(response.Elemente.Single());
            Assert.Equal(0x40, e.EreignisCode);
            // The single info byte B5 splits into the four values reader 1, direction 1, count 2
            // and code info 5.
            Assert.Equal(new[] { 1, 1, 2, 5 }, new int[] { e.InfoByte.ReaderNumber, e.InfoByte.TurnDirection, e.InfoByte.TurnCount, e.InfoByte.EventCodeInfoValue });
            Assert.Equal(1600000000, e.TimeUnix);
            Assert.Equal("09." + Uid, e.GetTypUID());
            Assert.Equal(5u, e.LaufendeNummer);
            // Serializing the parsed response reproduces the fixture byte for byte, header fields
            // included.
            Assert.Equal(bytes.Replace(" ", ""), Hex(response.BuildByteData()));

            var count = Parse<EventCountResponse>("00 78000000 14000000");
            // Both values are little-endian 32-bit: 78000000 = 120 and 14000000 = 20.
            Assert.Equal(120u, count.Data.LastExistingEventInDB);
            Assert.Equal(20u, count.Data.FirstExistingEventInDB);
        }

        [Fact]
        public void ProductionData_ReadsHexAndDecimalFields_AndWritesThemBackUnchanged()
        {
            // The fields are ASCII digits, not binary, followed by three zero bytes. The serial
            // field "010" is read as hex, giving 16.
            string soltedor = "00" + Hex(System.Text.Encoding.ASCII.GetBytes("A2B1" + "23" + "045" + "1A" + "010" + "3C" + "124" + "027" + "000")) + "000000";
            var response = Parse<ProductionDataSoltedorReadResponse>(soltedor);
            Assert.Equal(10, response.Data.HardwareVersionMajor);
            Assert.Equal(16, response.Data.ProduktionsSerienNummer);
            // The body number joins text fields with the serial written back as decimal "016".
            Assert.Equal("230450161A", response.Data.Koerpernummer);
            Assert.Equal(FertigungsdatenBauform.Prototyp | FertigungsdatenBauform.Interbus | FertigungsdatenBauform.DeckenKleber
                | FertigungsdatenBauform.Chemische | FertigungsdatenBauform.PassiverBrandmelder, response.Data.Bauform);
            Assert.Equal(" DK CH VdS BZ+", response.Data.BauformDescription);
            // Writing back reproduces the original ASCII exactly, including the trailing zero
            // bytes.
            Assert.Equal(soltedor, Hex(response.BuildByteData()));

            // This layout has a 4-digit serial "0010" (hex, so 16), raw label bytes at the end,
            // and two zero bytes after the ASCII.
            string pcb = "00" + Hex(System.Text.Encoding.ASCII.GetBytes("A2B1" + "23" + "045" + "52" + "0010" + "124" + "027" + "000" + "12345600")) + "0000";
            var security = Parse<ProductionDataSecurityPcbReadResponse>(pcb);
            Assert.Equal(16, security.Data.ProduktionsSerienNummer);
            Assert.Equal("1234ENiQ ", security.KoerperBeschriftung);
            Assert.Equal(pcb, Hex(security.BuildByteData()));
            // A fresh reply has the 2 reserved bytes of this layout too.
            Assert.Equal(35, new ProductionDataSecurityPcbReadResponse { KoerperBeschriftungRawBytes = "12345600" }.BuildByteData().Length);
        }

        [Fact]
        public void TerminalData_WritePadsTo100Bytes_ReadGivesEightGroups()
        {
            var write = new TerminalDataWriteRequest();
            write.AddDatensatz(new TerminalGroupDataset { ExtensionType = (TerminalGroupType)1, ExtensionInterval = 0x010203 });
            // Length 0x64 = 100: the count, group type 01 and interval 0x010203 as 3 little-endian
            // bytes, then 95 zero bytes.
            Assert.Equal("E364" + "01" + "01030201" + new string('0', 190), Layer7(write));
            Assert.Equal("E40101", Layer7(new TerminalDataReadRequest()));

            // With mode byte 01, eight 4-byte groups are read, seven of them zeros here, followed
            // by 67 more bytes.
            var read = Parse<TerminalDataReadResponse>("00 01" + "01030201" + new string('0', 7 * 8 + 67 * 2));
            // Eight groups come back even though only one is non-zero, so zero groups are kept as
            // elements.
            Assert.Equal(8, read.Elemente.Count);
            Assert.Equal(0x010203, ((TerminalGroupDataset)read.Elemente.First()).ExtensionInterval);
            // Mode byte 02 switches the layout to two little-endian timeouts, E803 = 1000 and D007
            // = 2000.
            read = Parse<TerminalDataReadResponse>("00 02 E803 D007" + new string('0', 95 * 2));
            Assert.Equal(1000, read.ReportTagTimeout);
            Assert.Equal(2000, read.WriteTagTimeout);
        }

        [Fact]
        public void RfnmIo_EachVersionWritesItsLayout_AndTheReadGivesAllEightAddresses()
        {
            // The version arguments choose the layout class; version 1.9 serializes to 70 bytes.
            Assert.Equal(70, RfnmIoWriteRequest.CreateDialogForVersion(1, 9).BuildByteData().Length);
            var write = RfnmIoWriteRequest.CreateDialogForVersion(2, 0);
            Assert.IsType<RfnmIoWriteRequest_2_0>(write);
            for (byte i = 0; i < 8; i++)
            {
                write.Daten.DeviceTypSnr[i].AddressType = 0x62;
                write.Daten.DeviceTypSnr[i].Serial[3] = i;
            }
            write.Daten.AliveDiffTimeInSeconds = 60;
            write.Daten.WakeTimeWORInMs = 500;
            byte[] payload = write.BuildByteData();
            Assert.Equal(82, payload.Length);
            // The eighth address sits at byte 22 + 7 × 5 = 57, so the 5-byte addresses start at
            // byte 22. The asserted value is type 62 with serial byte 07.
            Assert.Equal("6200000007", Hex(payload).Substring(2 * (22 + 35), 10));

            var read = new RfnmIoReadResponse();
            // A response expects a leading status byte, so 00 is prepended to the request's
            // payload.
            read.FillFromByteData(H("00" + Hex(payload)));
            Assert.Equal(Enumerable.Range(0, 8).Select(i => "62.000000" + i.ToString("X2")), read.Daten.DeviceTypSnr.Select(a => a.ToString()));
            Assert.Equal(60u, read.Daten.AliveDiffTimeInSeconds);
            Assert.Equal(500u, read.Daten.WakeTimeWORInMs);

            var write26 = new RfnmIoWriteRequest_2_6();
            write26.Daten.DeviceTypSnr[7].AddressType = 0x62;
            write26.Daten.WakeTimeWOR = 500;
            byte[] payload26 = write26.BuildByteData();
            // The 2.6 layout is 87 bytes. As a request it is parsed from its own bytes without a
            // status byte.
            Assert.Equal(87, payload26.Length);
            var read26 = new RfnmIoWriteRequest_2_6();
            read26.FillFromByteData(payload26);
            Assert.Equal(new[] { 0, 0, 0, 0, 0, 0, 0, 0x62 }, read26.Daten.DeviceTypSnr.Select(a => (int)a.AddressType));
            Assert.Equal(500u, read26.Daten.WakeTimeWOR);
        }

        [Fact]
        public void TransponderReadWrite_RequestsCarryApplicationFileAndKeys_ResponseGivesTheData()
        {
            var read = new TransponderReadDesfireRequest { FileNo = 1, DataLength = 3, UID = H(Uid) };
            // Length 0x31 = 49: fixed leading bytes, file 01, offset 0000, length 03, type 09, the
            // UID, then zeros.
            Assert.StartsWith("EA31" + "F5335F 01 0000 03 09".Replace(" ", "") + Uid + "0000", Layer7(read));
            Assert.Equal(2 + 49, read.BuildLayer7Data().Length);

            // Status, data length 3, actual file size 0800 little-endian = 8, then the three data
            // bytes.
            var data = Parse<TransponderReadDesfireResponse>("00 03 0800 AABBCC");
            Assert.Equal("AABBCC", Hex(data.Data));
            Assert.Equal(8, data.ActualFileSize);
            // A reply with only an error status leaves Data null instead of an empty array.
            Assert.Null(Parse<TransponderReadDesfireResponse>("07").Data);

            var write = new TransponderWriteDesFireRequest { FileNr = 1, DataLength = 3, TransponderTyp = 9, TransponderUID = H(Uid) };
            byte[] written = write.BuildLayer7Data();
            // Length 0xC1 = 193, with zeros in the three leading bytes where the read request had
            // values.
            Assert.StartsWith("EBC1" + "000000 01 0000 03 09".Replace(" ", "") + Uid, Hex(written));
            Assert.Equal(2 + 193, written.Length);
            Assert.Equal(StatusCode.Success, Parse<TransponderWriteDesFireResponse>("00").Status);

            // A key change reads back what it writes, field for field.
            var change = new ChangeKeyDesfireRequest { TransponderTyp = 9, TransponderUID = H(Uid), ChangeKeyNumber = 1, OldKey = Enumerable.Repeat((byte)0x11, 24).ToArray() };
            // Skip(2) removes the command and length bytes, because FillFromByteData expects the
            // payload alone.
            var changed = Parse<ChangeKeyDesfireRequest>(Hex(change.BuildLayer7Data().Skip(2).ToArray()));
            Assert.Equal(Uid, Hex(changed.TransponderUID));
            Assert.Equal(change.OldKey, changed.OldKey);
        }

        [Fact]
        public void RightsChecker_RefusesAWriteDialogToReadRights()
        {
            // The wrapped sender is null. The test passes only if the rights check throws before
            // anything uses it.
            var checker = new SOLTEDOR.Communication.DialogRightsChecker(null, SoltedorDialogAccessRightFlags.Readable);
            Assert.Throws<UnauthorizedAccessException>(() => checker.SendDialog(new SpsHeaderWriteRequest()));
        }

        [Fact]
        public void FirmwareUpload_SendsPackagesOf140Bytes_AndStartsTheUpdate()
        {
            var upload = new FirmwarePackageUploadRequest();
            upload.FirmwarePackage[0] = 0xAB;
            // Length 0x8C = 140. The package is always sent at full size, with zeros after the one
            // byte set here.
            Assert.Equal("2E8C" + "AB" + new string('0', 139 * 2), Layer7(upload));
            Assert.Equal(StatusCode.OK, Parse<FirmwarePackageUploadResponse>("00").Status);
            // A status value with no name is kept as the raw value 3.
            Assert.Equal((StatusCode)3, Parse<EventWriteResponse>("03").Status);

            var start = new StartFirmwareUpdateRequest { StartUpdate = (StartFirmwareUpdateMode)1 };
            Assert.Equal("2F0101", Layer7(start));
            // Starting an update carries a default timeout of 72.
            Assert.Equal(72, start.Timeout);
        }

        [Fact]
        public void DoorCommands_SendTheParameter_ResponseGivesSpecialFunctionStateAndBattery()
        {
            // A fresh request sends parameter 05 by default.
            Assert.Equal("A70105", Layer7(new OpenDoorCommandRequest()));

            var response = Parse<OpenDoorCommandResponse>("00 02 03");
            Assert.Equal((SpecialFunctionState)2, response.SFState);
            Assert.Equal(3, response.BatteryWarningLevel);
            // When the reply ends before the battery byte, the level stays 0.
            Assert.Equal(0, Parse<PermanentlyOpenCommandResponse>("00 02").BatteryWarningLevel);
        }

        [Fact]
        public void Logout_SendsHandlingAndLoginRevision()
        {
            // Handling 00, then the login revision as a little-endian 32-bit value.
            Assert.Equal("AC05" + "00" + "07000000", Layer7(new LogoutRequest { LoginRev = 7 }));
            Assert.Equal(StatusCode.OK, Parse<LogoutResponse>("00").Status);
        }

        [Fact]
        public void DeviceState_ParameterClockBatteryEepromAndFlashValues()
        {
            Assert.Equal("B000", Layer7(new DeviceParameterReadRequest()));
            // Status, then access time 5, reserved 10 and event output level 3, followed by zero
            // fields.
            var parameters = Parse<DeviceParameterReadResponse>("00 05 0A 03 01 0000 0000 00000000");
            Assert.Equal(new[] { 5, 10, 3 }, new int[] { parameters.Data.AccessTime, parameters.Data.Res, parameters.Data.EventOutputlevel });

            Assert.Equal("8400", Layer7(new DateTimeReadRequest()));
            var clock = Parse<DateTimeReadResponse>("00 00105E5F");
            // 00105E5F is 0x5F5E1000 = 1600000000 seconds since 1970, which is 2020-09-13
            // 12:26:40.
            Assert.Equal(new DateTime(2020, 9, 13, 12, 26, 40), DatumUhrzeit.ConvertUnixZeitInDateTime(clock.RTC_Value));

            // Index defaults to 1, and setting it to 0 changes only the last byte.
            Assert.Equal("B10101", Layer7(new BatteryInfoResetRequest()));
            Assert.Equal("B10100", Layer7(new BatteryInfoResetRequest { Index = 0 }));
            // C8 gives Batt_UL 200, and F6 read as a signed byte gives -10 degrees.
            var battery = Parse<BatteryInfoResetResponse>("00 01 02 C8 04 F6 06" + "00000000 00000000 00000000 0000 00");
            Assert.Equal(200, battery.Data.Batt_UL);
            Assert.Equal(-10, battery.Data.Batt_Temp);

            // Length is one byte (B4 = 180), then the offset as little-endian 32-bit: 68010000 =
            // 0x168 = 360.
            Assert.Equal("8205B468010000", Layer7(new EpromReadRequest { Length = 180, Offset = 360 }));
            Assert.Equal("0102030405", Hex(Parse<EpromReadResponse>("00 0102030405").EpromData));

            var flash = Parse<FlashBatteryValueReadResponse>("00 C8F6 000A");
            var sample = Assert.IsType<FlashBatteryValueDataset>(flash.Elemente.First());
            // The voltage is computed from the raw sample bytes, so the reported 3.2 is not a byte
            // value from the fixture.
            Assert.Equal(3.2, sample.BatteryVoltage);
            Assert.Equal(-10, sample.Temperatrue);
            Assert.Equal(0, ((FlashBatteryValueDataset)flash.Elemente.Last()).Temperatrue);
        }
    }
}
