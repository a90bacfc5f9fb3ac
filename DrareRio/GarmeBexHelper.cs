/*
 * Wraps the GarmeBex client in a static helper that talks to one SoltedorBox host using a host
 * name and credentials stored in static fields, so SetConnectionInfo must run before any request
 * method. Most API wrappers pass a method name and arguments to ExecuteRequest, which builds an
 * official or unofficial request object, finds the matching library method by reflection, runs it
 * on a pool thread and hands the result to an optional callback. Failures are logged, and HTTP
 * 401/403 replies raise message boxes through IsUnauthorized, with the 401 prompt shown once per
 * login. Backup, logs, restore, the device tests, tag permissions, reboot and event subscription
 * call the library or HTTP directly instead. Request objects built here, except the event listener
 * and the HTTP clients, go through RegisterProgress so that their progress reaches APILogVM.
 */
using GarmeBex;
using GarmeBex.Entities;
using GarmeBex.Entities.SystemEntities;
using GarmeBex.Interface;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using DrareRio.Entities;
using DrareRio.Manager;
using System.Threading.Tasks;
using System.Threading;
using System.Net.Http;
using System.Text;
using DrareRio.Properties;
using System.Windows;
using System.Reflection;
using System.Net.Http.Headers;
using Seal.Logging;
using System.Net.NetworkInformation;
using DrareRio.ViewModel;
using Result = GarmeBex.Entities.Result;
using System.Data;
using System.IO;
using DrareRio.LoggerHelper;

namespace DrareRio {
    /// <summary>
    /// Holds no instance state; every member is static, so all callers share one connection target
    /// and one session-expired flag.
    /// </summary>
    public class GarmeBexHelper {

        #region Fields

        /// <summary>
        /// TestConnection returns SUCCESS when GetUser completes, TIMEOUT when the library reports
        /// RequestError.Timeout, and BAD_LOGIN for any other SoltedorBoxRequestException.
        /// </summary>
        public enum ConnectionResult { UNKNOWN, SUCCESS, TIMEOUT, BAD_LOGIN }

        /// <summary>
        /// The logged in user credentials
        /// </summary>
        private static NetworkCredential _creds;

        /// <summary>
        /// The target SoltedorBox. Ip address or FQDN
        /// </summary>
        private static string _host;

        /// <summary>
        /// Set by IsUnauthorized after the first 401 prompt so later failures in the same login
        /// raise no more message boxes; SetConnectionInfo clears it.
        /// </summary>
        private static bool sessionExpired;

        /// <summary>
        /// Receives progress entries through Enqueue only while non-null and not paused; leaving it
        /// null turns API logging off.
        /// </summary>
        public static APILogViewModel APILogVM;

        #endregion Fields

        #region Methods

        /// <summary>
        /// Reads the stored credentials, which stay null until SetConnectionInfo has run, so
        /// calling this first throws.
        /// </summary>
        public static string GetUserName() {
            return _creds.UserName;
        }

        /// <summary>
        /// Sets the necessary details for connection to the target SoltedorBox
        /// </summary>
        /// <param name="host">Target SoltedorBox</param>
        /// <param name="username">Username</param>
        /// <param name="password">Password</param>
        public static void SetConnectionInfo(string host, string username, string password) {
            // Clearing the flag here lets a fresh login show the 401 prompt again after an earlier
            // session expired.
            sessionExpired = false;
            _host = host;
            _creds = new NetworkCredential(username, password);
        }

        /// <summary>
        /// Used for trying connection to the target SoltedorBox
        /// </summary>
        /// <param name="host">Target SoltedorBox</param>
        /// <param name="username">Username</param>
        /// <param name="password">Password</param>
        /// <returns>Success/Failure depending on the result of the connection attempt</returns>
        public static ConnectionResult TestConnection(string host, string username, string password) {
            // Uses local credentials only, so a test neither needs nor changes the host and
            // credentials stored by SetConnectionInfo.
            NetworkCredential credentials = new NetworkCredential(username, password);
            try {
                SoltedorBoxRequest request = new SoltedorBoxRequest(host, credentials);
                // A fixed response timeout bounds how long this blocking test can wait; when it
                // expires the library reports RequestError.Timeout, handled below.
                request.ResponseTimeout = 10;
                RegisterProgress(request);
                // Fetching the user's own record serves as the probe: a normal return proves both
                // that the host is reachable and that the login is accepted. It runs synchronously
                // on the caller's thread.
                request.GetUser(username);
                return ConnectionResult.SUCCESS;
            }
            catch (SoltedorBoxRequestException ex) {
                if (ex.Error == RequestError.Timeout) {
                    Logger.Error("SoltedorBridge not Reachable: ", ex);
                    return ConnectionResult.TIMEOUT;
                }
                Logger.Error("TestConnection failed: ", ex);
                return ConnectionResult.BAD_LOGIN;
            }
            
        }

