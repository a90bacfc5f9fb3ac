/*
 * Exercises the desktop app's login, bridge, device, event, schedule, settings and logging code
 * against the box at Host. The first instance's constructor logs in and stores the session in a
 * static field, and later instances reuse it. Run, Call, Done and Until turn the app's
 * callback-style requests into blocking calls. Run clears the synchronization context, Call waits
 * on a TaskCompletionSource that the callback completes, and Until polls a condition every 50 ms
 * until Wait runs out. Several facts change the box or shared singletons and put them back in
 * finally blocks or at their end, since later facts read the same box.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using DrareRio;
using DrareRio.Entities;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.ViewModel;
using GarmeBex;
using GarmeBex.Entities;
using GarmeBex.Entities.SystemEntities;
using SoltedorBoxRecipes;
using Xunit;
using Resources = DrareRio.Properties.Resources;

namespace Soltedor.Tests
{
    /// <summary>
    /// The desktop app's jobs, from its view models and managers down to the stand-in box. WPF
    /// does not run here, so these are the app's classes that load without it: a method that
    /// names a WPF type anywhere (a message box, a brush) cannot run under Mono.
    /// </summary>
    [Collection("box")]
    public class DrareRioTests
    {
        /// <summary>
        /// Lock is the child device that the facts couple, configure and move. Rfnm is the parent
        /// the box lists for it, and OtherRfnm is the second parent used by the filter fact and by
        /// ReplaceRfnm.
        /// </summary>
        const string Host = BoxFixture.Host, Lock = "0C0000000005", Rfnm = "0A0000000002", OtherRfnm = "0A0000000001";
        /// <summary>
        /// One bound for every blocking wait here: dialog close, callbacks, Until polls and event
        /// takes.
        /// </summary>
        static readonly TimeSpan Wait = TimeSpan.FromSeconds(15);
        /// <summary>
        /// xUnit builds a new instance for each fact, so the login is kept static and done once. It
        /// stays null if the constructor fails before its last line, and the next instance then
        /// tries again.
        /// </summary>
        static LoginViewModel Session;

        /// <summary>Stands for the window manager: it tells when a dialog closes itself.</summary>
        class DialogCloser : Caliburn.Micro.DefaultPlatformProvider, Caliburn.Micro.IPlatformProvider
        {
            /// <summary>
            /// Set from the close action the view model asks for, so the constructor can wait on it
            /// from another thread.
            /// </summary>
            public readonly ManualResetEventSlim Closed = new ManualResetEventSlim();

            /// <summary>
            /// Hands back Closed.Set as the close action, so a view model closing itself touches no
            /// window; the views and dialogResult are ignored.
            /// </summary>
            Action Caliburn.Micro.IPlatformProvider.GetViewCloseAction(object viewModel, System.Collections.Generic.ICollection<object> views, bool? dialogResult) => Closed.Set;
        }

        /// <summary>
        /// The login dialog, then the bridge model's InitConnection as the main window runs it.
        /// Its last step, UpdateRoutine, reads the door file, whose error dialog is WPF: the device
        /// list and the general infos are read here through the same requests.
        /// </summary>
        public DrareRioTests()
        {
            if (Session != null) return;
            // Each of the helper's requests blocks a pool thread while Mono completes its I/O on
            // the pool as well.
            ThreadPool.SetMinThreads(32, 32);
            // The provider is installed before Login runs, so the dialog's close request reaches
            // this closer rather than a window manager.
            var closer = new DialogCloser();
            Caliburn.Micro.PlatformProvider.Current = closer;
            var login = new LoginViewModel { Ip = Host, User = "admin" };
            Run(() => login.Login("admin"));
            // Login reports through its close request, so ConnectionSuccess is read only after the
            // close has happened.
            Assert.True(closer.Closed.Wait(Wait));
            Assert.True(login.ConnectionSuccess);
            // Assert.Throws passes only for exactly FileNotFoundException. No exception, or any
            // other type, fails the constructor, and Session then stays unset.
            Run(() => Assert.Throws<FileNotFoundException>(() => SoltedorBridgeModel.Instance.InitConnection(login.Ip, login.User, login.Password)));
            // Assigned last, so a partly failed setup is repeated by the next instance.
            Session = login;
        }

        /// <summary>
        /// Starts the app's code without the test's synchronization context, so that its awaits
        /// go on on the thread pool, as they would on the dispatcher.
        /// </summary>
        static void Run(Action start)
        {
            // The current context is kept so it can be put back. Only the synchronous part of
            // start runs with no context, but awaits begun there capture none and resume on the
            // pool.
            var context = SynchronizationContext.Current;
            SynchronizationContext.SetSynchronizationContext(null);
            try
            {
                start();
            }
            finally
            {
                // Restored in finally, so an exception thrown by start does not leave the thread
                // without its context.
                SynchronizationContext.SetSynchronizationContext(context);
            }
        }

        /// <summary>One of GarmeBexHelper's requests, with what its callback gets.</summary>
        static T Call<T>(Action<Action<T>> request)
        {
            // The request gets answer.SetResult as its callback. A callback that runs twice makes
            // the second SetResult throw. A callback given null makes Call return null, which the
            // tag check below allows for.
            var answer = new TaskCompletionSource<T>();
            Run(() => request(answer.SetResult));
            // A false from Wait means 15 s passed without the callback; the assertion message
            // names that case.
            Assert.True(answer.Task.Wait(Wait), "the callback did not run");
            return answer.Task.Result;
        }

        /// <summary>
        /// Done suits requests whose callback gets a Result and reduces it to its Success flag.
        /// </summary>
        static bool Done(Action<Action<Result>> request) => Call(request).Success;

        static void Until(Func<bool> condition)
        {
            // The deadline is fixed once. The condition is checked before each sleep, so one that
            // already holds returns at once. An exception from the condition ends the loop and
            // fails the fact.
            var end = DateTime.Now + Wait;
            while (!condition())
            {
                Assert.True(DateTime.Now < end, "timed out");
                Thread.Sleep(50);
            }
        }

        /// <summary>
        /// Each call asks the box again through RefreshDevice, so Until loops over DeviceOf see the
        /// box's current state.
        /// </summary>
        static Device DeviceOf(string id) => Call<Device>(done => GarmeBexHelper.RefreshDevice(id, done));

        [Fact]
        public void Login_OpensTheSessionAndReadsTheBridgeAndItsDevices()
        {
            Assert.Contains(Host, Session.IPs);
            // The general info's Id must have 12 characters, the same length as the device id
            // constants above.
            Assert.Equal(12, Call<SoltedorBoxInfo>(GarmeBexHelper.GetGeneralInfo).Id.Length);
            var devices = Call<System.Collections.Generic.IEnumerable<Device>>(GarmeBexHelper.GetAllDevices).ToList();
            // Single fails unless exactly one device has Lock's id, and that device must name Rfnm
            // as its parent.
            Assert.Equal(Rfnm, devices.Single(d => d.Id == Lock).ParentId);
            Assert.NotNull(devices.Single(d => d.Id == Lock).State);

            var intruder = new LoginViewModel { Ip = Host, User = "admin" };
            Run(() => intruder.Login("wrong"));
            // A refused login reports through ErrorMsg, so it is polled rather than read once.
            Until(() => intruder.ErrorMsg == Resources.BadLogin);
            Assert.False(intruder.ConnectionSuccess);
            // 127.0.0.4 takes the connection and never answers.
            var silent = new TcpListener(IPAddress.Parse("127.0.0.4"), 443);
            // The option is set before Start so it applies to the bind on port 443.
            silent.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            silent.Start();
            try
            {
                // TestConnection returns synchronously. The listener is stopped in finally even
                // when the result differs.
                Assert.Equal(GarmeBexHelper.ConnectionResult.TIMEOUT, GarmeBexHelper.TestConnection("127.0.0.4", "admin", "admin"));
            }
            finally
            {
                silent.Stop();
            }
        }

        [Fact]
        public void DeviceFilters_JoinTheCheckedGroupsInOrder()
        {
            // The list UpdateRoutine builds; devices with a parent look the parent's name up in the
            // door file, whose error dialog is WPF.
            var devices = Call<System.Collections.Generic.IEnumerable<Device>>(GarmeBexHelper.GetAllDevices);
            // Only devices without a parent go into the list, so Lock never enters it and the
            // filters are checked over the parent devices alone.
            DevicesModel.Instance.BuildDeviceList(devices.Where(d => string.IsNullOrEmpty(d.ParentId)));
            var filters = DevicesFilterManager.Instance;
            var types = filters.ListOfFilters[Resources.Device];
            var states = filters.ListOfFilters[Resources.State];
            // ApplyFilter runs before each read, and the ids are sorted so the arrays compare
            // whatever order the model keeps them in.
            string[] Shown()
            {
                DevicesModel.Instance.ApplyFilter();
                return DevicesModel.Instance.FilteredDeviceList.Select(d => d.Id).OrderBy(id => id).ToArray();
            }
            try
            {
                filters.ActivateOrDeactivateFilter(Resources.Device, "ENiQ RFNM V1", types["ENiQ RFNM V1"], true);
                filters.ActivateOrDeactivateFilter(Resources.Device, "ENiQ RFNM V2", types["ENiQ RFNM V2"], true);
                // Two values checked in the same group widen the list: both parents show.
                Assert.Equal(new[] { OtherRfnm, Rfnm }, Shown());
                // (RFNM V1 or RFNM V2) and new: both are synced.
                filters.ActivateOrDeactivateFilter(Resources.State, Resources.FilterNew, states[Resources.FilterNew], true);
                Assert.Empty(Shown());
                filters.ActivateOrDeactivateFilter(Resources.Device, "ENiQ RFNM V2", types["ENiQ RFNM V2"], false);
                filters.ActivateOrDeactivateFilter(Resources.State, Resources.FilterSynced, states[Resources.FilterSynced], true);
                // With only the first device type left and both "new" and "synced" checked, only
                // Rfnm shows. Values in a group are joined with or, and groups are joined with
                // and.
                Assert.Equal(new[] { Rfnm }, Shown());
            }
            finally
            {
                // DevicesFilterManager is a shared singleton, so every filter set above is cleared
                // even when an assertion fails.
                filters.ActivateOrDeactivateFilter(Resources.Device, "ENiQ RFNM V1", types["ENiQ RFNM V1"], false);
                filters.ActivateOrDeactivateFilter(Resources.State, Resources.FilterNew, states[Resources.FilterNew], false);
                filters.ActivateOrDeactivateFilter(Resources.State, Resources.FilterSynced, states[Resources.FilterSynced], false);
            }
            // With no filter left, OtherRfnm shows again, which confirms the clearing.
            Assert.Contains(OtherRfnm, Shown());
        }

        [Fact]
        public void Events_AreFollowedFilteredAndWatched()
        {
            // A BlockingCollection lets the fact wait, with a timeout, for events raised on other
            // threads.
            var received = new BlockingCollection<EventViewModel>();
            EventHandler<DrareRio.Events.AllEventsArgs> listener = (s, e) => received.Add(e.Event);
            string refused = null;
            EventHandler<DrareRio.Events.TagRefusedEventArgs> badge = (s, e) => refused = e.TagId;
            // Handlers on the singleton are removed in finally, so later facts do not feed this
            // collection.
            EventsManager.Instance.AllEventListUpdate += listener;
            EventsManager.Instance.TagRefusedEventReceived += badge;
            try
            {
                // The wakeup comes back from the box as a live event through AllEventListUpdate.
                GarmeBexHelper.WakeupDevice(Lock);
                Assert.True(received.TryTake(out var wakeup, Wait));
                Assert.Equal("wakeup", wakeup.What);
                Assert.Equal(Lock, wakeup.Device);

                // The box's alive and a refused badge, in the box's spelling.
                EventsManager.Instance.EventReceivedRoutine(null, new EventReceivedEventArgs(new Event { What = "SoltedorBoxAlive", When = "2030-01-01T00:00:00Z" }));
                EventsManager.Instance.EventReceivedRoutine(null, new EventReceivedEventArgs(new Event
                {
                    What = "SoltedorDeviceDeniedUnauthorised", When = "2030-01-01T00:00:00Z", AccessEventData = new AccesEventData { TagId = "47.00000000000042" }
                }));
                Assert.Equal("47.00000000000042", refused);
                // An empty search leaves the filter's other settings in force, and those hide the
                // box's alive event.
                EventsFilterManager.Instance.Search(string.Empty);
                var shown = EventsManager.Instance.AllEvents.Where(EventsFilterManager.Instance.Filter).Select(e => e.What).ToList();
                Assert.DoesNotContain("SoltedorBoxAlive", shown);
                Assert.Contains("SoltedorDeviceDeniedUnauthorised", shown);

                // A reconnection, also after a stop, is listed at this PC's time.
                while (received.TryTake(out _)) { }
                // Tokyo's offset from UTC is nine hours, so an event time left in UTC would fall
                // far outside the one-minute range.
                InZone("Asia/Tokyo", () =>
                {
                    // Stopping first checks that Restart reconnects from a stopped manager, not
                    // only from a running one.
                    EventsManager.Instance.Stop();
                    Run(EventsManager.Instance.Restart);
                    Assert.True(received.TryTake(out var restart, Wait));
                    Assert.InRange(restart.When, DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1));
                });
            }
            finally
            {
                EventsManager.Instance.AllEventListUpdate -= listener;
                EventsManager.Instance.TagRefusedEventReceived -= badge;
            }
        }

        static void InZone(string zone, Action action)
        {
            // The old value is kept and may be null; setting null in finally removes the variable
            // again.
            string before = Environment.GetEnvironmentVariable("TZ");
            Environment.SetEnvironmentVariable("TZ", zone);
            // The cache is cleared so TimeZoneInfo.Local is read again under the new TZ, and
            // cleared again afterwards for the old one.
            TimeZoneInfo.ClearCachedData();
            try
            {
                action();
            }
            finally
            {
                Environment.SetEnvironmentVariable("TZ", before);
                TimeZoneInfo.ClearCachedData();
            }
        }

        [Fact]
        public void DeviceActions_CoupleConfigureMoveAndTags()
        {
            // Uncoupling is not awaited, so the status is polled until the box reports the device
            // as new.
            GarmeBexHelper.UncoupleDevice(Lock);
            Until(() => DeviceOf(Lock).State.Status == DeviceStatus.New);
            var parents = Call<System.Collections.Generic.IEnumerable<ScanListBLE>>(done => GarmeBexHelper.GetParentsForDevice(Lock, done));
            // The uncoupled device must offer Rfnm among its possible parents before it is coupled
            // to it.
            Assert.Contains(parents, p => p.Id == Rfnm);
            GarmeBexHelper.CoupleDevice(Lock, Rfnm);
            Until(() => DeviceOf(Lock).State.Status == DeviceStatus.Synced);
            Assert.Equal(Rfnm, Call<DeviceConfiguration>(done => GarmeBexHelper.GetDeviceConfiguration(Lock, done)).RfnmId);

            // Each setting is written and then read back, and some are deleted after the read so
            // the box keeps no extra state.
            Assert.True(Done(done => GarmeBexHelper.SetDeviceConfiguration(Lock, new DeviceConfiguration { OpenDelay = 7 }, done)));
            Assert.Equal(7, Call<DeviceConfiguration>(done => GarmeBexHelper.GetDeviceConfiguration(Lock, done)).OpenDelay);
            Assert.True(Done(done => GarmeBexHelper.SetPackId(Lock, new PackId { EnablePackId = "true", ZoneId = "4" }, done)));
            Assert.Equal("4", Call<PackId>(done => GarmeBexHelper.GetPackId(Lock, done)).ZoneId);
            Assert.True(Done(done => GarmeBexHelper.DelPackId(Lock, done)));
            Assert.True(Done(done => GarmeBexHelper.SetMultiUser(Lock, new MultiUserConfig { BlinkingTime = 2 }, done)));
            Assert.Equal(2, Call<MultiUserConfig>(done => GarmeBexHelper.GetMultiUser(Lock, done)).BlinkingTime);
            Assert.True(Done(done => GarmeBexHelper.DeleteMultiUser(Lock, done)));
            Assert.True(Done(done => GarmeBexHelper.SetDeviceCustomData(Lock, new DeviceCustomData { TpsName = "Back door" }, done)));
            Assert.Equal("Back door", Call<DeviceCustomData>(done => GarmeBexHelper.GetDeviceCustomData(Lock, done)).TpsName);
            Assert.True(Done(done => GarmeBexHelper.SetExternalReaders(Lock, new DeviceExternalReaders { Reader1 = "61.00000001" }, done)));
            Assert.Equal("61.00000001", Call<DeviceExternalReaders>(done => GarmeBexHelper.GetExternalReaders(Lock, done)).Reader1);
            // Input and network settings go to the parent Rfnm, not to Lock.
            Assert.True(Done(done => GarmeBexHelper.SetInputConfiguration(Rfnm, new InputConfig { WatchDoorLeftOpenedDuration = 9 }, done)));
            Assert.Equal(9, Call<InputConfig>(done => GarmeBexHelper.GetInputConfiguration(Rfnm, done)).WatchDoorLeftOpenedDuration);
            Assert.True(Done(done => GarmeBexHelper.SetDeviceNetworkConfiguration(new DeviceNetwork { Id = Rfnm, WantedNetworkIp = "127.0.0.20" }, done)));
            Assert.Equal("127.0.0.20", Call<DeviceNetwork>(done => GarmeBexHelper.GetDeviceNetworkConfiguration(Rfnm, done)).WantedNetworkIp);

            Assert.True(Done(done => GarmeBexHelper.ReplaceRfnm(new ReplaceRfnmDetails { OldRfnm = Rfnm, SubstituteRfnm = OtherRfnm, ChildrenToTransfer = new[] { Lock } }, done)));
            // Read once without polling, since the replace request answers through its callback.
            Assert.Equal(OtherRfnm, DeviceOf(Lock).ParentId);
            // Offline and back online under Rfnm returns Lock to its first parent, where the other
            // facts expect it.
            GarmeBexHelper.SetOffLine(Lock);
            Until(() => DeviceOf(Lock).OperatingMode == OperatingMode.Offline);
            GarmeBexHelper.SetOnLine(new SwitchOnlineDetails { DeviceId = Lock, RfnmId = Rfnm });
            Until(() => DeviceOf(Lock).ParentId == Rfnm);
            Assert.True(Done(done => GarmeBexHelper.ReprogramDevice(Lock, done)));
            Assert.Contains(Call<System.Collections.Generic.IEnumerable<Event>>(done => GarmeBexHelper.GetDeviceEvents(Lock, "0", "", "", "", done)), e => e.What == "reprogrammed");

            // The tag panel sends the role it shows, for a new tag and for an edited one.
            Assert.True(new TagPanelViewModel(Lock, 1) { TagId = "47.00000000000001" }.SetTag().Success);
            // Single fails unless Lock holds exactly one tag, the one just set.
            var tag = Call<System.Collections.Generic.IEnumerable<TagPermission>>(done => GarmeBexHelper.GetPermissionByDeviceBulk(Lock, done)).Single();
            Assert.Equal("normal", tag.Role);
            // The role is changed through the helper first, so the panel edit must send the role
            // it was given rather than a default.
            tag.Role = "open-permanently";
            Assert.True(GarmeBexHelper.AddTagPermissionToDevice(tag).Success);
            Assert.True(new TagPanelViewModel(Lock, new TagPermissionViewModel(tag)) { WeekId = 2 }.SetTag().Success);
            tag = Call<System.Collections.Generic.IEnumerable<TagPermission>>(done => GarmeBexHelper.GetPermissionByDevice(Lock, done)).Single(t => t.Id == 1);
            Assert.Equal(("open-permanently", 2), (tag.Role, tag.WeekSchedule));
            GarmeBexHelper.RemoveTagFromDevice(Lock, tag);
            // An empty list and a null answer both end the wait; any tag left keeps it polling.
            Until(() => Call<System.Collections.Generic.IEnumerable<TagPermission>>(done => GarmeBexHelper.GetPermissionByDeviceBulk(Lock, done))?.Any() != true);
        }

        [Fact]
        public void Users_AndTheDefaultMasterPassword()
        {
            // The user is created active and with write permission, so the login probes below can
            // succeed.
            var master = new User { Login = "master", Password = "master", Active = true, Permissions = new UserPermission { Write = true } };
            Assert.True(Done(done => GarmeBexHelper.AddUser(master, done)));
            Assert.Contains(Call<System.Collections.Generic.IEnumerable<User>>(GarmeBexHelper.GetAllUsers), u => u.Login == "master");
            // The probe that makes the main window ask for a new master password.
            Assert.Equal(GarmeBexHelper.ConnectionResult.SUCCESS, GarmeBexHelper.TestConnection(Host, "master", "master"));

            Run(() => new ChangeMasterPasswordViewModel().Accept("Door1pass", "Door1pass"));
            // The change is not awaited, so the new password is polled until it logs in.
            Until(() => GarmeBexHelper.TestConnection(Host, "master", "Door1pass") == GarmeBexHelper.ConnectionResult.SUCCESS);
            // After the change the old password is refused.
            Assert.Equal(GarmeBexHelper.ConnectionResult.BAD_LOGIN, GarmeBexHelper.TestConnection(Host, "master", "master"));

            Assert.True(Done(done => GarmeBexHelper.SetUserState("master", new UserState { Active = false }, done)));
            // A deactivated user is refused even with the right password.
            Assert.Equal(GarmeBexHelper.ConnectionResult.BAD_LOGIN, GarmeBexHelper.TestConnection(Host, "master", "Door1pass"));
            Assert.True(Done(done => GarmeBexHelper.DeleteUser(master, done)));
            Assert.DoesNotContain(Call<System.Collections.Generic.IEnumerable<User>>(GarmeBexHelper.GetAllUsers), u => u.Login == "master");
        }

        [Fact]
        public void BoxSettings_NetworkKeysClockLogLevelsAndSystemInfo()
        {
            var network = new NetworkViewModel();
            // Loading runs through Run, and both the address and the certificate are polled
            // because they arrive separately.
            Run(() => network.WindowLoadedCommand.Execute(null));
            Until(() => network.Address != null && network.ConfigureKeys.CurrentCertificate != null);
            Assert.Equal(Host, network.Address);
            Assert.StartsWith("-----BEGIN CERTIFICATE-----", network.ConfigureKeys.CurrentCertificate);
            network.Hostname = "hall-box";
            Run(network.Submit);
            // Submit is not awaited; the box's hostname is polled until it matches.
            Until(() => Call<SoltedorBoxNetwork>(GarmeBexHelper.GetSoltedorBoxNetworkConfiguration).Hostname == "hall-box");
            var https = Call<HttpsConfig>(GarmeBexHelper.GetHttpsConfig);
            // The current certificate is sent back with a new private key.
            Assert.True(Done(done => GarmeBexHelper.SetHttpsConfig(new HttpsConfig { Certificate = https.Certificate, PrivateKey = "key" }, done)));

            var clock = new DateTime(2032, 2, 3, 4, 5, 6, DateTimeKind.Utc);
            Assert.True(Done(done => GarmeBexHelper.SetSoltedorBoxDateTime(done, new SoltedorBoxDatetime { Datetime = clock })));
            // The box clock keeps running after being set, so up to one minute past the set time
            // is accepted.
            Assert.InRange(Call<DateTime>(GarmeBexHelper.GetSoltedorBoxDateTime), clock, clock.AddMinutes(1));
            Assert.True(Done(done => GarmeBexHelper.SetSoltedorBoxNTP(done, new SoltedorBoxNTP { NTPClient = true, ForceNTPSync = true, NTPServer1 = Host })));
            Assert.Equal(Host, Call<SoltedorBoxNTP>(GarmeBexHelper.GetSoltedorBoxNTP).NTPServer1);
            var dst = SoltedorBoxDSTFactory.Make(5);
            Assert.True(Done(done => GarmeBexHelper.SetSoltedorBoxDST(dst, done)));
            // Only the Summer part of the factory-made value is compared after the round trip.
            Assert.Equal(dst.Summer, Call<SoltedorBoxDST>(GarmeBexHelper.GetSoltedorBoxDST).Summer);

            Assert.True(Done(done => GarmeBexHelper.SetLogConfiguration(new SoltedorBoxLogConfiguration { PhpLogLevel = 2 }, done)));
            Assert.Equal(2, Call<SoltedorBoxLogConfiguration>(GarmeBexHelper.GetLogConfiguration).PhpLogLevel);
            Assert.Contains(Call<System.Collections.Generic.IEnumerable<SystemComponentVersion>>(GarmeBexHelper.GetSystemComponentsVersion), c => c.Component == "SoltedorBoxServer");
            Assert.NotNull(Call<SystemStatus>(GarmeBexHelper.GetSystemStatus).Memory);
        }

        [Fact]
        public void Schedules_DaysWeeksAndHolidays()
        {
            var day = new DaySchedule { Id = 3, Activation = "per-timespan" };
            day.TimespansOn.Add(new TimeInterval { From = "07:00", To = "19:00" });
            Assert.True(Done(done => GarmeBexHelper.SetDaySchedule(day, done)));
            Assert.True(Done(done => GarmeBexHelper.SetWeekSchedule(new WeekSchedule { Id = 2, Activation = "per-day", Monday = 3 }, done)));
            int updates = 0;
            // Interlocked keeps the count right if updates arrive on pool threads. Two updates are
            // awaited before either list is read.
            ScheduleModel.Instance.OnUpdateList += (s, e) => Interlocked.Increment(ref updates);
            Run(ScheduleModel.Instance.RefreshList);
            Until(() => updates >= 2);
            Assert.Equal("07:00", ScheduleModel.Instance.DaySchedulelist.Single(d => d.Id == 3).TimespansOn.Single().From);
            Assert.Equal(3, ScheduleModel.Instance.WeekSchedulelist.Single(w => w.Id == 2).Monday);
            // Week 2 is deleted before day 3, which its Monday names.
            Assert.True(Done(done => GarmeBexHelper.DelWeekSchedule(2, done)));
            Assert.True(Done(done => GarmeBexHelper.DelDaySchedule(3, done)));

            // From carries a noon time, and the read-back compares From exactly, so the time of
            // day must survive the round trip.
            var holiday = new Holiday { Id = 1, Class = "1", From = new DateTime(2031, 12, 24, 12, 0, 0), To = new DateTime(2031, 12, 26) };
            Assert.True(Done(done => GarmeBexHelper.SetHoliday(holiday, done)));
            Assert.Equal(holiday.From, Call<System.Collections.Generic.IEnumerable<Holiday>>(GarmeBexHelper.GetHoliday).Single(h => h.Id == 1).From);
            Assert.True(Done(done => GarmeBexHelper.DelHoliday(1, done)));
        }

        [Fact]
        public void OssDoorsMediaCardsTemplatesAndInstantiation()
        {
            var door = new OSSDoor { SiteId = "4", DoorId = "11", Name = "Store", DoorGroups = new[] { "1" } };
            Assert.True(Done(done => GarmeBexHelper.SetOSSDoor(door, done)));
            Assert.Contains(Call<System.Collections.Generic.IEnumerable<OSSDoor>>(GarmeBexHelper.GetAllOSSDoors), d => d.Name == "Store");
            Assert.True(Done(done => GarmeBexHelper.DeleteOSSDoor(door, done)));
            // Run after the single delete, so the door list is left empty.
            Assert.True(Done(GarmeBexHelper.DeleteAllOssDoor));
            var media = Call<OSSConfiguration>(GarmeBexHelper.GetOSSConfiguration);
            media.MifareClassic.KeyType = "B";
            Assert.True(Done(done => GarmeBexHelper.SetOSSConfiguration(media, done)));
            Assert.Equal("B", Call<OSSConfiguration>(GarmeBexHelper.GetOSSConfiguration).MifareClassic.KeyType);

            Assert.True(Done(done => GarmeBexHelper.SetSpecialCard(new SpecialCard { Online_card = "47.00000000000007" }, done)));
            Assert.Equal("47.00000000000007", Call<SpecialCard>(GarmeBexHelper.GetSpecialCard).Online_card);
            Assert.True(Done(GarmeBexHelper.DelSpecialCard));
            Assert.True(Done(done => GarmeBexHelper.SetTemplate(new Template { Template1 = new TemplateDetails { LKL = "3" } }, done)));
            Assert.True(Done(done => GarmeBexHelper.SetTemplateRAW(new TemplateRAW { Templates = "LKL1=3" }, done)));

            var keys = Call<SoltedorBoxKeys>(done => GarmeBexHelper.Instantiate(new SoltedorBoxConfig { SerialNumber = "SN-7", ObjectNumber = "3" }, done));
            // The master device id in the returned keys is the serial number followed by "-M".
            Assert.Equal("SN-7-M", keys.DomboxSystemGetKeysMasterDeviceId);
        }

        [Fact]
        public void BackupRestoreLogsAndReboots()
        {
            // Unique names in the working directory. The log archive shares the backup's name with
            // a .zip extension.
            string backup = Path.GetFullPath("box-" + Guid.NewGuid().ToString("N") + ".base64"), logs = Path.ChangeExtension(backup, ".zip");
            Assert.Equal("Success", GarmeBexHelper.BackupSoltedorBox("secret", backup).Status);
            // The same bundle with a wrong password must report Error.
            Assert.Equal("Error", GarmeBexHelper.RestoreSoltedorBox(new SoltedorBoxBackup { Password = "guess", Bundle = File.ReadAllText(backup) }).Status);
            // A refused restore leaves the live events listened to again.
            Assert.NotNull(EventsManager.Instance.AllEvents);
            Assert.Equal("Success", GarmeBexHelper.RestoreSoltedorBox(new SoltedorBoxBackup { Password = "secret", Bundle = File.ReadAllText(backup) }).Status);
            Assert.Equal("Success", GarmeBexHelper.Getlogs(logs).Status);
            // The fetched logs must record the accepted restore request with status 200.
            Assert.Contains("POST /api/dombox/config/restore 200", File.ReadAllText(logs));

            var reboots = new BlockingCollection<string>();
            // Only events with system data are kept, and each one's message is queued. Cancel in
            // finally ends the subscription.
            var listening = GarmeBexHelper.SubscribeToEvents(e => e.SystemEventData != null, (s, e) => reboots.Add(e.Event.SystemEventData.Message));
            try
            {
                // Half a second for the subscription to start listening before the first reboot is
                // asked for.
                Thread.Sleep(500);
                Run(GarmeBexHelper.ServiceReboot);
                Assert.True(reboots.TryTake(out var service, Wait));
                Assert.Equal("service restarted", service);
                Run(GarmeBexHelper.Reboot);
                Assert.True(reboots.TryTake(out var reboot, Wait));
                Assert.Equal("rebooted", reboot);
            }
            finally
            {
                listening.Cancel();
            }
        }

        [Fact]
        public void ApiLog_PairsRequestsWithResponsesAndFilters()
        {
            var log = new APILogViewModel();
            // The helper records requests only while APILogVM is set; it is set back to null in
            // finally.
            GarmeBexHelper.APILogVM = log;
            try
            {
                Call<System.Collections.Generic.IEnumerable<User>>(GarmeBexHelper.GetAllUsers);
                // GET requests are hidden until their box is checked.
                Assert.Empty(log.Requests);
                // Turning on the GET and response-OK filters shows the recorded request, with its
                // method, status and body.
                log.GetFilter = log.ResponseOkFilter = true;
                var row = log.Requests.Single(r => r.Request.EndsWith("/api/dombox/users"));
                Assert.Equal(("GET", 200), (row.Method, row.Result));
                Assert.Contains("admin", row.Data);

                // While paused, a second request adds no row.
                log.PauseLogs();
                Call<System.Collections.Generic.IEnumerable<User>>(GarmeBexHelper.GetAllUsers);
                Assert.Single(log.Requests);
                // A search text that matches nothing empties the shown rows.
                log.SearchText = "nothing like this";
                Assert.Empty(log.Requests);
            }
            finally
            {
                GarmeBexHelper.APILogVM = null;
                // The log is cleared and the search emptied, so the view model is left as it was
                // found.
                log.Clear();
                log.SearchText = string.Empty;
            }
        }

        [Fact]
        public void RfnmConfiguration_ReadsAndWritesTheDeviceFileLine()
        {
            // SerialNumber;Dhcp;IpAddress;Subnetmask;Gateway;ServerIp, as SyteNo reads it.
            const string line = "0C.00000001;0;10.0.0.5;255.255.255.0;10.0.0.254;10.0.0.1";
            // The line splits on semicolons into six fields in the order given above.
            var config = new RFNMConfiguration(line);
            Assert.Equal(("0C.00000001", "0", "10.0.0.5"), (config.SerialNumber, config.DHCP_Check, config.IpAddress));
            Assert.Equal(("255.255.255.0", "10.0.0.254", "10.0.0.1"), (config.Subnetmask, config.Gateway, config.ServerIp));
            Assert.Equal(line, config.CreateLine());
            // Fields left unset come out empty, so six fields still give five semicolons.
            Assert.Equal("0C.00000002;1;;;;", new RFNMConfiguration { SerialNumber = "0C.00000002", DHCP_Check = "1" }.CreateLine());
        }
    }
}
