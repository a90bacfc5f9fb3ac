/*
 * Gives callers one method per operation on the box's remote API. Most methods ask the EndPoint
 * for a URL, then hand that URL and the stored credentials to the single DataProtocol, whose Get,
 * GetOrDefault, Set and Del calls do the transfer. The three fields are set once in the
 * constructor and shared by all calls, so IsReadOnly, ResponseTimeout and Progress handlers set on
 * this object apply to every later request. Several reads patch the returned objects, stamping ids
 * from the arguments, the array position or the dictionary key, or preparing schedule data. The
 * matching Set and Del methods rebuild their URLs from those same fields.
 */
using GarmeBex.Entities;
using GarmeBex.Interface;
using GarmeBex.Net;
using EndPoint = GarmeBex.Net.EndPoint;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace GarmeBex
{
    /// <summary>
    /// Implements both interfaces with the same methods; calls differ only in URL, protocol call
    /// and body.
    /// </summary>
    public class SoltedorBoxRequest : ISoltedorBoxRequest, ISoltedorBoxConnection
    {
        /// <summary>
        /// Builds the URLs and supplies Host; created from the SSL flag and host.
        /// </summary>
        private EndPoint _EndPoint;
        /// <summary>
        /// Passed unchanged to each protocol call; this class never reads or replaces it.
        /// </summary>
        private ICredentials _Credentials;

        /// <summary>
        /// Holds the read-only flag, timeout and Progress handlers that the properties below
        /// forward to.
        /// </summary>
        private DataProtocol _Protocol;

        /// <summary>
        /// noSsl goes straight to EndPoint. _Protocol must exist before IsReadOnly and
        /// ResponseTimeout are assigned, because both setters write through to it, so the object
        /// starts writable with a timeout of 0.
        /// </summary>
        public SoltedorBoxRequest(bool noSsl, string host, ICredentials credentials)
        {
            _EndPoint = new EndPoint(noSsl, host);
            _Credentials = credentials;
            _Protocol = new DataProtocol();
            IsReadOnly = false;
            ResponseTimeout = 0;
        }

        /// <summary>
        /// Passes noSsl as false, so SSL is the default.
        /// </summary>
        public SoltedorBoxRequest(string host, ICredentials credentials) : this(false, host, credentials)
        {
        }

        public string Host
        {
            get => _EndPoint.Host;
        }

        /// <summary>
        /// Stored on the protocol, not here, so it covers every request this object sends.
        /// </summary>
        public bool IsReadOnly
        {
            get => _Protocol.IsReadOnly;
            set => _Protocol.IsReadOnly = value;
        }

        public int ResponseTimeout
        {
            get => _Protocol.ResponseTimeout;
            set => _Protocol.ResponseTimeout = value;
        }

        /// <summary>
        /// Handlers are attached to the protocol itself and receive the reports it raises; removing
        /// needs the same delegate that was added.
        /// </summary>
        public event EventHandler<RequestProgressEventArgs> Progress
        {
            add => _Protocol.Progress += value;
            remove => _Protocol.Progress -= value;
        }

        /// <summary>
        /// Set with no body: the device id and command travel only in the URL.
        /// </summary>
        public Result SendCommand( string deviceId, string command)
        {
            var url = _EndPoint.GetUrlToDeviceCommand(deviceId, command);
            return _Protocol.Set<Result>(url, _Credentials);
        }

        public Result ReprogramDevice(string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceReprogramming(deviceId);
            return _Protocol.Set<Result>(url, _Credentials);
        }

        public SoltedorBoxInfo GetSoltedorBoxInfo()
        {
            var url = _EndPoint.GetUrlToSoltedorBoxInfo();
            return _Protocol.GetOrDefault<SoltedorBoxInfo>( url, _Credentials);
        }

        /// <summary>
        /// Sends bck as the body and returns the reply. The Password from bck is copied onto the
        /// reply, so the returned backup carries the password the caller supplied. The &amp;
        /// evaluates both null checks, and the copy happens only when both objects are non-null.
        /// </summary>
        public SoltedorBoxBackup GetSoltedorBoxBackup( SoltedorBoxBackup bck )
        {
            var url = _EndPoint.GetUrlToSoltedorBoxBackup();
            var backup = _Protocol.Set<SoltedorBoxBackup,SoltedorBoxBackup>( url, _Credentials, bck);
            if (backup!=null & bck!=null)
            {
                backup.Password = bck.Password;
            }
            return backup;
        }

        /// <summary>
        /// Reads through Get, unlike the GetOrDefault reads used for most other resources here.
        /// </summary>
        public SoltedorBoxLogs GetSoltedorBoxLogs()
        {
            var url = _EndPoint.GetUrlToSoltedorBoxLogs();
            return _Protocol.Get<SoltedorBoxLogs>(url, _Credentials);
        }

        /// <summary>
        /// Restore posts to its own URL, separate from the one GetSoltedorBoxBackup uses.
        /// </summary>
        public Result SetSoltedorBoxBackup( SoltedorBoxBackup bck )
        {
            var url = _EndPoint.GetUrlToSoltedorBoxRestore();
            return _Protocol.Set<SoltedorBoxBackup, Result>(url, _Credentials, bck);
        }

        /// <summary>
        /// Reads through GetOrDefault; a missing clock gives default(DateTime), as the all-zero
        /// date does.
        /// </summary>
        public DateTime GetSoltedorBoxDatetime()
        {
            var url = _EndPoint.GetUrlToSoltedorBoxDatetime();
            return _Protocol.GetOrDefault<SoltedorBoxDatetime>(url, _Credentials)?.Datetime ?? new DateTime();
        }

        public SoltedorBoxDST GetSoltedorBoxDST()
        {
            var url = _EndPoint.GetUrlToSoltedorBoxDST();
            return _Protocol.GetOrDefault<SoltedorBoxDST>(url, _Credentials);
        }

        /// <summary>
        /// Shares its URL with GetSoltedorBoxDatetime, but sends the whole SoltedorBoxDatetime
        /// rather than a bare DateTime.
        /// </summary>
        public Result SetSoltedorBoxDatetime(SoltedorBoxDatetime dt)
        {
            var url = _EndPoint.GetUrlToSoltedorBoxDatetime();
            return _Protocol.Set<SoltedorBoxDatetime, Result>(url, _Credentials, dt);
        }

        public Result SetSoltedorBoxDST(SoltedorBoxDST dst)
        {
            var url = _EndPoint.GetUrlToSoltedorBoxDST();
            return _Protocol.Set<SoltedorBoxDST, Result>(url, _Credentials, dst);
        }

        /// <summary>
        /// Same as GetDevices(null, false, false): null status and both flags off.
        /// </summary>
        public IEnumerable<Device> GetDevices()
        {
            return GetDevices( null, false, false);
        }

        /// <summary>
        /// All three arguments only shape the URL; the reply is read as an enumeration of Device
        /// through GetOrDefault.
        /// </summary>
        public IEnumerable<Device> GetDevices(string status, bool withState, bool withDetails)
        {
            var url = _EndPoint.GetUrlToDevices( status, withState, withDetails);
            return _Protocol.GetOrDefault<IEnumerable<Device>>(url, _Credentials); 
        }

        public Device GetDevice( string deviceId, bool withState, bool withDetails)
        {
            var url = _EndPoint.GetUrlToDevice( deviceId, withState, withDetails);
            return _Protocol.GetOrDefault<Device>( url, _Credentials); 
        }

        public Device GetDevice(string deviceId)
        {
            return GetDevice( deviceId, false, false);
        }

        /// <summary>
        /// The requested deviceId is written into Id, so the object carries the id it was fetched
        /// for; a null reply is returned as is.
        /// </summary>
        public DeviceConfiguration GetDeviceConfiguration(string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceWithOption( deviceId, "config", false);
            var result = _Protocol.GetOrDefault<DeviceConfiguration>( url, _Credentials);
            if (result != null) result.Id = deviceId;
            return result;
        }

        public IEnumerable<TagPermission> GetTagPermissionsBulk(string deviceId)
        {
            // The option string, query part included, is handed to GetUrlToDeviceWithOption as one
            // piece.
            var url = _EndPoint.GetUrlToDeviceWithOption( deviceId, "bulk-tags?not-empty", false);
            // The reply maps slot numbers to permissions. Each value gets Id from its key and
            // DeviceId from the argument, so keys 3 and 7 yield Id 3 and Id 7. A null reply gives
            // null, not an empty sequence.
            var result = _Protocol.GetOrDefault<Dictionary<int, TagPermission>>( url, _Credentials);
            if (result != null)
            {
                foreach (var kv in result)
                {
                    kv.Value.Id = kv.Key;
                    kv.Value.DeviceId = deviceId;
                }
            }
            return result?.Values;
        }

        /// <summary>
        /// Unlike the bulk call, Id is the array position, so the third element gets Id 2. Each
        /// element also gets DeviceId, which SetTagPermission uses for its URL.
        /// </summary>
        public IEnumerable<TagPermission> GetTagPermissions(string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceWithOption( deviceId, "tags", false);
            var result = _Protocol.GetOrDefault<TagPermission[]>( url, _Credentials);
            if (result != null)
            {
                for (int i = 0; i < result.Length; i++)
                {
                    result[i].Id = i;
                    result[i].DeviceId = deviceId;
                }
            }
            return result;
        }

        /// <summary>
        /// Id and DeviceId are stamped from the arguments so the result can go straight to
        /// SetTagPermission, which builds its URL from those two fields.
        /// </summary>
        public TagPermission GetTagPermission( string deviceId, int slot)
        {
            var url = _EndPoint.GetUrlToTagPermission( deviceId, slot);
            var result = _Protocol.GetOrDefault<TagPermission>( url, _Credentials);
            if (result != null)
            {
                result.Id = slot;
                result.DeviceId = deviceId;
            }
            return result;
        }

        /// <summary>
        /// The URL comes from tag.DeviceId and tag.Id, so both must be set for the right address;
        /// null throws before any request.
        /// </summary>
        public Result SetTagPermission(TagPermission tag)
        {
            if (tag == null) throw new ArgumentNullException( "tag");
            var url = _EndPoint.GetUrlToTagPermission( tag.DeviceId, tag.Id);
            return _Protocol.Set<TagPermission, Result>( url, _Credentials, tag);
        }

        /// <summary>
        /// Same as the overload above but forwards ignoreDefault as the fourth Set argument.
        /// </summary>
        public Result SetTagPermission(TagPermission tag, bool ignoreDefault)
        {
            if (tag == null) throw new ArgumentNullException("tag");
            var url = _EndPoint.GetUrlToTagPermission( tag.DeviceId, tag.Id);
            return _Protocol.Set<TagPermission, Result>( url, _Credentials, tag, ignoreDefault);
        }

        /// <summary>
        /// Uses the same device-and-slot URL builder as the tag setters.
        /// </summary>
        public Result DelTagPermission(string deviceId, int tpId)
        {
            var url = _EndPoint.GetUrlToTagPermission( deviceId, tpId);
            return _Protocol.Del<Result>( url, _Credentials); 
        }

        /// <summary>
        /// Coupling and configuration send the same DeviceConfiguration body to different options
        /// of the device URL.
        /// </summary>
        public Result CoupleDevice( string deviceId, DeviceConfiguration config)
        {
            var url = _EndPoint.GetUrlToDeviceWithOption( deviceId, "couple", false);
            return _Protocol.Set<DeviceConfiguration, Result>( url, _Credentials, config);
        }

        public Result SetDeviceConfiguration( string deviceId, DeviceConfiguration config)
        {
            var url = _EndPoint.GetUrlToDeviceWithOption( deviceId, "config", false);
            return _Protocol.Set<DeviceConfiguration, Result>( url, _Credentials, config);
        }

        /// <summary>
        /// The request is sent even when packid_config is null; in that case the reply is dropped
        /// and null is returned.
        /// </summary>
        public Result SetPackId(string deviceId, PackId packid_config)
        {
            var url = _EndPoint.GetUrlToDeviceToPackId(deviceId);
            var res = _Protocol.Set<PackId, Result>(url, _Credentials, packid_config);
            if (packid_config == null) return null;
            return res;
        }

        /// <summary>
        /// After reading, Id is set from deviceId and MasterKey, TokenKey1 and TokenKey2 are
        /// overwritten with empty strings, so callers of this method never get those key values.
        /// </summary>
        public PackId GetPackId(string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceToPackId( deviceId);
            var pk = _Protocol.GetOrDefault<PackId>(url, _Credentials);
            if (pk != null)
            {
                pk.Id = deviceId;
                pk.MasterKey = String.Empty;
                pk.TokenKey1 = String.Empty;
                pk.TokenKey2 = String.Empty;
            }
            return pk;
        }

        public Result DeletePackId( string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceToPackId( deviceId);
            return _Protocol.Del<Result>(url, _Credentials);
        }

        public Result SetMultiUser(string deviceId, MultiUserConfig multiUserConfig)
        {
            var url = _EndPoint.GetUrlToDeviceToMultiUser( deviceId);
            return _Protocol.Set<MultiUserConfig, Result>(url, _Credentials, multiUserConfig);
        }

        /// <summary>
        /// Stamps Id from deviceId onto the reply; null is returned unchanged.
        /// </summary>
        public MultiUserConfig GetMultiUser(string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceToMultiUser(deviceId);
            var mu = _Protocol.GetOrDefault<MultiUserConfig>( url, _Credentials);
            if (mu != null) mu.Id = deviceId;
            return mu;
        }

        public Result DeleteMultiUser( string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceToMultiUser(deviceId);
            return _Protocol.Del<Result>( url, _Credentials);
        }

        /// <summary>
        /// Reads through Get rather than GetOrDefault.
        /// </summary>
        public DeviceCustomData GetDeviceCustomData(string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceCustomData( deviceId);
            return _Protocol.Get<DeviceCustomData>( url, _Credentials);
        }

        public Result SetDeviceCustomData(string deviceId, DeviceCustomData data)
        {
            var url = _EndPoint.GetUrlToDeviceCustomData( deviceId);
            return _Protocol.Set<DeviceCustomData, Result>( url, _Credentials, data);
        }

        /// <summary>
        /// Set with no body; force is fixed to false here, unlike ForgetDevice.
        /// </summary>
        public Result UncoupleDevice(string deviceId)
        {
            var url = _EndPoint.GetUrlToDeviceWithOption( deviceId, "uncouple", false);
            return _Protocol.Set<Result>( url, _Credentials);
        }
        
        /// <summary>
        /// force becomes the third argument of GetUrlToDeviceWithOption, which the config, couple
        /// and uncouple calls fix to false.
        /// </summary>
        public Result ForgetDevice( string deviceId, bool force)
        {
            var url = _EndPoint.GetUrlToDeviceWithOption( deviceId, "forget", force);
            return _Protocol.Set<Result>( url, _Credentials);
        }
        
        /// <summary>
        /// Uses its own URL covering all devices; force defaults to false.
        /// </summary>
        public Result ForgetDevices( bool force = false)
        {
            var url = _EndPoint.GetUrlToForgetDevices( force);
            return _Protocol.Set<Result>( url, _Credentials);
        }

        /// <summary>
        /// Deletes through the device's tags URL rather than one slot at a time.
        /// </summary>
        public Result ForgetTags( string deviceId)
        {
            var url = _EndPoint.GetUrlToTags( deviceId);
            return _Protocol.Del<Result>( url, _Credentials); 
        }

        /// <summary>
        /// The three paging values are strings passed as is to the URL builder.
        /// </summary>
        public IEnumerable<Event> GetPelrerenEvents( string sequence, string from, string count)
        {
            var url = _EndPoint.GetUrlToDomboxEvents( sequence, from, count);
            return _Protocol.GetOrDefault<IEnumerable<Event>>( url, _Credentials);
        }

        /// <summary>
        /// Defaults are sequence "0", count "2000", fromdate and todate "0". The URL builder takes
        /// sequence before from, the reverse of the order in this signature.
        /// </summary>
        public IEnumerable<Event> GetDeviceEvents( string deviceId, string from, string sequence = "0", string count = "2000", string fromdate = "0", string todate = "0")
        {
            var url = _EndPoint.GetUrlToDeviceEvents( deviceId, sequence, from, count, fromdate, todate);
            return _Protocol.GetOrDefault<IEnumerable<Event>>( url, _Credentials);
        }

        /// <summary>
        /// Passes false as the fourth Set argument, the position SetTagPermission fills with
        /// ignoreDefault.
        /// </summary>
        public Result ReplaceRfnm( ReplaceRfnmDetails details)
        {
            var url = _EndPoint.GetUrlToReplaceRfnm();
            return _Protocol.Set<ReplaceRfnmDetails, Result>( url, _Credentials, details, false);
        }

        /// <summary>
        /// Each holiday gets its array position as Id, so the first is 0; SetHoliday and DelHoliday
        /// build their URLs from that Id.
        /// </summary>
        public IEnumerable<Holiday> GetHolidays()
        {
            var url = _EndPoint.GetUrlToHolidays();
            var result = _Protocol.GetOrDefault<Holiday[]>( url, _Credentials);
            if (result != null)
            {
                for (int i = 0; i < result.Length; i++)
                {
                    result[i].Id = i;
                }
            }
            return result;
        }

        /// <summary>
        /// Id is set from holidayId so the result can be passed back to SetHoliday.
        /// </summary>
        public Holiday GetHoliday(int holidayId)
        {
            var url = _EndPoint.GetUrlToHoliday( holidayId);
            var result = _Protocol.GetOrDefault<Holiday>( url, _Credentials);
            if (result != null)
            {
                result.Id = holidayId;
            }
            return result;
        }

        public Result SetHoliday(Holiday holiday)
        {
            if (holiday == null) throw new ArgumentNullException( "holiday");
            var url = _EndPoint.GetUrlToHoliday( holiday.Id);
            return _Protocol.Set<Holiday, Result>( url, _Credentials, holiday);
        }

        public Result DelHoliday(int holidayId)
        {
            var url = _EndPoint.GetUrlToHoliday( holidayId);
            return _Protocol.Del<Result>( url, _Credentials); 
        }

        /// <summary>
        /// Besides the position-based Id, each schedule runs PrepareForJsonDeserialization after it
        /// is read, as GetDaySchedule does for one schedule.
        /// </summary>
        public IEnumerable<DaySchedule> GetDaySchedules()
        {
            var url = _EndPoint.GetUrlToDaySchedules();
            var result = _Protocol.GetOrDefault<DaySchedule[]>( url, _Credentials);
            if (result != null)
            {
                for (int i = 0; i < result.Length; i++)
                {
                    result[i].Id = i;
                    result[i].PrepareForJsonDeserialization();
                }
            }
            return result;
        }

        public DaySchedule GetDaySchedule(int dayscheduleId)
        {
            var url = _EndPoint.GetUrlToDaySchedule(dayscheduleId);
            var result = _Protocol.GetOrDefault<DaySchedule>( url, _Credentials);
            if (result != null)
            {
                result.Id = dayscheduleId;
                result.PrepareForJsonDeserialization();
            }
            return result;
        }

        /// <summary>
        /// PrepareForJsonSerialization runs on the caller's own object before the URL is built and
        /// the body sent, the counterpart of the step taken on read.
        /// </summary>
        public Result SetDaySchedule(DaySchedule day)
        {
            if (day == null) throw new ArgumentNullException("day");
            day.PrepareForJsonSerialization();
            var url = _EndPoint.GetUrlToDaySchedule( day.Id);
            return _Protocol.Set<DaySchedule, Result>( url, _Credentials, day);
        }

        public Result DelDaySchedule(int dayscheduleId)
        {
            var url = _EndPoint.GetUrlToDaySchedule( dayscheduleId);
            return _Protocol.Del<Result>( url, _Credentials); 
        }

        /// <summary>
        /// Position-based Id as for holidays, but with no preparation step, unlike day schedules.
        /// </summary>
        public IEnumerable<WeekSchedule> GetWeekSchedules()
        {
            var url = _EndPoint.GetUrlToWeekSchedules();
            var result = _Protocol.GetOrDefault<WeekSchedule[]>( url, _Credentials);
            if (result != null)
            {
                for (int i = 0; i < result.Length; i++)
                {
                    result[i].Id = i;
                }
            }
            return result;
        }

        public WeekSchedule GetWeekSchedule(int weekscheduleId)
        {
            var url = _EndPoint.GetUrlToWeekSchedule(weekscheduleId);
            var result = _Protocol.GetOrDefault<WeekSchedule>( url, _Credentials);
            if (result != null)
            {
                result.Id = weekscheduleId;
            }
            return result;
        }

        public Result SetWeekSchedule(WeekSchedule week)
        {
            if (week == null) throw new ArgumentNullException("week");
            var url = _EndPoint.GetUrlToWeekSchedule( week.Id);
            return _Protocol.Set<WeekSchedule, Result>( url, _Credentials, week);
        }

        public Result DelWeekSchedule(int weekscheduleId)
        {
            var url = _EndPoint.GetUrlToWeekSchedule( weekscheduleId);
            return _Protocol.Del<Result>( url, _Credentials); 
        }

        /// <summary>
        /// Gets defined users
        /// </summary>
        /// <returns>The user enumeration</returns>
        public IEnumerable<User> GetUsers()
        {
            var url = _EndPoint.GetUrlToUsers();
            return _Protocol.GetOrDefault<IEnumerable<User>>( url, _Credentials);
        }

        /// <summary>
        /// Gets a specific user
        /// </summary>
        /// <param name="username">The login of the user to get</param>
        /// <returns>The <see cref="User"/></returns>
        public User GetUser(string username)
        {
            // A null or empty username throws ArgumentException before any URL is built; the
            // message names 'user'.
            if (string.IsNullOrEmpty(username)) throw new ArgumentException("'user' cannot be null or empty");
            var url = _EndPoint.GetUrlToUser(username);
            return _Protocol.GetOrDefault<User>( url, _Credentials );
        }

        /// <summary>
        /// Saves the user to the SoltedorBox
        /// </summary>
        /// <param name="user">A <see cref="User"/>to save</param>
        /// <returns>A <see cref="Result"/></returns>
        public Result SetUser(User user)
        {
            // The URL comes from user.Login, which is why both checks run first.
            if (user == null) throw new ArgumentNullException("user");
            if (string.IsNullOrEmpty(user.Login)) throw new ArgumentException("'user.Login' cannot be null or empty");
            var url = _EndPoint.GetUrlToUser(user.Login);
            return _Protocol.Set<User, Result>(url, _Credentials, user);
        }

        /// <summary>
        /// Same user URL as SetUser but sends only the UserPassword body; login is not checked
        /// here.
        /// </summary>
        public Result SetUserPassword(string login, UserPassword userPwd)
        {
            var url = _EndPoint.GetUrlToUser(login);
            return _Protocol.Set<UserPassword, Result>(url, _Credentials, userPwd);
        }

        /// <summary>
        /// Same user URL again, sending UserState with false as the fourth Set argument.
        /// </summary>
        public Result SetUserState(string login, UserState userState)
        {
            var url = _EndPoint.GetUrlToUser(login);
            return _Protocol.Set<UserState, Result>(url, _Credentials, userState, false);
        }

        public Result DelUser(User user)
        {
            if (user == null) throw new ArgumentNullException("user");
            if (string.IsNullOrEmpty(user.Login)) throw new ArgumentException("'user.login' cannot be null or empty");
            var url = _EndPoint.GetUrlToUser(user.Login);
            return _Protocol.Del<Result>(url, _Credentials);
        }

        /// <summary>
        /// Same URL and call as GetUsers; the permissions are read from the full user list.
        /// </summary>
        public IEnumerable<User> GetUserPermissions()
        {
            var url = _EndPoint.GetUrlToUsers();
            return _Protocol.GetOrDefault<IEnumerable<User>>( url, _Credentials);
        }

        /// <summary>
        /// GetUserPermissions runs at once, but the case-sensitive ordinal login match runs only
        /// when the result is enumerated. A null list makes Where throw ArgumentNullException, and
        /// a null user fails once enumeration reaches the first item.
        /// </summary>
        public IEnumerable<User> GetUserPermission(User user)
        {
            return GetUserPermissions().Where(p => String.CompareOrdinal(p.Login, user.Login) == 0);
        }

        /// <summary>
        /// Sends the same request as DelUser, with the same checks.
        /// </summary>
        public Result DelUserPermission(User user)
        {
            if (user == null) throw new ArgumentNullException("user");
            if (string.IsNullOrEmpty(user.Login)) throw new ArgumentException("'user.login' cannot be null or empty");
            var url = _EndPoint.GetUrlToUser(user.Login);
            return _Protocol.Del<Result>( url, _Credentials);
        }

        /// <summary>
        /// Raw and typed templates go to the same URL and differ only in body type.
        /// </summary>
        public Result SetTemplateRAW(TemplateRAW template)
        {
            var url = _EndPoint.GetUrlToTemplate();
            return _Protocol.Set<TemplateRAW, Result>(url, _Credentials, template);
        }

        public Result SetTemplate(Template template)
        {
            var url = _EndPoint.GetUrlToTemplate();
            return _Protocol.Set<Template, Result>(url, _Credentials, template);
        }

        public OSSConfiguration GetOSSConfiguration()
        {
            var url = _EndPoint.GetUrlToOSSConfiguration();
            return _Protocol.GetOrDefault<OSSConfiguration>(url, _Credentials);
        }

        public Result SetOSSConfiguration(OSSConfiguration ossconfiguration)
        {
            var url = _EndPoint.GetUrlToOSSConfiguration();
            return _Protocol.Set<OSSConfiguration, Result>(url, _Credentials, ossconfiguration);
        }

        /// <summary>
        /// Gets defined OSSDoors
        /// </summary>
        /// <returns>The OSSDoor enumeration</returns>
        public IEnumerable<OSSDoor> GetOSSDoors()
        {
            var url = _EndPoint.GetUrlToOSSDoors();
            return _Protocol.GetOrDefault<IEnumerable<OSSDoor>>(url, _Credentials);           
        }

        /// <summary>
        /// Gets a specific OSSDoor
        /// </summary>
        /// <param name="id">The id of the OSSDoor to get</param>
        /// <returns>The <see cref="OSSDoor"/></returns>
        public OSSDoor GetOSSDoor(string id)
        {
            // Expects the same dotted SiteId.DoorId form that SetOSSDoor and DelOSSDoor build.
            var url = _EndPoint.GetUrlToOSSDoor(id);
            return _Protocol.GetOrDefault<OSSDoor>(url, _Credentials);
        }

        /// <summary>
        /// Saves the OSSDoor to the SoltedorBox
        /// </summary>
        /// <param name="ossdoor">A <see cref="OSSDoor"/>to save</param>
        /// <returns>A <see cref="Result"/></returns>
        public Result SetOSSDoor(OSSDoor ossdoor)
        {
            if (ossdoor == null) throw new ArgumentNullException("ossdoor");
            // The door id joins SiteId and DoorId with a dot: SiteId 4 and DoorId 12 give "4.12".
            var id = ossdoor.SiteId + "." + ossdoor.DoorId;
            var url = _EndPoint.GetUrlToOSSDoor(id);
            return _Protocol.Set<OSSDoor, Result>(url, _Credentials, ossdoor);
        }

        public Result DelOSSDoor(OSSDoor ossdoor)
        {
            if (ossdoor == null) throw new ArgumentNullException("ossdoor");
            var id = ossdoor.SiteId + "." + ossdoor.DoorId;
            var url = _EndPoint.GetUrlToOSSDoor(id);
            return _Protocol.Del<Result>( url, _Credentials);
        }

        /// <summary>
        /// Deletes on the collection URL used by GetOSSDoors rather than door by door.
        /// </summary>
        public Result DeleteAllOssDoor()
        {
            var url = _EndPoint.GetUrlToOSSDoors();
            return _Protocol.Del<Result>( url, _Credentials);
        }

        /// <summary>
        /// The URL is built from data.DeviceId, and data is also sent as the body.
        /// </summary>
        public Result SwitchDeviceOnline(SwitchOnlineDetails data)
        {
            if (data == null) throw new ArgumentNullException("data");
            var url = _EndPoint.GetUrlToSwitchOnline( data.DeviceId);
            return _Protocol.Set<SwitchOnlineDetails, Result>( url, _Credentials, data);
        }

        /// <summary>
        /// Offline needs only the device id and sends no body.
        /// </summary>
        public Result SwitchDeviceOffline(string deviceId)
        {
            var url = _EndPoint.GetUrlToSwitchOffline( deviceId);
            return _Protocol.Set<Result>( url, _Credentials);
        }

        public Result SetExternalReaders(string deviceId, DeviceExternalReaders readers)
        {
            var url = _EndPoint.GetUrlToExternalReaders( deviceId);
            return _Protocol.Set<DeviceExternalReaders, Result>(url, _Credentials, readers);
        }

        /// <summary>
        /// Reads through Get, as the parent list, HTTPS and input configuration reads below also
        /// do.
        /// </summary>
        public DeviceExternalReaders GetExternalReadersConfiguration(string deviceId)
        {
            var url = _EndPoint.GetUrlToExternalReaders( deviceId);
            return _Protocol.Get<DeviceExternalReaders>(url, _Credentials);
        }

        public IEnumerable<ScanListBLE> GetParentsForDevice(string deviceId)
        {
            var url = _EndPoint.GetUrlToParentsForDevice( deviceId);
            return _Protocol.Get<IEnumerable<ScanListBLE>>( url, _Credentials);
        }

        /// <summary>
        /// Posts the configuration and returns the SoltedorBoxKeys the box replies with.
        /// </summary>
        public SoltedorBoxKeys Instantiate(SoltedorBoxConfig config)
        {
            var url = _EndPoint.GetUrlToInstantiate();
            return _Protocol.Set<SoltedorBoxConfig, SoltedorBoxKeys>( url, _Credentials , config);
        }

        public HttpsConfig GetHttpsConfig()
        {
            var url = _EndPoint.GetUrlToHttps();
            return _Protocol.Get<HttpsConfig>( url, _Credentials);
        }

        public Result SetHttpsConfig(HttpsConfig config)
        {
            var url = _EndPoint.GetUrlToHttps();
            return _Protocol.Set<HttpsConfig, Result>( url, _Credentials, config);
        }

        /// <summary>
        /// Input configuration is written and read on one shared URL.
        /// </summary>
        public Result SetInputConfiguration(string deviceId,  InputConfig config)
        {
            var url = _EndPoint.GetUrlToInputConfig( deviceId);
            return _Protocol.Set<InputConfig, Result>( url, _Credentials, config);
        }

        public InputConfig GetInputConfiguration(string deviceId)
        {
            var url = _EndPoint.GetUrlToInputConfig( deviceId);
            return _Protocol.Get<InputConfig>(url, _Credentials);
        }

    }
}