        /// <summary>
        /// Fire-and-forget form: no callback, so the library's return value is discarded.
        /// </summary>
        private static void ExecuteRequest(string request, params object[] parameters) {
            ExecuteRequest<object>(request, null, parameters);
        }

        /// <summary>
        /// Same as the overload above but lets the caller choose the unofficial request class.
        /// </summary>
        private static void ExecuteRequest(bool isOfficial, string request, params object[] parameters) {
            ExecuteRequest<object>(isOfficial, request, null, parameters);
        }

        /// <summary>
        /// Executes the given request with the provided parameters
        /// </summary>
        /// <param name="request">Request name</param>
        /// <param name="parameters">The parameters of the request</param>
        private static void ExecuteRequest<R>(string request, Action<R> callback, params object[] parameters) {
            // Defaults to the official request class.
            ExecuteRequest<R>(true, request, callback, parameters);
        }

        /// <summary>
        /// Executes the given request with the provided parameters
        /// </summary>
        /// <param name="request">Request name</param>
        /// <param name="parameters">The parameters of the request</param>
        private static async void ExecuteRequest<R>(bool isOfficial, string request, Action<R> callback, params object[] parameters) {
            // Being async void, this returns to its caller at the first await and cannot be
            // awaited; the callback runs on the continuation after the pool-thread call, on the
            // captured synchronization context if there is one. It needs _host and _creds already
            // set.
            try {
                object instance;
                // The flag decides which library class serves the call; the wrapper methods below
                // pass false for network, NTP, special card, system version/status and log
                // configuration requests.
                if (isOfficial) {
                    instance = new SoltedorBoxRequest(_host, _creds);
                    RegisterProgress((SoltedorBoxRequest)instance);
                } else {
                    instance = new SoltedorBoxRequestUnofficial(_host, _creds);
                    RegisterProgress((SoltedorBoxRequestUnofficial)instance);
                }
                Type type = instance.GetType();
                // Overloads are picked from the runtime type of each argument, so the argument
                // count must equal the library method's parameter count and a null argument throws
                // here, which the outer catch only logs.
                Type[] types = (from p in parameters select p.GetType()).ToArray();
                MethodInfo methodInfo = type.GetMethod(request, types);
                // When no method matches the name and types, nothing is sent, the callback never
                // runs and no error is logged.
                if (methodInfo != null) {
                    // Moves the blocking library call off the calling thread so the caller is not
                    // held while the request runs.
                    var result = await Task.Run<object>(() => {
                        try {
                            // Reflection wraps any exception thrown by the target method in
                            // TargetInvocationException, so the real cause is read from
                            // InnerException below.
                            return methodInfo.Invoke(instance, parameters);
                        }
                        catch (TargetInvocationException ex) {
                            var baseException = ex.InnerException;
                            Logger.Error($"executeRequest {request} failed: ", baseException);
                            // Runs on the pool thread, so any 401/403 message box is shown from
                            // there.
                            IsUnauthorized(baseException);
                            if (baseException is SoltedorBoxRequestException) {
                                // A library request exception carries its own Result, which
                                // becomes the callback's value in place of an exception.
                                return ((SoltedorBoxRequestException)baseException).Result;
                            }
                            // Any other failure is turned into a failed Result holding the inner
                            // exception's message.
                            return new Result() { Success = false, ErrorReason = ex.InnerException.Message };
                        }
                    });

                    // The cast succeeds only when the value fits R; if a failed call returns a
                    // Result while R is, say, IEnumerable<Device>, the cast throws, the outer
                    // catch logs it and the callback is skipped.
                    callback?.Invoke((R)result);

                }

            }
            catch (Exception ex) {
                Logger.Error($"executeRequest {request} failed: ", ex);
            }
            // Sits outside the try, so it is written after caught failures too, not only after
            // successful calls.
            Logger.Info($"Success request : {request}");
        }

        /// <summary>
        /// Walks to the innermost exception first, because the HTTP error may be nested under
        /// library exceptions. Only a ProtocolError WebException is inspected: 401 prompts the user
        /// to log out and sets sessionExpired, 403 shows the permission message; once
        /// sessionExpired is set, neither message appears again.
        /// </summary>
        public static void IsUnauthorized(Exception e) {
            while (e.InnerException != null) {
                e = e.InnerException;
            }
            if (e is WebException && !sessionExpired) {
                var webExcep = e as WebException;
                if (webExcep.Status == WebExceptionStatus.ProtocolError) {
                    var resp = webExcep.Response as HttpWebResponse;
                    if (resp.StatusCode == HttpStatusCode.Unauthorized && !sessionExpired) {
                        MessageBox.Show(Properties.Resources.PleaseLogout);
                        sessionExpired = true;
                        return;
                    }
                    if (resp.StatusCode == HttpStatusCode.Forbidden) {
                        MessageBox.Show(Properties.Resources.NoPermission);
                    }
                }
            }
        }
        #endregion Methods

