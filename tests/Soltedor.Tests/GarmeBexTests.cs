using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using GarmeBex;
using GarmeBex.Entities;
using SoltedorBoxRecipes;
using SoltedorBoxServer;
using WebSocketSharp.Server;
using Xunit;

namespace Soltedor.Tests
{
    /// <summary>
    /// The stand-in box on https://127.0.0.1:443, shared by the tests of the box client and of the
    /// OSS import/export, which run one after another.
    /// </summary>
    public class BoxFixture : IDisposable
    {
        /// <summary>
        /// Loopback host that both the fixture server and every client in the tests use.
        /// </summary>
        public const string Host = "127.0.0.1";
        /// <summary>
        /// Must match the login and password passed to BoxServer in the constructor, or every
        /// request here gets Unauthorized.
        /// </summary>
        public static readonly NetworkCredential Admin = new NetworkCredential("admin", "admin");
        /// <summary>
        /// The GUID in "N" format makes the folder name unique per fixture instance, and
        /// GetFullPath resolves it against the current directory when the fixture is built.
        /// </summary>
        public readonly string OssFolder = Path.GetFullPath("oss-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Owned by the fixture and disposed with it after the collection's last test.
        /// </summary>
        readonly BoxServer _Server;

        public BoxFixture()
        {
            // The folder has to exist before the server is built, because the server is handed its
            // path.
            Directory.CreateDirectory(OssFolder);
            // The certificate file is looked up in the working directory, and the "admin"/"admin"
            // pair here must stay in step with Admin.
            _Server = new BoxServer(IPAddress.Loopback, BoxServer.LoadCertificate(Path.GetFullPath("test-box.pfx")), "admin", "admin", OssFolder);
            // xUnit builds the collection fixture once, so a single server serves every test in
            // the collection.
            _Server.Start();
        }

        /// <summary>
        /// Disposing the fixture disposes the server, which frees the port for other runs.
        /// </summary>
        public void Dispose() => _Server.Dispose();
    }

    /// <summary>
    /// DisableParallelization keeps this collection from running beside other collections, since
    /// its tests bind fixed ports and share server state.
    /// </summary>
    [CollectionDefinition("box", DisableParallelization = true)]
    public class BoxCollection : ICollectionFixture<BoxFixture>
    {
    }

    /// <summary>
    /// Joining the "box" collection is what brings up the fixture server; the class itself never
    /// takes the fixture instance.
    /// </summary>
    [Collection("box")]
    public class GarmeBexTests
    {
        /// <summary>
        /// xUnit creates a new class instance per test, so each test gets fresh clients and its own
        /// Progress subscriptions.
        /// </summary>
        const string Host = BoxFixture.Host;
        readonly SoltedorBoxRequest box = new SoltedorBoxRequest(Host, BoxFixture.Admin);
        readonly SoltedorBoxRequestUnofficial unofficial = new SoltedorBoxRequestUnofficial(Host, BoxFixture.Admin);

        /// <summary>
        /// Assert.Throws needs exactly SoltedorBoxRequestException; a missing exception or another
        /// exception type fails the test before any Error is returned.
        /// </summary>
        static RequestError ErrorOf(Action request) => Assert.Throws<SoltedorBoxRequestException>(request).Error;

        [Fact]
        public void Login_IdentifiesTheBoxAndChecksCredentials()
        {
            var info = box.GetSoltedorBoxInfo();
            Assert.Equal(12, info.Id.Length);
            Assert.True(info.IsApiVersionGreaterOrEqualThan(14));
            Assert.False(info.IsApiVersionGreaterOrEqualThan(15));
            Assert.Equal("admin", box.GetUser("admin").Login);

            // Same login with a wrong password, used to show that credentials are really checked.
            var intruder = new SoltedorBoxRequest(Host, new NetworkCredential("admin", "wrong"));
            Assert.Equal(RequestError.Unauthorized, ErrorOf(() => intruder.GetUser("admin")));
        }

