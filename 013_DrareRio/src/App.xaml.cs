/*
 * Bootstraps the WPF application with MainViewModel as its root view and serves view-model
 * instances from ViewModelManager. GarmeBexHelper is a static facade that maps each box, device,
 * user, schedule and system operation onto a REST path and hands it to the shared request helpers
 * (GetRequest, PostResult, PutResult, DeleteResult, PutRequest). Most of those calls discard the
 * returned task, so they return before the request completes and any answer goes through the
 * callback argument. SetConnectionInfo stores the host and credentials that later calls read;
 * Reboot, for example, builds its base address from Entities.API.Host. Backup, log download and
 * restore block on their request and then report through a ResultEntity, while transfer progress
 * flows through a shared Progress instance to BackupRestoreViewModel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Caliburn.Micro;
using DrareRio.ViewModel;
using System.Collections;
using DrareRio.Properties;
using DrareRio.Entities;
using GarmeBex.Entities;
using System.Threading;
using System.Text.Json;
using System.Net.Http;
using GarmeBex;
using GarmeBex.Interface;
using System.Net.NetworkInformation;
using GarmeBex.Events;
using System.Runtime.InteropServices;
using GarmeBex.Entities.SystemEntities;
using System.IO;
using DrareRio.View;

namespace DrareRio
{
    public partial class App : Application
    {



    }

    /// <summary>
    /// Caliburn.Micro bootstrapper that opens the main window and answers instance lookups from the
    /// view models that ViewModelManager holds.
    /// </summary>
    public class AppBootstrapper : BootstrapperBase
    {
        protected override void Configure()
        {
            // Runs once during bootstrapper configuration, before OnStartup shows any view.
            this.ObservePostedResultErrors();
        }

        /// <summary>
        /// Cache shared by GetAllInstances and BuildUp; it stays null until the first lookup or
        /// build-up.
        /// </summary>
        IEnumerable<object> allInstances;
        /// <summary>
        /// The service type is ignored, so every lookup returns the same cached sequence whatever
        /// type is asked for.
        /// </summary>
        protected override IEnumerable<object> GetAllInstances(Type service)
        {
            // Filled lazily on the first call, so view models registered later are not seen unless
            // BuildUp replaces the cache.
            if (allInstances == null)
                allInstances = ViewModelManager.GetViewModel().Values;
            return allInstances;
        }

        protected override void BuildUp(object instance)
        {
            // Replaces the whole cache with a one-element array, so the next GetAllInstances
            // returns only this instance rather than the manager's values.
            allInstances = new object[] { instance };
        }

        protected override void OnStartup(object sender, StartupEventArgs e)
        {
            // Caliburn resolves the view for MainViewModel by convention and shows it as the
            // application's root window.
            DisplayRootViewFor<MainViewModel>();
        }
    }

    public partial class GarmeBexHelper
    {
        /// <summary>
        /// Static, so a single log view model is shared by every user of the helper.
        /// </summary>
        public static APILogViewModel APILogVM;


        /// <summary>
        /// TestConnection returns only SUCCESS, TIMEOUT or BAD_LOGIN; UNKNOWN is never produced
        /// there.
        /// </summary>
        public enum ConnectionResult
        {
            UNKNOWN,
            SUCCESS,
            TIMEOUT,
            BAD_LOGIN
        }
        /// <summary>
        /// Reads the persisted user name that SetConnectionInfo saves; the password is never
        /// written to settings.
        /// </summary>
        public static string GetUserName()
        {
            return Settings.Default.UserName;
        }

        public static void SetConnectionInfo(string host, string username, string password)
        {
            // The user name is stored as given, with no trimming or validation.
            Settings.Default.UserName = username;

            if (host.StartsWith("http://"))
            {
                Entities.API.Host = host.Remove(0, 7);
                Settings.Default.Host = host.Remove(0, 7);
            }
            else if (host.StartsWith("https://"))
            {
                Entities.API.Host = host.Remove(0, 8);
                Settings.Default.Host = host.Remove(0, 8);
            }
            else
            {
                // A host without a recognised scheme is stored unchanged.
                Entities.API.Host = host;
                Settings.Default.Host = host;
            }
            // The credentials are kept in memory only, in Entities.API and the library, and are
            // not written to Settings.
            Entities.API.Username = username;
            Entities.API.Password = password;
            GarmeBex.API.SetConnectionInfo(Entities.API.Host, username, password);
            // Persists the user name and host, so GetUserName and the next session see them.
            Settings.Default.Save();
        }

        public static ConnectionResult TestConnection(string host, string username, string password)
        {
            bool isSuccess;
            // A failed reachability check is reported as TIMEOUT whatever the actual cause, and no
            // login is attempted.
            isSuccess = GarmeBex.API.TestConnection(host);
            if (!isSuccess)
                return ConnectionResult.TIMEOUT;
            
            // Exceptions from Login or TestConnection are not caught here and reach the caller.
            var success = GarmeBex.API.Login(username, password).authorized;
      
            // The session opened only for the test is logged out straight away, whatever the login
            // outcome, and the stored connection settings are left untouched.
            GarmeBex.API.LogOut(username);

            // Maps a failed reachability check to TIMEOUT and a completed but unauthorized login
            // to BAD_LOGIN.
            return success ? ConnectionResult.SUCCESS : ConnectionResult.BAD_LOGIN;
        }

        /// <summary>
        /// Inspects an exception from a request and, when it carries the unauthorized marker, sends
        /// the user back to the login screen with an explanatory error.
        /// </summary>
        public static void IsUnauthorized(Exception e)
        {
            // Only messages containing that exact text trigger the redirect; any other exception
            // is ignored and returns quietly.
            if (e.Message != null && e.Message.Contains("Request299"))
                {
                    var errorEntity = new ErrorEntity();
                    errorEntity.errors.text = "Unauthorized access. Try logging in again.";
                    // Marshals to the UI thread because callers may run on a background thread. It
                    // assumes the first open window's DataContext is a MainViewModel; otherwise
                    // the as-cast yields null and the call throws.
                    Execute.OnUIThread( ()=>(Application.Current.Windows[0].DataContext as MainViewModel).LoadControls<LoginView>(errorEntity));
                }
        }


        //Getting/setting SoltedorBox/SoltedorBoxNetwork info

        public static void GetGeneralInfo(Action<SoltedorBoxInfo> callback)
        {
            // The discard means the method returns immediately and never observes the task; the
            // result reaches the caller only through the callback that the request helper
            // receives.
            _ = GetRequest<SoltedorBoxInfo>("/api/dombox", null, false, callback);
        }

        public static void GetSoltedorBoxNetworkConfiguration(Action<SoltedorBoxNetwork> callback)
        {
            _ = GetRequest<SoltedorBoxNetwork>("/api/dombox/network", null, false, callback);
        }

        public static void GetSoltedorBoxDateTime(Action<DateTime> callback)
        {
            // Reads from the clock path, while SetSoltedorBoxDateTime writes to the separate
            // datetime path.
            _ = GetRequest<DateTime>("/api/dombox/clock", null, false, callback);
        }

        public static void SetSoltedorBoxDateTime(Action<Result> callback, SoltedorBoxDatetime datetime)
        {
            // A PUT carrying the datetime object as its body; the callback receives the Result.
            _ = PutResult("/api/dombox/datetime", datetime, false, callback);
        }

        public static void GetSoltedorBoxNTP(Action<SoltedorBoxNTP> callback)
        {
            _ = GetRequest<SoltedorBoxNTP>("/api/dombox/ntp", null, false, callback);
        }

        /// <summary>
        /// Passes a null callback, so the outcome of this write is not reported to the caller.
        /// </summary>
        public static void SetSoltedorBoxNTP(SoltedorBoxNTP ntp)
        {
            _ = PutResult("/api/dombox/ntp", ntp, false, null);
        }

        public static void GetSoltedorBoxDST(Action<SoltedorBoxDST> callback)
        {
            _ = GetRequest<SoltedorBoxDST>("/api/dombox/dst", null, false, callback);
        }

        public static void SetSoltedorBoxDST(SoltedorBoxDST dst, Action<Result> callback)
        {
            _ = PutResult("/api/dombox/dst", dst, false, callback);
        }

        public static void SetSoltedorBoxNTP(Action<Result> callback, SoltedorBoxNTP ntp)
        {
            _ = PutResult("/api/dombox/ntp", ntp, false, callback);
        }

        public static void SetSoltedorBoxNetworkConfiguration(SoltedorBoxNetwork network, Action<Result> callback)
        {
            _ = PutResult("/api/dombox/network", network, false, callback);
        }

        //Getting all devices/users

        public static void GetAllDevices(Action<IEnumerable<Device>> callback)
        {
            // Unlike most calls here, this one passes true as the third helper argument.
            _ = GetRequest<IEnumerable<Device>>("/api/devices", null, true, callback);
        }

        public static void GetAllUsers(Action<IEnumerable<User>> callback)
        {
            _ = GetRequest<IEnumerable<User>>("/api/users", null, false, callback);
        }

        public static void DeleteUser(User user, Action<Result> callback)
        {
            // The login is appended to the path as is, without URL escaping.
            _ = DeleteResult("/api/users/" + user.login, callback);
        }

        public static void AddUser(User user, Action<Result> callback)
        {
            // Creates the user by posting the whole User object.
            _ = PostResult("/api/users", user, false, callback);
        }

        public static void SetUserPassword(string login, UserPassword userPassword, Action<Result> callback)
        {
            _ = PostResult("/api/users/password/"+login, userPassword, false, callback);
        }
        public static void SetUserState(string login, UserState userState, Action<Result> callback)
        {
            _ = PostResult("/api/users/state/"+login, userState, false, callback);
        }

        public static void GetAllOSSDoors(Action<IEnumerable<OSSDoor>> callback)
        {
            _ = GetRequest<IEnumerable<OSSDoor>>("/api/ossdoors", null, false, callback);
        }

        public static void GetOSSDoor(Action<OSSDoor> callback, string id)
        {
            // The id is concatenated into the path as given; no validation happens here.
            _ = GetRequest<OSSDoor>("/api/ossdoors/" + id, null, false, callback);
        }
        public static void DeleteOSSDoor(OSSDoor ossdoor, Action<Result> callback)
        {
            _ = DeleteResult("/api/ossdoors/" + ossdoor.id, callback);
        }
        public static void DeleteAllOssDoor(Action<Result> callback)
        {
            // Targets the collection path with no id, unlike DeleteOSSDoor.
            _ = DeleteResult("/api/ossdoors", callback);
        }


        public static void SetOSSDoor(OSSDoor ossdoor, Action<Result> callback)
        {
            _ = PostResult("/api/ossdoors", ossdoor, false, callback);
        }

        //Coupling/uncoupling device
        public static void CoupleDevice(string deviceId, string rfnmid = null)
        {
            // The optional rfnmid is sent as the request body and is null when omitted. The reply
            // is held in a local and nothing is returned to the caller.
            var reply = PutRequest("/api/couple/" + deviceId, rfnmid, false);
        }

        public static void UncoupleDevice(string deviceId)
        {
            // Fire-and-forget: the caller gets no result or callback.
            var reply = PutRequest("/api/uncouple/" + deviceId, null, false);
        }

        //Packid
        public static void SetPackId(string deviceId, PackId packid_config, Action<Result> callback)
        {
            _ = PostResult("/api/configure/packid/" + deviceId, packid_config, false, callback);
        }
        
        public static void GetPackId(string deviceId, Action<PackId> callback)
        {
            _ = GetRequest<PackId>("/api/configure/packid/" + deviceId, null, false, callback);
        }
        public static void DelPackId(Action<Result> callback)
        {
            _ = DeleteResult("/api/configure/packid/", callback);
        }




        public static void SetMultiUser(string deviceId, MultiUserConfig multiUserConfig, Action<Result> callback)
        {
            _ = PostResult("/api/configure/multiuser/" + deviceId, multiUserConfig, false, callback);
        }

        public static void GetMultiUser(string deviceId, Action<MultiUserConfig> callback)
        {
            _ = GetRequest<MultiUserConfig>("/api/configure/multiuser/" + deviceId, null, false, callback);
        }

        public static void DeleteMultiUser(string deviceId, Action<Result> callback)
        {
            _ = DeleteResult("/api/configure/multiuser/" + deviceId, callback);
        }
        //Getting/setting device configuration
        public static void GetDeviceConfiguration(string deviceId, Action<DeviceConfiguration> callback)
        {
            _ = GetRequest<DeviceConfiguration>("/api/configure/dev/" + deviceId, null, false, callback);
        }

        public static void SetDeviceConfiguration(string deviceId, DeviceConfiguration config, Action<Result> callback)
        {
            _ = PostResult("/api/configure/dev/" + deviceId, config, false, callback);
        }

        public static void GetDeviceNetworkConfiguration(string deviceId, Action<DeviceNetwork> callback)
        {
            _ = GetRequest<DeviceNetwork>("/api/configure/network/" + deviceId, null, false, callback);
        }

        public static void SetDeviceNetworkConfiguration(DeviceNetwork deviceNetwork, Action<Result> callback)
        {
            // The target device is taken from deviceNetwork.deviceId, so that property must be set
            // before the call.
            _ = PostResult("/api/configure/network/" + deviceNetwork.deviceId, deviceNetwork, false, callback);
        }

        //Replace RFNM
        public static void ReplaceRfnm(ReplaceRfnmDetails details, Action<Result> callback)
        {
            // PUT to a fixed path; the details object identifies what is being replaced.
            _ = PutResult("/api/configure/replace/", details, false, callback);
        }

        //Refresh device
        public static void RefreshDevice(string deviceId, Action<Device> callback)
        {
            _ = GetRequest<Device>("/api/devices/refresh/" + deviceId, null, false, callback);
        }

        //Reprogram device
        public static void ReprogramDevice(string deviceId, Action<Result> callback)
        {
            // Posts with a null body; the device is identified only by the path.
            _ = PostResult("/api/reprogram/" + deviceId, null, false, callback);
        }



        //Wake-up, open, forget, close device
        public static void WakeupDevice(string deviceId)
        {
            // Each of the following device commands issues a PUT with a null body to a
            // verb-specific path and discards the reply, so callers cannot tell whether it
            // succeeded.
            var reply = PutRequest("/api/wakeup/" + deviceId, null, false);
        }
        
        public static void OpenDevice(string deviceId)
        {
            var reply = PutRequest("/api/open/" + deviceId, null, false);
        }

        public static void OpenDevicePermanently(string deviceId)
        {
            var reply = PutRequest("/api/open_permanently/" + deviceId, null, false);
        }

        public static void CloseDevicePermanently(string deviceId)
        {
            var reply = PutRequest("/api/close_permanently/" + deviceId, null, false);
        }

        public static void NormalDeviceMode(string deviceId)
        {
            var reply = PutRequest("/api/normal_mode/" + deviceId, null, false);
        }


        public static void RestartDevice(string deviceId)
        {
            var reply = PutRequest("/api/restart/" + deviceId, null, false);
        }

        public static void GetPermissionByDevice(string deviceId, Action<IEnumerable<TagPermission>> callback)
        {
            _ = GetRequest<IEnumerable<TagPermission>>("/api/permissions/device/" + deviceId, null, false, callback);
        }

        public static void GetPermissionByDeviceBulk(string deviceId, Action<IEnumerable<TagPermission>> callback)
        {
            _ = GetRequest<IEnumerable<TagPermission>>("/api/permissions/deviceBulk/" + deviceId, null, false, callback);
        }

        public static void ForgetDevice(string deviceId, Action<Result> callback = null, bool force = false)
        {
            // The bool is formatted with its default text, so ForgetDevice("abc") requests
            // "/api/forget/abc?forceUncouple=False" and force true sends "True".
            _ = DeleteResult("/api/forget/"+deviceId+"?forceUncouple="+force, callback);
        }
        public static void ForgetDevices(bool force = false, Action<Result> callback = null)
        {
            // Same query form as ForgetDevice, applied to the collection path with no device id.
            _ = DeleteResult("/api/forget?forceUncouple="+force, callback);
        }
        public static void ForgetTags(string deviceId)
        {
            // No callback is passed, so the outcome is not reported.
            _ = DeleteResult("/api/permissions/device/" + deviceId);
        }

        // DaySchedule
        public static void GetDaySchedule(Action<IEnumerable<DaySchedule>> callback)
        {
            _ = GetRequest<IEnumerable<DaySchedule>>("/api/schedules/day", null, false, callback);
        }
        public static void DelDaySchedule(int dayscheduleId, Action<Result> callback)
        {
            // The numeric id becomes a path segment, for example 7 gives "/api/schedules/day/7".
            _ = DeleteResult("/api/schedules/day/" + dayscheduleId, callback);
        }
        public static void SetDaySchedule(DaySchedule dayschedule, Action<Result> callback)
        {
            _ = PostResult("/api/schedules/day", dayschedule, false, callback);
        }



        //WeekSchedule
        public static void GetWeekSchedule(Action<IEnumerable<WeekSchedule>> callback)
        {
            _ = GetRequest<IEnumerable<WeekSchedule>>("/api/schedules/week", null, false, callback);
        }

        public static void DelWeekSchedule(int weekscheduleId, Action<Result> callback)
        {
            _ = DeleteResult("/api/schedules/week/" + weekscheduleId, callback);
        }

        public static void SetWeekSchedule(WeekSchedule weekschedule, Action<Result> callback)
        {
            _ = PostResult("/api/schedules/week", weekschedule, false, callback);
        }

        //SpecialCard
        public static void GetSpecialCard(Action<SpecialCard> callback)
        {
            _ = GetRequest<SpecialCard>("/api/specialCards", null, false, callback);
        }
        public static void DelSpecialCard(Action<Result> callback)
        {
            _ = DeleteResult("/api/specialCards", callback);
        }

        public static void SetSpecialCard(SpecialCard specialcard, Action<Result> callback)
        {
            _ = PostResult("/api/specialCards", specialcard, false, callback);
        }

        public static void GetOSSConfiguration(Action<OSSConfiguration> callback)
        {
            _ = GetRequest<OSSConfiguration>("/api/ossdoors/configuration", null, false, callback);
        }

        public static void SetOSSConfiguration(OSSConfiguration ossconfiguration, Action<Result> callback)
        {
            _ = PostResult("/api/ossdoors/configuration", ossconfiguration, false, callback);
        }
    
        //Holiday
        public static void GetHoliday(Action<IEnumerable<Holiday>> callback)
        {
            _ = GetRequest<IEnumerable<Holiday>>("/api/holidays", null, false, callback);
        }
        public static void DelHoliday(int holidayId, Action<Result> callback)
        {
            _ = DeleteResult("/api/holidays/" + holidayId, callback);
        }
        public static void SetHoliday(Holiday holiday, Action<Result> callback)
        {
            _ = PostResult("/api/holidays", holiday, false, callback);
        }
        //SetTemplate
        public static void SetTemplate(Template template, Action<Result> callback)
        {
            // Posts the template object; SetTemplateRAW below sends the raw form to its own path.
            _ = PostResult("/api/templates", template, false, callback);
        }

        public static void SetTemplateRAW(TemplateRAW template, Action<Result> callback)
        {
            _ = PostResult("/api/templatesRAW", template, false, callback);
        }

        //External_Readers
        public static void GetExternalReaders(string deviceId, Action<DeviceExternalReaders> callback)
        {
            _ = GetRequest<DeviceExternalReaders>("/api/configure/readers/" + deviceId, null, false, callback);
        }

        public static void SetExternalReaders(string deviceId, DeviceExternalReaders readers, Action<Result> callback)
        {
            _ = PostResult("/api/configure/readers/" + deviceId, readers, false, callback);
        }


        //Device custom data
        public static void GetDeviceCustomData(string deviceId, Action<DeviceCustomData> callback)
        {
            _ = GetRequest<DeviceCustomData>("/api/configure/custom/" + deviceId, null, false, callback);
        }

        public static void SetDeviceCustomData(string deviceId, DeviceCustomData data, Action<Result> callback)
        {
            _ = PostResult("/api/configure/custom/" + deviceId, data, false, callback);
        }


        //OnOffLine
        public static void SetOffLine(string deviceId)
        {
            // Uses only the path argument, so any other PutRequest parameters keep their defaults.
            PutRequest("api/devices/switchmode/" + deviceId + "/offline");
        }

        public static void SetOnLine(SwitchOnlineDetails switchOnlineDetails)
        {
            // The device id in the path comes from the details object, which is also sent as the
            // body.
            PutRequest("api/devices/switchmode/" + switchOnlineDetails.BLEDeviceId + "/online", switchOnlineDetails, false);
        }

        public static void GetParentsForDevice(string deviceId, Action<IEnumerable<ScanListBLE>> callback)
        {
            _ = GetRequest<IEnumerable<ScanListBLE>>("/api/parent/" + deviceId, null, false, callback);
        }

        //Events
        public static void GetDeviceEvents(string deviceId, string sequence, string from, string to, string count, Action<IEnumerable<Event>> callback)
        {
            // Every argument is concatenated into the query without encoding. For example, device
            // "d1", sequence "5", from "", to "", count "10" yields
            // "/api/devices/events/d1?sequence=5&from=&to=&count=10", and a null argument also
            // becomes an empty value.
            _ = GetRequest<IEnumerable<Event>>
                ("/api/devices/events/" + deviceId + "?sequence=" + sequence + "&from=" + from + "&to=" + to + "&count=" + count, null, false, callback);
        }

        //System stuff

        public static void GetSystemComponentsVersion(Action<IEnumerable<SystemComponentVersion>> callback)
        {
            // Like GetAllDevices, this passes true as the third helper argument.
            _ = GetRequest<IEnumerable<SystemComponentVersion>>("/api/system/versions", null, true, callback);
        }
        public static void GetSystemStatus(Action<SystemStatus> callback)
        {
            _= GetRequest<SystemStatus>("/api/system/status", null, true, callback);
        }

        public static void GetLogConfiguration(Action<SoltedorBoxLogConfiguration> callback)
        {
            _ = GetRequest<SoltedorBoxLogConfiguration>("/api/system/logging/config", null, true, callback);
        }
        public static void SetLogConfiguration(SoltedorBoxLogConfiguration config, Action<Result> callback)
        {
            _ = PostResult("/api/system/logging/config", config, false, callback);
        }


        public static void Instantiate(SoltedorBoxConfig config, Action<SoltedorBoxKeys> callback)
        {
            // Although named a get, this sends the config object as the request argument and
            // returns the keys through the callback.
            _ = GetRequest<SoltedorBoxKeys>("/api/instantiate", config, true, callback);
        }

        public static void GetHttpsConfig(Action<HttpsConfig> callback)
        {
            _ = GetRequest<HttpsConfig>("/api/https", null, false, callback);
        }

        public static void SetHttpsConfig(HttpsConfig config, Action<Result> callback)
        {
            // The type argument is written out explicitly here; the call otherwise matches the
            // other PUTs.
            _ = PutResult<HttpsConfig>("/api/https", config, false, callback);
        }
        public static void SetInputConfiguration(string deviceId, InputConfig inputconfig, Action<Result> callback)
        {
            _ = PostResult("/api/configure/input/"+deviceId, inputconfig, false, callback);
        }
        public static void GetInputConfiguration(string deviceId, Action<InputConfig> callback)
        {
            _ = GetRequest<InputConfig>("/api/configure/input/" + deviceId, null, false, callback);
        }

        //backup/restore

        public static ResultEntity BackupSoltedorBox(string password, string save_path)
        {
            // Downloads the box backup, blocking until it arrives, then writes "<save_path>.json"
            // containing the AES-encrypted JSON, a line break and the MD5 hash of the unencrypted
            // JSON.
            var resultEntity = new ResultEntity();
            var fileResult = GetRequest<SoltedorBoxBackup>("/api/backup", null, false, null);
            // Blocks the calling thread until the download finishes; with a null callback the only
            // result is the task's own value.
            fileResult.Wait();
            // A null result is the only failure signal checked; no file is created in that case.
            var success = fileResult.Result != null;
            if (success)
            {         
                var file = fileResult.Result as SoltedorBoxBackup;

                // ".json" is always appended and an existing file is overwritten, so a save_path
                // of "backup" writes "backup.json".
                using (var sw = new StreamWriter($"{save_path}.json", false))
                {
                    var serializedObject = JsonSerializer.Serialize(file);
                    // The hash is taken over the unencrypted serialization, so checking it
                    // requires decrypting the first line first.
                    var serializedObjectMd5Hash = serializedObject.ToCharArray().md5_hash();

                    // The password is used as the cipher key; the encrypted text and then the hash
                    // end up on two separate lines.
                    sw.Write(serializedObject.ToCharArray().aes_cipher(password.ToCharArray()));
                    sw.WriteLine();
                    sw.Write(serializedObjectMd5Hash);
                }
                resultEntity.isSuccess = true;
                resultEntity.result = APIRequestViewModel.BACKUPED;
            }
            else
            {
                resultEntity.result = "Getting SoltedorBox file failed";
            }
            return resultEntity;
        }


        public static ResultEntity Getlogs(string save_path)
        {
            var resultEntity = new ResultEntity();
            // Logs use the same SoltedorBoxBackup type and the same file layout as a backup,
            // except that the first line is left unencrypted.
            var fileResult = GetRequest<SoltedorBoxBackup>("/api/backup/logs", null, false, null);
            fileResult.Wait();
            var success = fileResult.Result != null;
            if (success)
            {
               
                var file = fileResult.Result as SoltedorBoxBackup;

                using (var sw = new StreamWriter($"{save_path}.json", false))
                {
                    var serializedObject = JsonSerializer.Serialize(file);
                    var serializedObjectMd5Hash = serializedObject.ToCharArray().md5_hash();

                    // Plain JSON followed by its MD5 on the next line, with no password involved.
                    sw.Write(serializedObject);
                    sw.WriteLine();
                    sw.Write(serializedObjectMd5Hash);
                }

                resultEntity.isSuccess = true;
                resultEntity.result = APIRequestViewModel.BACKUPED;
            }
            else
            {
                resultEntity.result = "Getting SoltedorBox file failed";
            }
            return resultEntity;
        }

        public static ResultEntity RestoreSoltedorBox(SoltedorBoxBackup backup)
        {
            var resultEntity = new ResultEntity();
            // Blocks on .Result; a non-null Result counts as success whatever its contents.
            var result = PostResult("/api/restore", backup, false, null).Result;
            if (result != null)
            {

                resultEntity.isSuccess = true;
                resultEntity.result = APIRequestViewModel.DOMBRESTORED;
            }
            else
            {
                resultEntity.result = "Restoring SoltedorBox file failed";
            }
            return resultEntity;
        }


        /// <summary>
        /// Posts with a null body and null callback, so the awaited task's Result is the caller's
        /// only answer.
        /// </summary>
        public static async Task<Result> DeviceTest(string deviceId)
        {
            return await PostResult("/api/test/device/" + deviceId, null, false, null);
        }

        public static async Task<Result> BLETest(string deviceId)
        {
            return await PostResult("/api/test/ble/" + deviceId, null, false, null);
        }

        /// <summary>
        /// Sends one ICMP echo to the address and describes the outcome in a ResultEntity instead
        /// of throwing.
        /// </summary>
        public static async Task<ResultEntity> PingTest(string address)
        {
            var result = new ResultEntity();
            // The Ping is disposed when the method returns, on either path.
            using var pinger = new Ping();

            try
            {
                var pingReply = await pinger.SendPingAsync(address);
                result.isSuccess = pingReply.Status == IPStatus.Success;
                result.result = result.isSuccess ? $"Ping to {address}[{pingReply.Address}] succeeded." : result.result = $"Ping to {address} failed.";
            }
            catch (Exception e)
            {
                // Exceptions from SendPingAsync, such as an unresolvable name, are reported as an
                // unknown host rather than rethrown.
                result.isSuccess = false;
                result.result = $"Unknown host {address}";
            }

            return result;
        }

        /// <summary>
        /// These tag-permission calls go straight to the library synchronously and return its
        /// Result, unlike the callback-based calls above.
        /// </summary>
        public static Result AddTagPermissionToDevice(string deviceId, string tagId, int permissionId)
        {
            return GarmeBex.API.AddTagPermissionToDevice(deviceId, tagId, permissionId);
        }
        public static Result AddTagPermissionToDevice(TagPermission permission)
        {
            return GarmeBex.API.AddTagPermissionToDevice(permission);
        }
        public static void RemoveTagFromDevice(string deviceId, TagPermission tag)
        {
            GarmeBex.API.RemoveTagFromDevice(deviceId, tag);
        }

        /// <summary>
        /// The async void method returns to its caller at the first await, and the response is
        /// never examined.
        /// </summary>
        public static async void Reboot()
        {
            var handler = new HttpClientHandler()
            {
                ClientCertificateOptions = ClientCertificateOption.Manual,
                ServerCertificateCustomValidationCallback = (_, _, _, _) => true
            };
            var message = new HttpClient(handler)
            {
                BaseAddress = new Uri($"https://{Entities.API.Host}/"),
                DefaultRequestHeaders = { }
            };
            // The body names the login as a fixed value, independent of the stored user name.
            var content = new StringContent("{\"login\":\"admin\"}");
            // The relative path is resolved against the https base address built from the stored
            // host.
            var response = await message.PostAsync("/api/system/reboot", content);
        }

        public static async void ServiceReboot()
        {
            var handler = new HttpClientHandler()
            {
                ClientCertificateOptions = ClientCertificateOption.Manual,
                ServerCertificateCustomValidationCallback = (_, _, _, _) => true
            };
            var message = new HttpClient(handler)
            {
                BaseAddress = new Uri($"https://{Entities.API.Host}/"),
                DefaultRequestHeaders = { }
            };
            var content = new StringContent("{\"login\":\"admin\"}");
            // Identical to Reboot except for the service reboot path.
            var response = await message.PostAsync("/api/system/reboot/service", content);
        }

        /// <summary>
        /// The caller owns the returned source; cancelling it cancels the token handed to the
        /// library subscription.
        /// </summary>
        public static CancellationTokenSource SubscribeToEvents(Predicate<Event> filter, Action<object, EventReceivedEventArgs> callback)
        {
            var cts = new CancellationTokenSource();
            GarmeBex.API.SubscribeToEvents(filter, callback, cts.Token);
            return cts;
        }


        /// <summary>
        /// BACKUP / RESTORE
        /// </summary>
        private static readonly Progress<(int total_bytes, int progress, bool inbound, int speed)> connectionProgress = new((value) =>
                                                                                                                            BackupRestoreViewModel.ProgressStep(value.inbound ? value.progress : -value.progress, value.speed));

        /// <summary>
        /// The static connectionProgress converts each report into a signed step, positive for
        /// inbound and negated for outbound; for example, outbound progress 40 at speed 12 calls
        /// ProgressStep(-40, 12). Progress&lt;T&gt; posts reports to the synchronization context
        /// current when that field was initialized.
        /// </summary>
        public static void RegisterProgress(ISoltedorBoxConnection instance)
        {
            // Progress<T> implements Report explicitly, so the cast is needed to pass it as a
            // method group to the connection.
            instance.RegisterProgressCallback(((IProgress<(int total_bytes, int progress, bool inbound, int speed)>)connectionProgress).Report);
        }
    }
}