        #region API Requests
        /// <summary>
        /// Request names are string literals matched against library method names at run time, so
        /// renaming a library method silently stops the call instead of failing to compile.
        /// </summary>
        public static void GetGeneralInfo(Action<SoltedorBoxInfo> callback) { ExecuteRequest<SoltedorBoxInfo>("GetSoltedorBoxInfo", callback); }

        /// <summary>
        /// Passing false routes this through the unofficial request class rather than the official
        /// one.
        /// </summary>
        public static void GetSoltedorBoxNetworkConfiguration(Action<SoltedorBoxNetwork> callback) { ExecuteRequest<SoltedorBoxNetwork>(false, "GetSoltedorBoxNetwork", callback); }

        public static void GetSoltedorBoxDateTime(Action<DateTime> callback) { ExecuteRequest<DateTime>("GetSoltedorBoxDatetime", callback); }

        /// <summary>
        /// Parameter order differs between wrappers: here the callback comes first, while
        /// SetSoltedorBoxDST takes it last.
        /// </summary>
        public static void SetSoltedorBoxDateTime(Action<Result> callback, SoltedorBoxDatetime datetime) { ExecuteRequest<Result>("SetSoltedorBoxDatetime", callback, datetime); }

        public static void GetSoltedorBoxNTP(Action<SoltedorBoxNTP> callback) { ExecuteRequest<SoltedorBoxNTP>(false, "GetSoltedorBoxNTP", callback); }

        /// <summary>
        /// This overload has no callback and drops the result; the overload below returns it.
        /// </summary>
        public static void SetSoltedorBoxNTP(SoltedorBoxNTP ntp) { ExecuteRequest(false, "SetSoltedorBoxNTP", ntp); }

        public static void GetSoltedorBoxDST(Action<SoltedorBoxDST> callback) { ExecuteRequest<SoltedorBoxDST>("GetSoltedorBoxDST", callback); }

        public static void SetSoltedorBoxDST(SoltedorBoxDST dst, Action<Result> callback) { ExecuteRequest<Result>("SetSoltedorBoxDST", callback, dst); }

        public static void SetSoltedorBoxNTP(Action<Result> callback, SoltedorBoxNTP ntp) { ExecuteRequest<Result>(false, "SetSoltedorBoxNTP", callback, ntp); }

        public static void SetSoltedorBoxNetworkConfiguration(SoltedorBoxNetwork network, Action<Result> callback) { ExecuteRequest<Result>(false, "SetSoltedorBoxNetwork", callback, network); }

        /// <summary>
        /// All three arguments must be passed because reflection matching does not fill in default
        /// parameter values.
        /// </summary>
        public static void GetAllDevices(Action<IEnumerable<Device>> callback) { ExecuteRequest<IEnumerable<Device>>("GetDevices", callback, string.Empty, true, true); }

        public static void GetAllUsers(Action<IEnumerable<User>> callback) { ExecuteRequest<IEnumerable<User>>("GetUsers", callback); }

        public static void DeleteUser(User user, Action<Result> callback) { ExecuteRequest<Result>("DelUser", callback, user); }

        /// <summary>
        /// Adding a user goes through the library's SetUser call.
        /// </summary>
        public static void AddUser(User user, Action<Result> callback) { ExecuteRequest<Result>("SetUser", callback, user); }
        public static void SetUserPassword(string login, UserPassword userPassword, Action<Result> callback) { ExecuteRequest<Result>("SetUserPassword", callback, login, userPassword); }
        public static void SetUserState(string login, UserState userState, Action<Result> callback) { ExecuteRequest<Result>("SetUserState", callback, login, userState); }

        public static void GetAllOSSDoors(Action<IEnumerable<OSSDoor>> callback) { ExecuteRequest<IEnumerable<OSSDoor>>("GetOSSDoors", callback); }

        /// <summary>
        /// The id is passed as a string, so the library method must take a string parameter.
        /// </summary>
        public static void GetOSSDoor(Action<OSSDoor> callback, string id) { ExecuteRequest<OSSDoor>("GetOSSDoor", callback, id); }

        public static void DeleteOSSDoor(OSSDoor ossdoor, Action<Result> callback) { ExecuteRequest<Result>("DelOSSDoor", callback, ossdoor); }