        [Fact]
        public void Failures_AreToldApartAndMissingThingsReadAsNull()
        {
            // Nothing listens on 127.0.0.2; 127.0.0.3 takes the connection and never answers.
            Assert.Equal(RequestError.ConnectFailure, ErrorOf(() => new SoltedorBoxRequest("127.0.0.2", BoxFixture.Admin).GetSoltedorBoxInfo()));
            // Accepts TCP connections on port 443 of another loopback address but never answers,
            // so the client connects and then has to time out.
            var silent = new TcpListener(IPAddress.Parse("127.0.0.3"), 443);
            silent.Start();
            try
            {
                // A small ResponseTimeout keeps the wait short; the expected error is Timeout, as
                // distinct from ConnectFailure above.
                Assert.Equal(RequestError.Timeout, ErrorOf(() => new SoltedorBoxRequest("127.0.0.3", BoxFixture.Admin) { ResponseTimeout = 2 }.GetSoltedorBoxInfo()));
            }
            finally
            {
                // Stopped in finally so the port is released even if the assertion fails.
                silent.Stop();
            }

            // The three reads differ on an unknown id: GetDevice returns null, GetDeviceCustomData
            // throws NotFound, and the unofficial network read returns null.
            Assert.Null(box.GetDevice("FFFFFFFFFFFF"));
            Assert.Equal(RequestError.NotFound, ErrorOf(() => box.GetDeviceCustomData("FFFFFFFFFFFF")));
            Assert.Null(unofficial.GetDeviceNetworkConfiguration("0C0000000001"));

            // The accept-all certificate callback stands once however many requests are sent.
            box.GetSoltedorBoxInfo();
            // Counted after a first request has set the callback; if later requests added
            // handlers, the delegate count would grow.
            int callbacks = System.Net.ServicePointManager.ServerCertificateValidationCallback.GetInvocationList().Length;
            box.GetSoltedorBoxInfo();
            box.GetSoltedorBoxInfo();
            Assert.Equal(callbacks, System.Net.ServicePointManager.ServerCertificateValidationCallback.GetInvocationList().Length);
        }

        [Fact]
        public void Clock_IsSetAndSyncedByNtp()
        {
            // A fixed UTC time far from now, so the NTP step below visibly moves the clock.
            var set = new DateTime(2031, 5, 6, 7, 8, 9, DateTimeKind.Utc);
            Assert.True(box.SetSoltedorBoxDatetime(new SoltedorBoxDatetime { Datetime = set }).Success);
            // Allows up to one minute between setting the clock and reading it back.
            Assert.InRange(box.GetSoltedorBoxDatetime(), set, set.AddMinutes(1));

            // ForceNTPSync with the loopback server should pull the box clock back to real time,
            // within a minute either way.
            Assert.True(unofficial.SetSoltedorBoxNTP(new SoltedorBoxNTP { NTPClient = true, ForceNTPSync = true, NTPServer1 = "127.0.0.1" }).Success);
            Assert.Equal("127.0.0.1", unofficial.GetSoltedorBoxNTP().NTPServer1);
            Assert.InRange(box.GetSoltedorBoxDatetime(), DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow.AddMinutes(1));
        }

        /// <summary>
        /// Runs make under the given TZ, clearing TimeZoneInfo's cache so TimeZoneInfo.Local is
        /// read again; the finally restores the old TZ (a null value removes the variable) and
        /// clears the cache again so later code sees the original zone.
        /// </summary>
        static SoltedorBoxDST InZone(string zone, Func<SoltedorBoxDST> make)
        {
            string before = Environment.GetEnvironmentVariable("TZ");
            Environment.SetEnvironmentVariable("TZ", zone);
            TimeZoneInfo.ClearCachedData();
            try
            {
                return make();
            }
            finally
            {
                Environment.SetEnvironmentVariable("TZ", before);
                TimeZoneInfo.ClearCachedData();
            }
        }

        /// <summary>
        /// The value is formatted without any conversion, so callers must pass times that are
        /// already UTC.
        /// </summary>
        static string Utc(DateTime time) => time.ToString("yyyy-MM-ddTHH:mm:ssZ");

        /// <summary>
        /// With last set, starts at the month's last day and steps back; otherwise starts at the
        /// first day and steps forward; for example, a month ending on a Wednesday steps back three
        /// days.
        /// </summary>
        static DateTime Sunday(int year, int month, bool last)
        {
            var day = last ? new DateTime(year, month, DateTime.DaysInMonth(year, month)) : new DateTime(year, month, 1);
            while (day.DayOfWeek != DayOfWeek.Sunday) day = day.AddDays(last ? -1 : 1);
            return day;
        }