        public static void DeleteAllOssDoor(Action<Result> callback) { ExecuteRequest<Result>("DeleteAllOssDoor", callback); }

        public static void SetOSSDoor(OSSDoor ossdoor, Action<Result> callback) { ExecuteRequest<Result>("SetOSSDoor", callback, ossdoor); }

        /// <summary>
        /// The RFNM id is copied only when it is non-empty; otherwise a default DeviceConfiguration
        /// is sent. Nothing is reported back to the caller.
        /// </summary>
        public static void CoupleDevice(string deviceId, string rfnmid = null) {
            var dc = new DeviceConfiguration();
            if (!string.IsNullOrEmpty(rfnmid)) {
                dc.RfnmId = rfnmid;
            }

            // The runtime types (string, DeviceConfiguration) choose the library overload.
            ExecuteRequest("CoupleDevice", deviceId, dc);
        }

        /// <summary>
        /// Fire-and-forget: no callback, so success or failure is known only from the log.
        /// </summary>
        public static void UncoupleDevice(string deviceId) { ExecuteRequest("UncoupleDevice", deviceId); }

        public static void SetPackId(string deviceId, PackId packid_config, Action<Result> callback) { ExecuteRequest<Result>("SetPackId", callback, deviceId, packid_config); }

        public static void GetPackId(string deviceId, Action<PackId> callback) { ExecuteRequest<PackId>("GetPackId", callback, deviceId); }

        public static void DelPackId(string deviceId, Action<Result> callback) { ExecuteRequest<Result>("DeletePackId", callback, deviceId); }

        public static void SetMultiUser(string deviceId, MultiUserConfig multiUserConfig, Action<Result> callback) { ExecuteRequest<Result>("SetMultiUser", callback, deviceId, multiUserConfig); }

        public static void GetMultiUser(string deviceId, Action<MultiUserConfig> callback) { ExecuteRequest<MultiUserConfig>("GetMultiUser", callback, deviceId); }

        public static void DeleteMultiUser(string deviceId, Action<Result> callback) { ExecuteRequest<Result>("DeleteMultiUser", callback, deviceId); }

        public static void GetDeviceConfiguration(string deviceId, Action<DeviceConfiguration> callback) { ExecuteRequest<DeviceConfiguration>("GetDeviceConfiguration", callback, deviceId); }

        public static void SetDeviceConfiguration(string deviceId, DeviceConfiguration config, Action<Result> callback) { ExecuteRequest<Result>("SetDeviceConfiguration", callback, deviceId, config); }

        public static void GetDeviceNetworkConfiguration(string deviceId, Action<DeviceNetwork> callback) {
            ExecuteRequest<DeviceNetwork>(false, "GetDeviceNetworkConfiguration", callback, deviceId);
        }

        public static void SetDeviceNetworkConfiguration(DeviceNetwork deviceNetwork, Action<Result> callback) {
            ExecuteRequest<Result>(false, "SetDeviceNetworkConfiguration", callback, deviceNetwork);
        }

        public static void ReplaceRfnm(ReplaceRfnmDetails details, Action<Result> callback) {
            ExecuteRequest<Result>("ReplaceRfnm", callback, details);
        }

        /// <summary>
        /// Uses the same GetDevice call as a device lookup, with the two trailing flags always
        /// true.
        /// </summary>
        public static void RefreshDevice(string deviceId, Action<Device> callback) { ExecuteRequest<Device>("GetDevice", callback, deviceId, true, true); }

        public static void ReprogramDevice(string deviceId, Action<Result> callback) { ExecuteRequest<Result>("ReprogramDevice", callback, deviceId); }

        /// <summary>
        /// Each device command below is a literal string passed to the library's SendCommand; none
        /// of them reports a result.
        /// </summary>
        public static void WakeupDevice(string deviceId) { ExecuteRequest("SendCommand", deviceId, "wakeup"); }

        public static void OpenDevice(string deviceId) { ExecuteRequest("SendCommand", deviceId, "open"); }

        public static void OpenDevicePermanently(string deviceId) { ExecuteRequest("SendCommand", deviceId, "permanently-open"); }

        public static void CloseDevicePermanently(string deviceId) { ExecuteRequest("SendCommand", deviceId, "permanently-close"); }

        public static void NormalDeviceMode(string deviceId) { ExecuteRequest("SendCommand", deviceId, "normal"); }

        public static void RestartDevice(string deviceId) { ExecuteRequest("SendCommand", deviceId, "restart"); }

        public static void GetPermissionByDevice(string deviceId, Action<IEnumerable<TagPermission>> callback) {
            ExecuteRequest<IEnumerable<TagPermission>>("GetTagPermissions", callback, deviceId);
        }

        public static void GetPermissionByDeviceBulk(string deviceId, Action<IEnumerable<TagPermission>> callback) {
            ExecuteRequest<IEnumerable<TagPermission>>("GetTagPermissionsBulk", callback, deviceId);
        }

        /// <summary>
        /// force is always passed, boxed as Boolean, so the library overload with a (string, bool)
        /// signature is selected.
        /// </summary>
        public static void ForgetDevice(string deviceId, Action<Result> callback = null, bool force = false) {
            ExecuteRequest<Result>("ForgetDevice", callback, deviceId, force);
        }

        /// <summary>
        /// With a null callback the Result is still fetched but dropped.
        /// </summary>
        public static void ForgetDevices(bool force = false, Action<Result> callback = null) {
            ExecuteRequest<Result>("ForgetDevices", callback, force);
        }

        public static void ForgetTags(string deviceId) {
            ExecuteRequest("ForgetTags", deviceId);
        }

        public static void GetDaySchedule(Action<IEnumerable<DaySchedule>> callback) {
            ExecuteRequest<IEnumerable<DaySchedule>>("GetDaySchedules", callback);
        }

        /// <summary>
        /// The id is boxed as Int32, so the library method must declare an int parameter for the
        /// match to succeed.
        /// </summary>
        public static void DelDaySchedule(int dayscheduleId, Action<Result> callback) {
            ExecuteRequest<Result>("DelDaySchedule", callback, dayscheduleId);
        }

        public static void SetDaySchedule(DaySchedule dayschedule, Action<Result> callback) {
            ExecuteRequest<Result>("SetDaySchedule", callback, dayschedule);
        }

        public static void GetWeekSchedule(Action<IEnumerable<WeekSchedule>> callback) {
            ExecuteRequest<IEnumerable<WeekSchedule>>("GetWeekSchedules", callback);
        }

        public static void DelWeekSchedule(int weekscheduleId, Action<Result> callback) {
            ExecuteRequest<Result>("DelWeekSchedule", callback, weekscheduleId);
        }

        public static void SetWeekSchedule(WeekSchedule weekschedule, Action<Result> callback) {
            ExecuteRequest<Result>("SetWeekSchedule", callback, weekschedule);
        }

        public static void GetSpecialCard(Action<SpecialCard> callback) {
            ExecuteRequest<SpecialCard>(false, "GetSpecialCard", callback);
        }

        public static void DelSpecialCard(Action<Result> callback) {
            ExecuteRequest<Result>(false, "DelSpecialCard", callback);
        }

        public static void SetSpecialCard(SpecialCard specialcard, Action<Result> callback) {
            ExecuteRequest<Result>(false, "SetSpecialCard", callback, specialcard);
        }

        public static void GetOSSConfiguration(Action<OSSConfiguration> callback) {
            ExecuteRequest<OSSConfiguration>("GetOSSConfiguration", callback);
        }

        public static void SetOSSConfiguration(OSSConfiguration ossconfiguration, Action<Result> callback) {
            ExecuteRequest<Result>("SetOSSConfiguration", callback, ossconfiguration);
        }

        public static void GetHoliday(Action<IEnumerable<Holiday>> callback) {
            ExecuteRequest<IEnumerable<Holiday>>("GetHolidays", callback);
        }

        public static void DelHoliday(int holidayId, Action<Result> callback) {
            ExecuteRequest<Result>("DelHoliday", callback, holidayId);
        }

        public static void SetHoliday(Holiday holiday, Action<Result> callback) {
            ExecuteRequest<Result>("SetHoliday", callback, holiday);
        }

        public static void SetTemplate(Template template, Action<Result> callback) {
            ExecuteRequest<Result>("SetTemplate", callback, template);
        }

        public static void SetTemplateRAW(TemplateRAW template, Action<Result> callback) {
            ExecuteRequest<Result>("SetTemplateRAW", callback, template);
        }

        public static void GetExternalReaders(string deviceId, Action<DeviceExternalReaders> callback) {
            ExecuteRequest<DeviceExternalReaders>("GetExternalReadersConfiguration", callback, deviceId);
        }

        public static void SetExternalReaders(string deviceId, DeviceExternalReaders readers, Action<Result> callback) {
            ExecuteRequest<Result>("SetExternalReaders", callback, deviceId, readers);
        }

        public static void GetDeviceCustomData(string deviceId, Action<DeviceCustomData> callback) {
            ExecuteRequest<DeviceCustomData>("GetDeviceCustomData", callback, deviceId);
        }

        public static void SetDeviceCustomData(string deviceId, DeviceCustomData data, Action<Result> callback) {
            ExecuteRequest<Result>("SetDeviceCustomData", callback, deviceId, data);
        }

        public static void SetOffLine(string deviceId) { ExecuteRequest("SwitchDeviceOffline", deviceId); }