        [Fact]
        public void DstTable_FollowsTheLocalZoneAndGoesToTheBox()
        {
            // Make(3) is expected to cover three years starting with the current local year.
            int year = DateTime.Now.Year;
            var paris = InZone("Europe/Paris", () => SoltedorBoxDSTFactory.Make(3));
            // Offsets are strings of seconds: 3600 is one hour of standard offset and one hour of
            // summer shift.
            Assert.Equal("3600", paris.LocalOffset);
            Assert.Equal("3600", paris.SummerDelta);
            // Both switches are at 01:00 UTC on the last Sundays of March and October.
            Assert.Equal(Enumerable.Range(year, 3).Select(y => Utc(Sunday(y, 3, true).AddHours(1))), paris.Summer);
            Assert.Equal(Enumerable.Range(year, 3).Select(y => Utc(Sunday(y, 10, true).AddHours(1))), paris.Winter);

            // Sydney's summer starts on the first Sunday of October at 02:00 and ends on the first
            // Sunday of April of the next year at 03:00 summer time: both 16:00 UTC the day before.
            var sydney = InZone("Australia/Sydney", () => SoltedorBoxDSTFactory.Make(1));
            // 36000 seconds is the ten-hour standard offset.
            Assert.Equal("36000", sydney.LocalOffset);
            // Sunday 00:00 minus 8 hours is Saturday 16:00, which is 02:00 Sunday at UTC+10.
            Assert.Equal(Utc(Sunday(year, 10, false).AddHours(-8)), sydney.Summer[0]);
            // 03:00 summer time is UTC+11, which again gives Saturday 16:00 UTC, hence the same
            // minus 8 hours.
            Assert.Equal(Utc(Sunday(year + 1, 4, false).AddHours(-8)), sydney.Winter[0]);

            // API level 14 asks for ten years.
            var info = box.GetSoltedorBoxInfo();
            // Make(info) picks the number of years from the API level; only non-null Winter
            // entries are counted, so unused slots don't change the result.
            Assert.Equal(10, InZone("Europe/Paris", () => SoltedorBoxDSTFactory.Make(info)).Winter.Count(w => w != null));

            Assert.True(box.SetSoltedorBoxDST(paris).Success);
            // Round trip: the summer switch times sent to the box must come back unchanged.
            var stored = box.GetSoltedorBoxDST();
            Assert.Equal(paris.Summer, stored.Summer);
            Assert.Equal("3600", stored.SummerDelta);
        }

        [Fact]
        public void Settings_NetworkHttpsLogLevelsStatusAndInstantiation()
        {
            // Read, change, write back, so that every other network field keeps the value the box
            // reported.
            var network = unofficial.GetSoltedorBoxNetwork();
            Assert.Equal("127.0.0.1", network.Address);
            network.Hostname = "door-box";
            Assert.True(unofficial.SetSoltedorBoxNetwork(network).Success);
            Assert.Equal("door-box", unofficial.GetSoltedorBoxNetwork().Hostname);

            var https = box.GetHttpsConfig();
            // The box returns its certificate as PEM text.
            Assert.StartsWith("-----BEGIN CERTIFICATE-----", https.Certificate);
            Assert.True(box.SetHttpsConfig(new HttpsConfig { Certificate = https.Certificate, PrivateKey = "key" }).Success);
            Assert.Equal("key", box.GetHttpsConfig().PrivateKey);
            // A certificate that isn't PEM is refused with BadRequest.
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.SetHttpsConfig(new HttpsConfig { Certificate = "no certificate" })));

            // Every level is sent, zeros included.
            Assert.True(unofficial.SetSoltedorBoxLogConfiguration(new SoltedorBoxLogConfiguration { LogLevel = 3 }).Success);
            // PhpLogLevel was never set, so reading back 0 shows the zero level was sent and
            // stored.
            var levels = unofficial.GetSoltedorBoxLogConfiguration();
            Assert.Equal(3, levels.LogLevel);
            Assert.Equal(0, levels.PhpLogLevel);

            var status = unofficial.GetSystemStatus();
            Assert.Equal(Environment.MachineName, status.Info.Info.Hostname);
            Assert.True(long.Parse(status.Memory.Memory.Total) > 0);
            Assert.Equal("/", status.FileSystem.Mount.Single().PartitionInfo.MountPoint);
            Assert.Contains(unofficial.GetSystemComponentsVersion(), v => v.Component == "SoltedorBoxServer");