        public static void SetOnLine(SwitchOnlineDetails switchOnlineDetails) { ExecuteRequest("SwitchDeviceOnline", switchOnlineDetails); }

        public static void GetParentsForDevice(string deviceId, Action<IEnumerable<ScanListBLE>> callback) {
            ExecuteRequest<IEnumerable<ScanListBLE>>("GetParentsForDevice", callback, deviceId);
        }

        /// <summary>
        /// Arguments are reordered for the library: a fixed "0" goes second, followed by sequence,
        /// count, from and to, so count comes before the date range although the wrapper lists it
        /// last.
        /// </summary>
        public static void GetDeviceEvents(string deviceId, string sequence, string from, string to, string count, Action<IEnumerable<Event>> callback) {
            ExecuteRequest<IEnumerable<Event>>("GetDeviceEvents", callback, deviceId, "0", sequence, count, from, to);
        }

        /// <summary>
        /// Version and status queries use the unofficial request class.
        /// </summary>
        public static void GetSystemComponentsVersion(Action<IEnumerable<SystemComponentVersion>> callback) {
            ExecuteRequest<IEnumerable<SystemComponentVersion>>(false, "GetSystemComponentsVersion", callback);
        }

        public static void GetSystemStatus(Action<SystemStatus> callback) {
            ExecuteRequest<SystemStatus>(false, "GetSystemStatus", callback);
        }

        public static void GetLogConfiguration(Action<SoltedorBoxLogConfiguration> callback) {
            ExecuteRequest<SoltedorBoxLogConfiguration>(false, "GetSoltedorBoxLogConfiguration", callback);
        }

        public static void SetLogConfiguration(SoltedorBoxLogConfiguration config, Action<Result> callback) {
            ExecuteRequest<Result>(false, "SetSoltedorBoxLogConfiguration", callback, config);
        }

        /// <summary>
        /// The official flag is explicit here but matches the default used by the shorter overload.
        /// </summary>
        public static void Instantiate(SoltedorBoxConfig config, Action<SoltedorBoxKeys> callback) { ExecuteRequest<SoltedorBoxKeys>(true, "Instantiate", callback, config); }

        public static void GetHttpsConfig(Action<HttpsConfig> callback) { ExecuteRequest<HttpsConfig>(true, "GetHttpsConfig", callback); }

        public static void SetHttpsConfig(HttpsConfig config, Action<Result> callback) { ExecuteRequest<Result>(true, "SetHttpsConfig", callback, config); }

        public static void SetInputConfiguration(string deviceId, InputConfig inputconfig, Action<Result> callback) { ExecuteRequest<Result>(true, "SetInputConfiguration", callback, deviceId, inputconfig); }

        public static void GetInputConfiguration(string deviceId, Action<InputConfig> callback) { ExecuteRequest<InputConfig>(true, "GetInputConfiguration", callback, deviceId); }

        /// <summary>
        /// Runs synchronously on the caller's thread and bypasses ExecuteRequest, so the outcome
        /// comes back as a ResultEntity with Status "Success" or "Error".
        /// </summary>
        public static ResultEntity BackupSoltedorBox(string password, string save_path)
        {
            try
            {
                SoltedorBoxRequest request = new SoltedorBoxRequest(_host, _creds);
                RegisterProgress(request);
                // The password goes inside the backup request object; the returned Bundle is the
                // text that is saved.
                SoltedorBoxBackup backup = request.GetSoltedorBoxBackup(new SoltedorBoxBackup() { Password = password });

                // File.Create replaces an existing file at the path; a null Bundle or an I/O error
                // is caught below and returned as "Error".
                using (FileStream fs = File.Create(save_path))
                {
                    byte[] info = new UTF8Encoding(true).GetBytes(backup.Bundle);
                    fs.Write(info, 0, info.Length);
                }
                return new ResultEntity() { Status = "Success", Message = "Success" };
            }
            catch (Exception ex)
            {
                Logger.Error(string.Format("BackupSoltedorBox failed: {0}", ex));
                return new ResultEntity() { Status = "Error", Message = ex.Message };
            }
        }

        /// <summary>
        /// Downloads the logs, decodes them from Base64 and writes the bytes to save_path,
        /// returning a ResultEntity instead of throwing.
        /// </summary>
        public static ResultEntity Getlogs(string save_path)
        {
            try
            {
                SoltedorBoxRequest request = new SoltedorBoxRequest(_host, _creds);
                RegisterProgress(request);
                SoltedorBoxLogs logs = request.GetSoltedorBoxLogs();

                // Removes an existing file first; WriteAllBytes would overwrite it anyway.
                if (File.Exists(save_path))
                {
                    File.Delete(save_path);
                }

                // Malformed Base64 throws FormatException, which is caught and reported as "Error"
                // with its message.
                File.WriteAllBytes(save_path, Convert.FromBase64String(logs.DomboxLogBase64));
                return new ResultEntity() { Status = "Success", Message = "Success" };
            }
            catch (Exception ex)
            {
                Logger.Error(string.Format("Get soltedor box Logs failed: {0}", ex));
                return new ResultEntity() { Status = "Error", Message = ex.Message };
            }
        }

        /// <summary>
        /// The event manager is stopped for the whole restore and restarted in the finally block,
        /// so events resume whether the restore succeeds, fails or throws.
        /// </summary>
        public static ResultEntity RestoreSoltedorBox(SoltedorBoxBackup backup)
        {
            try
            {
                EventsManager.Instance.Stop();
                SoltedorBoxRequest request = new SoltedorBoxRequest(_host, _creds);
                RegisterProgress(request);
                Result result = request.SetSoltedorBoxBackup(backup);
                // A failed Result is passed on with its ErrorReason rather than thrown.
                if (!result.Success)
                {
                    return new ResultEntity() { Status = "Error", Message = result.ErrorReason };
                }
                return new ResultEntity() { Status = "Success", Message = "Success" };
            }
            catch (Exception ex)
            {
                Logger.Error(string.Format("RestoreSoltedorBox failed: {0}", ex));
                return new ResultEntity() { Status = "Error", Message = ex.Message };
            }
            finally
            {
                EventsManager.Instance.Init();
            }
        }

        /// <summary>
        /// Unlike ExecuteRequest, exceptions are not caught here; they come back to the caller
        /// through the awaited task.
        /// </summary>
        public static async Task<Result> DeviceTest(string deviceId) {
            SoltedorBoxRequest request = new SoltedorBoxRequest(_host, _creds);
            RegisterProgress(request);
            return await Task.Run(() => request.SendCommand(deviceId, "rf-test"));
        }

        /// <summary>
        /// Same pattern as DeviceTest, with the "ble-test" command.
        /// </summary>
        public static async Task<Result> BLETest(string deviceId) {
            SoltedorBoxRequest request = new SoltedorBoxRequest(_host, _creds);
            RegisterProgress(request);
            return await Task.Run(() => request.SendCommand(deviceId, "ble-test"));
        }

        /// <summary>
        /// Pings with a 1000 ms timeout; Status is the IPStatus name, such as "Success" or
        /// "TimedOut", and an invalid address or network error becomes Status "Error".
        /// </summary>
        public static async Task<ResultEntity> PingTest(string address)
        {
            try
            {
                using Ping ping = new Ping();
                PingReply reply = await ping.SendPingAsync(address, 1000);
                // Address and RoundtripTime go into a two-line message for display.
                return new ResultEntity() { Status = reply.Status.ToString(), Message = string.Format("Address: {0}\nTime: {1}", reply.Address, reply.RoundtripTime) };
            }
            catch (Exception ex)
            {
                return new ResultEntity() { Status = "Error", Message = ex.Message };
            }
        }

        /// <summary>
        /// Builds a permission that starts at midnight UTC of the current day and ends on the same
        /// date three years later. It uses the "uid-only" auth mode, the "normal" role and week
        /// schedule 1, and sends it synchronously, so exceptions reach the caller.
        /// </summary>
        public static Result AddTagPermissionToDevice(string deviceId, string tagId, int permissionId) {
            SoltedorBoxRequest request = new SoltedorBoxRequest(_host, _creds);
            RegisterProgress(request);
            TagPermission tagPermission = new TagPermission() { AuthMode = "uid-only", DeviceId = deviceId, From = DateTime.UtcNow.Date, Id = permissionId, Role = "normal", TagId = tagId, To = DateTime.UtcNow.Date.AddYears(3), WeekSchedule = 1 };
            return request.SetTagPermission(tagPermission);
        }

        /// <summary>
        /// Sends the caller's permission unchanged and returns the library Result directly.
        /// </summary>
        public static Result AddTagPermissionToDevice(TagPermission permission) {
            SoltedorBoxRequest request = new SoltedorBoxRequest(_host, _creds);
            RegisterProgress(request);
            return request.SetTagPermission(permission);
        }

        /// <summary>
        /// Only tag.Id is sent; a null tag throws on the caller's thread before ExecuteRequest is
        /// reached.
        /// </summary>
        public static void RemoveTagFromDevice(string deviceId, TagPermission tag) {
            
            ExecuteRequest("DelTagPermission", deviceId, tag.Id);
        }