            // Instantiation returns the generated credentials and stores the serial number, which
            // later shows up in the box info.
            var keys = box.Instantiate(new SoltedorBoxConfig { SerialNumber = "SN-1", ObjectNumber = "7" });
            Assert.True(keys.Success);
            // The test expects a 16-character root password and the master public key as XML
            // containing a Modulus element.
            Assert.Equal(16, keys.DomboxRootPasswd.Length);
            Assert.Contains("<Modulus>", keys.DomboxSystemMasterPub);
            Assert.NotEmpty(keys.DomboxRootSshPpk);
            // The slave device id is the serial number with "-S" appended.
            Assert.Equal("SN-1-S", keys.DomboxSystemGetKeysSlaveDeviceId);
            Assert.Equal("SN-1", box.GetSoltedorBoxInfo().SerialNumber);
            // A second instantiation, here with another serial and no ObjectNumber, is refused.
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.Instantiate(new SoltedorBoxConfig { SerialNumber = "SN-2" })));
        }

        [Fact]
        public void Backup_RestoresWithItsPasswordOnly_AndLogsAreRead()
        {
            var backup = box.GetSoltedorBoxBackup(new SoltedorBoxBackup { Password = "secret" });
            Assert.Equal("secret", backup.Password);
            // Holiday 7 is created after the backup, so the bundle doesn't contain it.
            Assert.True(box.SetHoliday(new Holiday { Id = 7, From = new DateTime(2030, 12, 24), To = new DateTime(2030, 12, 26), Class = "1" }).Success);

            // A wrong password is refused with BadRequest and an ErrorReason text; holiday 7 still
            // existing shows the failed restore changed nothing.
            var wrong = Assert.Throws<SoltedorBoxRequestException>(() => box.SetSoltedorBoxBackup(new SoltedorBoxBackup { Password = "guess", Bundle = backup.Bundle }));
            Assert.Equal(RequestError.BadRequest, wrong.Error);
            Assert.Equal("wrong password or broken bundle", wrong.Result.ErrorReason);
            Assert.NotNull(box.GetHoliday(7));

            // Restoring with the right password rolls the box back to the state saved in the
            // bundle, which drops holiday 7.
            Assert.True(box.SetSoltedorBoxBackup(backup).Success);
            Assert.Null(box.GetHoliday(7));

            // The box log comes base64-encoded; the test expects an access line for the failed
            // restore naming the user, the source host, the verb, the path and the 400 status.
            string log = Encoding.UTF8.GetString(Convert.FromBase64String(box.GetSoltedorBoxLogs().DomboxLogBase64));
            Assert.Contains("admin@127.0.0.1 POST /api/dombox/config/restore 400", log);
        }

        [Fact]
        public void Devices_AreListedFilteredAndReadOneByOne()
        {
            // Without the flags, devices come back without State.
            var all = box.GetDevices().ToList();
            Assert.Contains(all, d => d.Id == "0A0000000001" && d.IsRfnm);
            Assert.All(all, d => Assert.Null(d.State));

            // The first flag fills State and the second fills Details; the status filter keeps
            // only Synced devices.
            var synced = box.GetDevices(DeviceStatus.Synced, true, true).ToList();
            Assert.NotEmpty(synced);
            Assert.All(synced, d => Assert.Equal(DeviceStatus.Synced, d.State.Status));
            Assert.Equal("B-0C0000000002", synced.Single(d => d.Id == "0C0000000002").Details.ProductionData.BodyNumber);

            // State requested, Details not, so only Details stays null.
            var cylinder = box.GetDevice("0C0000000002", true, false);
            Assert.True(cylinder.IsCylinder);
            Assert.Equal("0A0000000001", cylinder.ParentId);
            Assert.Equal(OperatingMode.Online, cylinder.OperatingMode);
            Assert.NotNull(cylinder.State);
            Assert.Null(cylinder.Details);
        }

        [Fact]
        public void Lifecycle_CoupleMoveReprogramUncoupleAndForget()
        {
            // This device is used only by this test, since the lifecycle below couples it, moves
            // it and finally forgets it.
            const string id = "0C0000000003";
            Assert.True(box.CoupleDevice(id, new DeviceConfiguration { OpenDelay = 8 }).Success);
            Assert.Equal(DeviceStatus.Synced, box.GetDevice(id, true, false).State.Status);
            Assert.Equal(8, box.GetDeviceConfiguration(id).OpenDelay);
            // Coupling a device that is already coupled is refused.
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.CoupleDevice(id, new DeviceConfiguration())));

            Assert.Contains(box.GetParentsForDevice(id), p => p.Id == "0A0000000001");
            Assert.True(box.SwitchDeviceOnline(new SwitchOnlineDetails { DeviceId = id, RfnmId = "0A0000000001" }).Success);
            Assert.Equal(OperatingMode.Online, box.GetDevice(id).OperatingMode);
            // Switching online through a cylinder id instead of an RFNM is refused.
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.SwitchDeviceOnline(new SwitchOnlineDetails { DeviceId = id, RfnmId = "0C0000000001" })));

            // Only the listed children move to the substitute RFNM; the other cylinder keeps its
            // old parent.
            Assert.True(box.ReplaceRfnm(new ReplaceRfnmDetails { OldRfnm = "0A0000000001", SubstituteRfnm = "0A0000000002", ChildrenToTransfer = new[] { id } }).Success);
            Assert.Equal("0A0000000002", box.GetDevice(id).ParentId);
            Assert.Equal("0A0000000001", box.GetDevice("0C0000000002").ParentId);

            Assert.True(box.ReprogramDevice(id).Success);
            Assert.True(box.SwitchDeviceOffline(id).Success);
            Assert.Equal(OperatingMode.Offline, box.GetDevice(id).OperatingMode);
            Assert.True(box.UncoupleDevice(id).Success);
            // Uncoupling puts the device back to New, and a New device can't be reprogrammed.
            Assert.Equal(DeviceStatus.New, box.GetDevice(id, true, false).State.Status);
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.ReprogramDevice(id)));

            Assert.True(box.CoupleDevice(id, new DeviceConfiguration()).Success);
            // A coupled device is only forgotten with force set to true.
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.ForgetDevice(id, false)));
            Assert.True(box.ForgetDevice(id, true).Success);
            Assert.Null(box.GetDevice(id));

            // Without force, forgetting all devices leaves the coupled ones.
            Assert.True(box.ForgetDevices().Success);
            // Other tests rely on the devices that stay coupled here, so they must not depend on
            // the uncoupled devices this call forgets.
            Assert.Null(box.GetDevice("0C0000000004"));
            Assert.NotNull(box.GetDevice("0C0000000002"));
        }

        [Fact]
        public void Commands_ChangeTheDeviceAndLeaveEvents()
        {
            const string id = "0C0000000001";
            // Starts after the last event the device already has, so only events caused by this
            // test are read.
            long first = box.GetDevice(id, true, false).State.EventLast + 1;
            Assert.True(box.SendCommand(id, DeviceCommand.PermanentlyOpen).Success);
            Assert.Equal("open-permanently", box.GetDevice(id, true, false).State.AccessMode);
            Assert.True(box.SendCommand(id, DeviceCommand.Normal).Success);
            Assert.Equal("normal", box.GetDevice(id, true, false).State.AccessMode);
            Assert.True(box.SendCommand(id, DeviceCommand.RFLinkTest).Success);
            // A command name the box doesn't know is refused.
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.SendCommand(id, "explode")));

            var events = box.GetDeviceEvents(id, "0", first.ToString()).ToList();
            // Each command leaves one event, in the order sent; the RF link test event names the
            // parent RFNM.
            Assert.Equal(new[] { "permanently-open", "normal", "rf-test" }, events.Select(e => e.What));
            Assert.Equal("0A0000000001", events[2].RFLinkDetails.Device);
            // Passing "1" as the fourth argument is expected to yield a single event.
            Assert.Single(box.GetDeviceEvents(id, "0", first.ToString(), "1"));
        }

        [Fact]
        public void DeviceSettings_AreWrittenAndReadBack()
        {
            const string id = "0C0000000002";
            // Read, change one field, write back, so the other settings keep their values.
            var config = box.GetDeviceConfiguration(id);
            Assert.Equal(id, config.Id);
            config.PermanentOpeningWeek = 2;
            Assert.True(box.SetDeviceConfiguration(id, config).Success);
            Assert.Equal(2, box.GetDeviceConfiguration(id).PermanentOpeningWeek);

            Assert.Null(box.GetPackId(id));
            Assert.True(box.SetPackId(id, new PackId { EnablePackId = "true", ZoneId = "12", MasterKey = "00112233" }).Success);
            var packId = box.GetPackId(id);
            Assert.Equal("12", packId.ZoneId);
            // The master key is written but comes back empty.
            Assert.Equal("", packId.MasterKey);
            // After each delete the read returns null rather than an empty record.
            Assert.True(box.DeletePackId(id).Success);
            Assert.Null(box.GetPackId(id));

            Assert.True(box.SetMultiUser(id, new MultiUserConfig { ClassicStartSector = 4, BlinkingTime = 3 }).Success);
            Assert.Equal(4, box.GetMultiUser(id).ClassicStartSector);
            Assert.True(box.DeleteMultiUser(id).Success);
            Assert.Null(box.GetMultiUser(id));

            Assert.True(box.SetDeviceCustomData(id, new DeviceCustomData { TpsName = "Front door", MuteBuzzer = true }).Success);
            Assert.Equal("Front door", box.GetDeviceCustomData(id).TpsName);
            Assert.True(box.SetExternalReaders(id, new DeviceExternalReaders { Reader2 = "R-2" }).Success);
            Assert.Equal("R-2", box.GetExternalReadersConfiguration(id).Reader2);
            Assert.True(box.SetInputConfiguration(id, new InputConfig { WatchDoorLeftOpenedDuration = 30, MainOutput = new MainOutput { function = "alarm", ActivationDuration = 5 } }).Success);
            Assert.Equal("alarm", box.GetInputConfiguration(id).MainOutput.function);

            // Sets the device's wanted IP through the unofficial client; the read also returns the
            // device id.
            Assert.True(unofficial.SetDeviceNetworkConfiguration(new DeviceNetwork { Id = id, WantedNetworkIp = "127.0.0.10" }).Success);
            var network = unofficial.GetDeviceNetworkConfiguration(id);
            Assert.Equal("127.0.0.10", network.WantedNetworkIp);
            Assert.Equal(id, network.Id);
        }

        [Fact]
        public void TagPermissions_AreSetListedAndDeleted()
        {
            const string id = "0C0000000001";
            // From is given in UTC and compared below with an unspecified-kind value; DateTime
            // equality ignores Kind, so the ticks alone must match.
            var tag = new TagPermission
            {
                DeviceId = id, Id = 2, TagId = "47.00000000000001", AuthMode = TagPermissionValues.AuthModeUidOnly,
                Role = TagPermissionValues.RoleNormal, WeekSchedule = 1, From = new DateTime(2030, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            };
            Assert.True(box.SetTagPermission(tag).Success);
            // The same object is sent again into slot 5 with another role, with false as the extra
            // argument.
            tag.Id = 5;
            tag.Role = TagPermissionValues.RoleOpenPermanently;
            Assert.True(box.SetTagPermission(tag, false).Success);

            // Sorted by Id so the test doesn't depend on the order the box returns; only the two
            // set slots come back.
            var bulk = box.GetTagPermissionsBulk(id).OrderBy(t => t.Id).ToList();
            Assert.Equal(new[] { 2, 5 }, bulk.Select(t => t.Id));
            Assert.All(bulk, t => Assert.Equal(id, t.DeviceId));
            Assert.Equal(new DateTime(2030, 1, 1), bulk[0].From);

            var slots = box.GetTagPermissions(id).ToList();
            // The slot list runs up to the highest slot used, 0 to 5, and unused slots read as
            // empty permissions.
            Assert.Equal(6, slots.Count);
            Assert.True(slots[3].IsEmpty());
            Assert.Equal(TagPermissionValues.RoleOpenPermanently, slots[5].Role);
            Assert.Equal("47.00000000000001", box.GetTagPermission(id, 2).TagId);
            // An unknown auth mode with an odd tag id is refused.
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.SetTagPermission(new TagPermission { DeviceId = id, Id = 1, TagId = "x", AuthMode = "pin" })));

            Assert.True(box.DelTagPermission(id, 2).Success);
            Assert.Null(box.GetTagPermission(id, 2));
            Assert.True(box.ForgetTags(id).Success);
            // Once every tag is forgotten, the slot list is null rather than empty.
            Assert.Null(box.GetTagPermissions(id));
        }

        [Fact]
        public void Schedules_DaysWeeksAndHolidays()
        {
            var day = new DaySchedule { Id = 1, Activation = "per-timespan" };
            day.TimespansOn.Add(new TimeInterval { From = "08:00", To = "12:00" });
            day.TimespansOn.Add(new TimeInterval { From = "14:00", To = "18:00" });
            Assert.True(box.SetDaySchedule(day).Success);
            var read = box.GetDaySchedule(1);
            // Both time spans come back in the order they were sent.
            Assert.Equal(new[] { "08:00-12:00", "14:00-18:00" }, read.TimespansOn.Select(t => t.From + "-" + t.To));
            // The count expects exactly one other day schedule besides id 1.
            Assert.Equal(2, box.GetDaySchedules().Count());
            Assert.Equal(RequestError.BadRequest, ErrorOf(() => box.SetDaySchedule(new DaySchedule { Id = 2, Activation = "sometimes" })));
            Assert.True(box.DelDaySchedule(1).Success);
            Assert.Null(box.GetDaySchedule(1));

            Assert.True(box.SetWeekSchedule(new WeekSchedule { Id = 0, Activation = WeekTemplateValues.ActivationPerDay, Monday = 1, Holiday1 = 1 }).Success);
            // Single expects no other week schedule on the box.
            Assert.Equal(1, box.GetWeekSchedules().Single().Monday);
            Assert.True(box.DelWeekSchedule(0).Success);
            Assert.Null(box.GetWeekSchedule(0));

            Assert.True(box.SetHoliday(new Holiday { Id = 0, From = new DateTime(2030, 5, 1), To = new DateTime(2030, 5, 2), Class = "2" }).Success);
            // First expects holiday 0 to come first in the list.
            Assert.Equal(new DateTime(2030, 5, 1), box.GetHolidays().First().From);
            Assert.True(box.DelHoliday(0).Success);
            Assert.Null(box.GetHoliday(0));
        }

        [Fact]
        public void Users_TemplatesAndSpecialCards()
        {
            // A second user, used only here, whose own client checks what the password and
            // permission settings do.
            var user = new User { Login = "guard", Password = "pw1", Active = true, Permissions = new UserPermission { Events = true } };
            Assert.True(box.SetUser(user).Success);
            var guard = new SoltedorBoxRequest(Host, new NetworkCredential("guard", "pw1"));
            Assert.True(guard.GetUser("guard").Permissions.Events);
            // The box never returns a user's password.
            Assert.Null(guard.GetUser("guard").Password);
            Assert.Single(box.GetUserPermission(user));

            Assert.True(box.SetUserPassword("guard", new UserPassword { Password = "pw2" }).Success);
            // After the password change, the client holding the old password is rejected.
            Assert.Equal(RequestError.Unauthorized, ErrorOf(() => guard.GetUsers()));
            guard = new SoltedorBoxRequest(Host, new NetworkCredential("guard", "pw2"));
            Assert.Contains(guard.GetUsers(), u => u.Login == "admin");
            Assert.True(box.SetUserState("guard", new UserState { Active = false }).Success);
            // Deactivating the user rejects even the current password.
            Assert.Equal(RequestError.Unauthorized, ErrorOf(() => guard.GetUsers()));
            Assert.True(box.DelUser(user).Success);
            Assert.Null(box.GetUser("guard"));

            Assert.True(box.SetTemplate(new Template { Template1 = new TemplateDetails { LKL = "1", AUT = "2" } }).Success);
            Assert.True(box.SetTemplateRAW(new TemplateRAW { Templates = "raw" }).Success);

            Assert.True(unofficial.SetSpecialCard(new SpecialCard { Master_card = "47.00000000000009" }).Success);
            // Special card written and read back through the unofficial client, then deleted until
            // the read is null.
            Assert.Equal("47.00000000000009", unofficial.GetSpecialCard().Master_card);
            Assert.True(unofficial.DelSpecialCard().Success);
            Assert.Null(unofficial.GetSpecialCard());
        }

        [Fact]
        public void OssConfigurationAndDoors()
        {
            // Read, change one field, write back, so the rest of the OSS settings are kept.
            var config = box.GetOSSConfiguration();
            Assert.Equal("F51BC0", config.Desfire.Aid);
            config.MifareClassic.StartBlock = "8";
            Assert.True(box.SetOSSConfiguration(config).Success);
            Assert.Equal("8", box.GetOSSConfiguration().MifareClassic.StartBlock);

            // The door's OSS id is SiteId and DoorId joined by a dot, which is how it is looked up
            // below.
            var door = new OSSDoor { SiteId = "3", DoorId = "9", Name = "Lab", DoorGroups = new[] { "1", "2" } };
            Assert.True(box.SetOSSDoor(door).Success);
            Assert.Equal(new[] { "1", "2" }, box.GetOSSDoor("3.9").DoorGroups);
            Assert.Contains(box.GetOSSDoors(), d => d.OssId == "3.9" && d.Name == "Lab");
            Assert.True(box.DelOSSDoor(door).Success);
            Assert.Null(box.GetOSSDoor("3.9"));
            // Recreated so that DeleteAllOssDoor has a door to remove.
            Assert.True(box.SetOSSDoor(door).Success);
            Assert.True(box.DeleteAllOssDoor().Success);
            // The client reads the empty list as null.
            Assert.Null(box.GetOSSDoors());
        }

        [Fact]
        public void Events_ArriveLiveOverWss()
        {
            var listener = new SoltedorBoxEventRequest(Host, BoxFixture.Admin);
            // EventReceived runs on the listener's side, so events are handed over through a
            // thread-safe blocking queue.
            var received = new BlockingCollection<Event>();
            var opened = new ManualResetEventSlim();
            listener.EventReceived += (s, e) => received.Add(e.Event);
            // The command must be sent only after the connection is up, or its event could go out
            // before the listener is there to hear it.
            listener.Progress += (s, e) => { if (e.Message == "Connection established") opened.Set(); };
            using (var cancel = new CancellationTokenSource())
            {
                var listening = listener.ListenAsync(cancel.Token);
                Assert.True(opened.Wait(TimeSpan.FromSeconds(10)));
                Assert.True(box.SendCommand("0C0000000002", DeviceCommand.WakeUp).Success);
                // Waits up to 10000 ms; the event's What holds the command name.
                Assert.True(received.TryTake(out Event ev, 10000));
                Assert.Equal("0C0000000002", ev.Device);
                Assert.Equal(DeviceCommand.WakeUp, ev.What);
                // Cancelling the token must end ListenAsync within ten seconds.
                cancel.Cancel();
                Assert.True(listening.Wait(10000));
            }
        }

        /// <summary>Greets each listener with one event, over ws:// without TLS.</summary>
        class Greeter : WebSocketBehavior
        {
            /// <summary>
            /// Sends one JSON event as soon as a client connects, so the test needs no command.
            /// </summary>
            protected override void OnOpen() => Send("{\"device\":\"D1\",\"what\":\"hello\"}");
        }

        [Fact]
        public void Events_ArriveOverPlainWs()
        {
            // Plain WebSocket server, with secure set to false, on loopback port 80; it serves the
            // events path the client connects to.
            var server = new WebSocketServer(IPAddress.Loopback, 80, false);
            server.AddWebSocketService<Greeter>("/api/events");
            server.Start();
            try
            {
                // Built with no credentials; this listener has to reach the plain ws server above
                // without TLS.
                var listener = new SoltedorBoxEventRequest(true, Host, null);
                var received = new BlockingCollection<Event>();
                listener.EventReceived += (s, e) => received.Add(e.Event);
                using (var cancel = new CancellationTokenSource())
                {
                    var listening = listener.ListenAsync(cancel.Token);
                    Assert.True(received.TryTake(out Event ev, 10000));
                    Assert.Equal("hello", ev.What);
                    cancel.Cancel();
                    Assert.True(listening.Wait(10000));
                }
            }
            finally
            {
                // Stopped in finally so port 80 is released even when an assertion fails.
                server.Stop();
            }
        }

        [Fact]
        public void Progress_PairsEachRequestWithItsResponse_AndReadOnlyWritesNothing()
        {
            var seen = new List<RequestProgressEventArgs>();
            // Records every progress event in order; the handler stays attached for the rest of
            // the test.
            box.Progress += (s, e) => seen.Add(e);
            box.GetSoltedorBoxInfo();
            Assert.Equal(2, seen.Count);
            Assert.Equal(RequestStep.Submit, seen[0].Step);
            Assert.Equal(RequestStep.Response, seen[1].Step);
            // The Submit and Response events of one request share a Guid, which is how they are
            // paired.
            Assert.Equal(seen[0].Request.Guid, seen[1].Request.Guid);
            Assert.Equal("GET", ((RequestSubmit)seen[0].Request).Verb);
            Assert.Equal(HttpStatusCode.OK, ((RequestResponse)seen[1].Request).Code);

            // In read-only mode the POST is still reported as submitted, yet holiday 9 never
            // reaches the box.
            box.IsReadOnly = true;
            box.SetHoliday(new Holiday { Id = 9, Class = "1" });
            Assert.Equal("POST", ((RequestSubmit)seen[2].Request).Verb);
            box.IsReadOnly = false;
            Assert.Null(box.GetHoliday(9));
        }

        [Fact]
        public void TagIdManager_ConvertsBothWays()
        {
            // "01" seal prefix mapped to "47": "0123456789ABCDEF" loses "01" and becomes "47."
            // plus the remaining 14 digits.
            var manager = new TagIdManager("01", "012", "47", false);
            Assert.Equal("47.23456789ABCDEF", manager.SealTagIdToDomboxTagId("0123456789ABCDEF"));
            Assert.Equal("0123456789ABCDEF", manager.DomboxTagIdToSealTagId("47.23456789ABCDEF"));
            // A foreign prefix is kept.
            Assert.Equal("99.23456789ABCDEF", manager.SealTagIdToDomboxTagId("9923456789ABCDEF"));
            Assert.Equal("9923456789ABCDEF", manager.DomboxTagIdToSealTagId("99.23456789ABCDEF"));

            // With reversal, the bytes after the prefix are flipped: 23 45 67 89 AB CD EF becomes
            // EF CD AB 89 67 45 23; the "47." given here with its dot yields the same format.
            var reversed = new TagIdManager("01", "012", "47.", true);
            Assert.Equal("47.EFCDAB89674523", reversed.SealTagIdToDomboxTagId("0123456789ABCDEF"));
            Assert.Equal("0123456789ABCDEF", reversed.DomboxTagIdToSealTagId("47.EFCDAB89674523"));
        }
    }
}