        /// <summary>
        /// Posts a reboot request straight over HTTPS using the stored host and credentials. It is
        /// async void, so callers cannot await it; the response status is not inspected and only
        /// exceptions are logged.
        /// </summary>
        public static async void Reboot() {
            using (var handler = new HttpClientHandler()) {
                // Accepts any certificate only where GarmeBex's own requests do.
                if (!GarmeBex.Net.CerticateValidationPolicyConfigurator.IsSecure)
                    handler.ServerCertificateCustomValidationCallback = (message, cert, chain, errors) => { return true; };
                using (var client = new HttpClient(handler)) {
                    // Basic auth value: ASCII "user:password" in Base64, so user "a" and password
                    // "b" give "a:b" and then "YTpi". Any non-ASCII character is encoded as '?'.
                    string credentials = Convert.ToBase64String(
                        Encoding.ASCII.GetBytes(string.Format("{0}:{1}", _creds.UserName, _creds.Password)));
                    // Built from _host as given, so a host string that already has a scheme or
                    // path produces a bad URL.
                    string url = $"https://{_host}/api/control/reboot";
                    client.DefaultRequestHeaders.Authorization =
                        new AuthenticationHeaderValue("Basic", credentials);
                    client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                    try {
                        using (var strContent = new StringContent("{\"reboot\":true}", Encoding.UTF8, "application/json")) {
                            await client.PostAsync(url, strContent);
                        }
                    }
                    catch (Exception ex) {
                        Logger.Error("Reboot failed:", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Same endpoint and handling as Reboot, but the JSON body sets serviceReboot instead of
        /// reboot.
        /// </summary>
        public static async void ServiceReboot() {
            using (var handler = new HttpClientHandler()) {
                // Accepts any certificate only where GarmeBex's own requests do.
                if (!GarmeBex.Net.CerticateValidationPolicyConfigurator.IsSecure)
                    handler.ServerCertificateCustomValidationCallback = (message, cert, chain, errors) => { return true; };
                using (var client = new HttpClient(handler)) {
                    string credentials = Convert.ToBase64String(
                        Encoding.ASCII.GetBytes(string.Format("{0}:{1}", _creds.UserName, _creds.Password)));
                    string url = $"https://{_host}/api/control/reboot";
                    client.DefaultRequestHeaders.Authorization =
                        new AuthenticationHeaderValue("Basic", credentials);
                    client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                    try {
                        using (var strContent = new StringContent("{\"serviceReboot\":true}", Encoding.UTF8, "application/json")) {
                            await client.PostAsync(url, strContent);
                        }
                    }
                    catch (Exception ex) {
                        Logger.Error("Service Reboot failed:", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Starts a background listener and returns its CancellationTokenSource; the caller stops
        /// listening by cancelling it. Returns null only if setup throws. The listener's task is
        /// not kept, so the token is the only handle the caller has.
        /// </summary>
        public static CancellationTokenSource SubscribeToEvents(Predicate<Event> filter, Action<object, EventReceivedEventArgs> callback) {
            try {
                SoltedorBoxEventRequest req = new SoltedorBoxEventRequest(_host, _creds);
                CancellationTokenSource token = new CancellationTokenSource();
                // The handler is attached before listening starts, so no event arriving right
                // after the start is lost. Null event args are skipped, and the callback runs only
                // for events accepted by filter, on whatever thread raises the event.
                req.EventReceived += (sender, e) => {
                    if (e != null) {
                        if (filter(e.Event)) {
                            callback(sender, e);
                        }
                    }
                };
                Task.Factory.StartNew(() => req.ListenAsync(token.Token));
                return token;
            }
            catch (Exception ex) {
                Logger.Error("SubscribeToEvents failed:", ex);
                return null;
            }
        }

        /// <summary>
        /// Only the two known request classes are hooked; any other ISoltedorBoxConnection is
        /// ignored. A new handler is added on each call, which gives one handler per request
        /// because every request object here is created fresh.
        /// </summary>
        public static void RegisterProgress(ISoltedorBoxConnection instance) {
            if (instance is SoltedorBoxRequest) {
                (instance as SoltedorBoxRequest).Progress += (sender, args) => {
                    Enqueue(args);
                };
            }
            else if (instance is SoltedorBoxRequestUnofficial) {
                (instance as SoltedorBoxRequestUnofficial).Progress += (sender, args) => {
                    Enqueue(args);
                };
            }
        }

        /// <summary>
        /// Drops progress while APILogVM is unset or paused; otherwise the request text and elapsed
        /// time are queued for the log view.
        /// </summary>
        private static void Enqueue(RequestProgressEventArgs args) {
            if(APILogVM != null && !APILogVM.Paused) {
                APILogVM.Enqueue(args.Request, args.Elapsed);
            }
        }
        #endregion API Requests
    }
}
