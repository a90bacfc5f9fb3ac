/*
 * Declares Newtonsoft.Json data classes that mirror JSON payloads, each property bound to a
 * hyphenated key by JsonProperty. Date values travel as strings. Several classes keep a raw string
 * member for the JSON and expose a JsonIgnore DateTime property over it, which reads through
 * ParseHelpers.ParseGarmeBexDateTime and writes a fixed "yyyy-MM-ddTHH:mm:ssZ" text. DaySchedule
 * holds its time spans twice, as a typed list for callers and as a nested string array for JSON,
 * and its two internal Prepare methods copy between them around each (de)serialization. Device
 * composes the state, details and configuration objects and classifies hardware by its product
 * string.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Globalization;
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
    /// <summary>
    /// Each value is kept as the string received; nothing here parses or checks it.
    /// </summary>
    public class DeviceDetailsAliveData
    {
        [JsonProperty("bootloader-crc")]
        public string BootloaderCrc { get; set; }

        [JsonProperty("device-parameter")]
        public string DeviceParameter { get; set; }

        [JsonProperty("database-revision")]
        public string DatabaseRevision { get; set; }
    }

    /// <summary>
    /// Pairs a bundle string with its password, both opaque strings bound to "soltedor-bundle" and
    /// "pass".
    /// </summary>
    public class SoltedorBoxBackup
    {
        [JsonProperty("pass")]
        public string Password { get; set; }

        [JsonProperty("soltedor-bundle")]
        public string Bundle { get; set; }
    }

    /// <summary>
    /// Summer and Winter are public fields rather than properties, but JsonProperty still binds
    /// them.
    /// </summary>
    public class SoltedorBoxDST
    {
        [JsonProperty("local-offset")]
        public string LocalOffset { get; set; }

        [JsonProperty("summer-delta")]
        public string SummerDelta { get; set; }

        [JsonProperty("summer")]
        public string[] Summer;

        [JsonProperty("winter")]
        public string[] Winter;

        /// <summary>
        /// These defaults make a new object serialize "0" offsets and empty arrays instead of
        /// nulls. Newtonsoft runs this constructor before filling properties, so keys missing from
        /// the JSON keep these values.
        /// </summary>
        public SoltedorBoxDST()
        {
            LocalOffset = "0";
            SummerDelta = "0";
            Summer = new string[] {};
            Winter = new string[] { };
        }
    }

    public class SoltedorBoxDatetime
    {
        /// <summary>
        /// Newtonsoft still reads and writes this private property because of the attribute;
        /// callers reach it only through Datetime.
        /// </summary>
        [JsonProperty("datetime")]
        private string DatetimeRaw { get; set; }

        [JsonIgnore]
        public DateTime Datetime
        {
            get
            {
                // A null, empty or all-zero raw string comes back as default(DateTime) instead of
                // throwing; other unparseable text throws FormatException.
                return ParseHelpers.ParseGarmeBexDateTime(DatetimeRaw);
            }
            set
            {
                // The value is formatted unchanged with a literal Z appended, so it should already
                // be UTC. Fractional seconds are dropped, so 10:15:30.900 is stored as 10:15:30.
                DatetimeRaw = value.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            }
        }
    }

    public class SoltedorBoxInfo
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("serial-number")]
        public string SerialNumber { get; set; }

        [JsonProperty("api-version")]
        public string ApiVersion { get; set; }

        [JsonProperty("software-version")]
        public string SoftwareVersion { get; set; }

        [JsonProperty("system-version")]
        public string SystemVersion { get; set; }

        [JsonProperty("uptime")]
        public string Uptime { get; set; }

        /// <summary>
        /// Same private raw-string pattern as SoltedorBoxDatetime; the typed Datetime below is the
        /// public view.
        /// </summary>
        [JsonProperty("datetime")]
        private string DatetimeRaw { get; set; }

        /// <summary>
        /// Bound to the key exactly as spelled here, in a different style from the hyphenated keys
        /// around it.
        /// </summary>
        [JsonProperty("NeedChangePassword")]
        public string NeedChangePassword { get; set; }

        /// <summary>
        /// Works the same way as SoltedorBoxDatetime.Datetime: reads parse DatetimeRaw, and writes
        /// replace it with the fixed format.
        /// </summary>
        [JsonIgnore]
        public DateTime Datetime
        {
            get
            {
                return ParseHelpers.ParseGarmeBexDateTime(DatetimeRaw);
            }
            set
            {
                DatetimeRaw = value.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// Unlike the string members above, these counters and flags are value types, so a missing
        /// key leaves 0 or false rather than null.
        /// </summary>
        [JsonProperty("heartbeat-interval")]
        public int HeartbeatInterval { get; set; }

        [JsonProperty("ethernet-address")]
        public string EthernetAddress { get; set; }

        [JsonProperty("offline-message-inbox-count")]
        public int OfflineMessageInboxCount { get; set; }

        [JsonProperty("offline-message-outbox-count")]
        public int OfflineMessageOutboxCount { get; set; }

        [JsonProperty("offline-message-outbox-counter")]
        public int OfflineMessageOutboxCounter { get; set; }

        [JsonProperty("offline-message-outbox-being-filled")]
        public bool OfflineMessageOutboxBeingFilled { get; set; }

        [JsonProperty("upgrading")]
        public bool Upgrading { get; set; }

        [JsonProperty("is-virtual")]
        public bool IsVirtual { get; set; }
    }

    /// <summary>
    /// The three card values are plain strings with no parsing.
    /// </summary>
    public class SpecialCard
    {
        [JsonProperty("master-card")]
        public string Master_card { get; set; }

        [JsonProperty("online-card")]
        public string Online_card { get; set; }

        [JsonProperty("battery-card")]
        public string Battery_card { get; set; }
    }

    /// <summary>
    /// Has exactly two fixed slots, so there is no place for a third template.
    /// </summary>
    public class Template
    {
        [JsonProperty("template-1")]
        public TemplateDetails Template1 { get; set; }

        [JsonProperty("template-2")]
        public TemplateDetails Template2 { get; set; }
    }

    public class TemplateDetails
    {
        [JsonProperty("lkl")]
        public string LKL { get; set; }

        [JsonProperty("tof")]
        public string TOF { get; set; }

        [JsonProperty("pfx")]
        public string PFX { get; set; }

        [JsonProperty("loc")]
        public string LOC { get; set; }

        [JsonProperty("aut")]
        public string AUT { get; set; }
    }

    /// <summary>
    /// Carries the templates as one string, with no structure parsed here.
    /// </summary>
    public class TemplateRAW
    {
        [JsonProperty("templates")]
        public string Templates { get; set; }
    }

    public class UserState
    {
        [JsonProperty("active")]
        public bool Active { get; set; }
    }

    public class UserPassword
    {
        [JsonProperty("password")]
        public string Password { get; set; }
    }

    /// <summary>
    /// Has no JSON attributes. DaySchedule builds these from its string arrays and flattens them
    /// back into them, so From and To stay as text and are never parsed here.
    /// </summary>
    public class TimeInterval
    {
        public string From { get; set; }

        public string To { get; set; }
    }

    /// <summary>
    /// Referenced from Event.AccessEventData; both values stay strings.
    /// </summary>
    public class AccesEventData
    {
        [JsonProperty("tag-id")]
        public string TagId { get; set; }

        [JsonProperty("reader")]
        public string Reader { get; set; }
    }

    /// <summary>
    /// A success flag plus an error-reason string.
    /// </summary>
    public class Result
    {
        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("error-reason")]
        public string ErrorReason { get; set; }
    }

    /// <summary>
    /// All values are strings, including the sequence-loss fields; FirstBeforeLoss binds to the key
    /// "first-before-loss-id".
    /// </summary>
    public class SystemEventData
    {
        [JsonProperty("device")]
        public string Device { get; set; }

        [JsonProperty("host")]
        public string Host { get; set; }

        [JsonProperty("user")]
        public string User { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }

        [JsonProperty("sequence-loss")]
        public string SequenceLoss { get; set; }

        [JsonProperty("last-before-loss")]
        public string LastBeforeLoss { get; set; }

        [JsonProperty("first-before-loss-id")]
        public string FirstBeforeLoss { get; set; }
    }

    /// <summary>
    /// Only the nested data objects present in the JSON are non-null, and ToString checks each one
    /// before use.
    /// </summary>
    public class Event
    {
        [JsonProperty("device")]
        public string Device { get; set; }

        /// <summary>
        /// Unsigned types, so Sequence and Id cannot hold negative values.
        /// </summary>
        [JsonProperty("sequence")]
        public uint Sequence { get; set; }

        [JsonProperty("id")]
        public ulong Id { get; set; }

        /// <summary>
        /// Kept as the raw gateway string; convert with ParseGarmeBexDateTime when a DateTime is
        /// needed.
        /// </summary>
        [JsonProperty("when")]
        public string When { get; set; }

        [JsonProperty("code")]
        public uint Code { get; set; }

        [JsonProperty("what")]
        public string What { get; set; }

        [JsonProperty("access-event-data")]
        public AccesEventData AccessEventData { get; set; }

        [JsonProperty("system-event-data")]
        public SystemEventData SystemEventData { get; set; }

        [JsonProperty("raw-data")]
        public string RawData { get; set; }

        [JsonProperty("rf-event-data")]
        public RFLinkDetails RFLinkDetails { get; set; }

        /// <summary>
        /// The placeholders are out of argument order: {2} is What, {1} is Code, {3} is Device and
        /// {0} is When. What = "x", Code = 5 and Device = "d1" therefore give "Event x code=5,
        /// device=d1, when=…". From the nested objects, only the access TagId is printed; the other
        /// two are merely flagged as present.
        /// </summary>
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();
            builder.AppendFormat(CultureInfo.InvariantCulture, "Event {2} code={1}, device={3}, when={0}", When, Code, What, Device);

            if (AccessEventData != null)
            {
                builder.AppendFormat(CultureInfo.InvariantCulture, ", tagId={0}", AccessEventData.TagId);
            }
            if (SystemEventData != null)
            {
                builder.AppendFormat(CultureInfo.InvariantCulture, ", hasSystemEventData");
            }
            if (RFLinkDetails != null)
            {
                builder.AppendFormat(CultureInfo.InvariantCulture, ", hasRfLinkDetails");
            }

            return builder.ToString();
        }
    }

    public class TagPermission
    {
        /// <summary>
        /// DeviceId and Id are excluded from JSON, so after deserialization they stay at their
        /// defaults until code sets them.
        /// </summary>
        [JsonIgnore]
        public string DeviceId { get; set; }

        [JsonIgnore]
        public int Id { get; set; }

        [JsonProperty("tag-id")]
        public string TagId { get; set; }

        [JsonProperty("auth-mode")]
        public string AuthMode { get; set; }

        [JsonProperty("role")]
        public string Role { get; set; }

        /// <summary>
        /// The getter is public but the setter is private. JSON fills it through the attribute, and
        /// other code sets it only through From.
        /// </summary>
        [JsonProperty("from")]
        public string FromRaw { get; private set; }

        [JsonIgnore]
        public DateTime From
        {
            get
            {
                // A null or empty raw value maps to default(DateTime), which the setter turns back
                // into null, so an unset bound round-trips as null.
                return string.IsNullOrEmpty(FromRaw) ? new DateTime() : ParseHelpers.ParseGarmeBexDateTime(FromRaw);
            }
            set
            {
                // The same UTC assumption and whole-second truncation as in SoltedorBoxDatetime apply
                // here.
                FromRaw = value == new DateTime() ? null : value.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            }
        }

        [JsonProperty("to")]
        public string ToRaw { get; private set; }

        [JsonIgnore]
        public DateTime To
        {
            get
            {
                return string.IsNullOrEmpty(ToRaw) ? new DateTime() : ParseHelpers.ParseGarmeBexDateTime(ToRaw);
            }
            set
            {
                // default(DateTime) marks "no bound" and is stored as null; any other value is
                // formatted as the From setter does.
                ToRaw = value == new DateTime() ? null : value.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            }
        }

        [JsonProperty("week-schedule")]
        public int WeekSchedule { get; set; }
    }

    /// <summary>
    /// Id is excluded from JSON and is set only by code.
    /// </summary>
    public class DeviceConfiguration
    {
        [JsonIgnore]
        public string Id { get; set; }

        [JsonProperty("open-delay")]
        public int OpenDelay { get; set; }

        [JsonProperty("permanent-opening-week")]
        public int PermanentOpeningWeek { get; set; }

        [JsonProperty("permanent-closing-week")]
        public int PermanentClosingWeek { get; set; }

        [JsonProperty("oss-config")]
        public string OSSConfig { get; set; }

        [JsonProperty("reader-1-oss-config")]
        public string Reader1OSSConfig { get; set; }

        [JsonProperty("reader-2-oss-config")]
        public string Reader2OSSConfig { get; set; }

        [JsonProperty("reader-3-oss-config")]
        public string Reader3OSSConfig { get; set; }

        [JsonProperty("temporary-release-week")]
        public int TemporaryReleaseWeek { get; set; }

        [JsonProperty("temporary-release-delay")]
        public int TemporaryReleaseDelay { get; set; }

        [JsonProperty("rfnm-id")]
        public string RfnmId { get; set; }

        /// <summary>
        /// Newtonsoft calls this constructor before filling properties, so keys absent from the
        /// JSON keep these defaults: open delay 5, temporary release delay 20, and 0 for the three
        /// week values.
        /// </summary>
        public DeviceConfiguration()
        {
            OpenDelay = 5;
            TemporaryReleaseDelay = 20;
            PermanentOpeningWeek = 0;
            PermanentClosingWeek = 0;
            TemporaryReleaseWeek = 0;
        }
    }

    public class UserPermission
    {
        [JsonProperty("write")]
        public bool Write { get; set; }

        [JsonProperty("config")]
        public bool Config { get; set; }

        [JsonProperty("events")]
        public bool Events { get; set; }

        [JsonProperty("commands")]
        public bool Commands { get; set; }

        [JsonProperty("offline")]
        public bool Offline { get; set; }
    }

    /// <summary>
    /// Password is an ordinary JSON property here, so it is read and written along with the other
    /// fields.
    /// </summary>
    public class User
    {
        [JsonProperty("login")]
        public string Login { get; set; }

        [JsonProperty("password")]
        public string Password { get; set; }

        [JsonProperty("active")]
        public bool Active { get; set; }

        [JsonProperty("permissions")]
        public UserPermission Permissions { get; set; }
    }

    /// <summary>
    /// Id is excluded from JSON. Each weekday and each of the three holiday slots holds a plain
    /// int.
    /// </summary>
    public class WeekSchedule
    {
        [JsonIgnore]
        public int Id { get; set; }

        [JsonProperty("activation")]
        public string Activation { get; set; }

        [JsonProperty("mon")]
        public int Monday { get; set; }

        [JsonProperty("tue")]
        public int Tuesday { get; set; }

        [JsonProperty("wed")]
        public int Wednesday { get; set; }

        [JsonProperty("thu")]
        public int Thursday { get; set; }

        [JsonProperty("fri")]
        public int Friday { get; set; }

        [JsonProperty("sat")]
        public int Saturday { get; set; }

        [JsonProperty("sun")]
        public int Sunday { get; set; }

        [JsonProperty("holiday-1")]
        public int Holiday1 { get; set; }

        [JsonProperty("holiday-2")]
        public int Holiday2 { get; set; }

        [JsonProperty("holiday-3")]
        public int Holiday3 { get; set; }
    }

    /// <summary>
    /// The JSON side sees only _TimespansOn and the caller side only TimespansOn, so the Prepare
    /// methods below are the only link between them.
    /// </summary>
    public class DaySchedule
    {
        [JsonIgnore]
        public int Id { get; set; }

        [JsonProperty("activation")]
        public string Activation { get; set; }

        /// <summary>
        /// The private setter lets only the constructor and PrepareForJsonDeserialization install a
        /// new list; callers edit the list in place.
        /// </summary>
        [JsonIgnore]
        public List<TimeInterval> TimespansOn { get; private set; }

        /// <summary>
        /// Newtonsoft writes this private field because of the attribute. It falls out of step with
        /// TimespansOn whenever one changes without a Prepare call.
        /// </summary>
        [JsonProperty("timespans-on")]
        private string[][] _TimespansOn;

        /// <summary>
        /// Starts with an empty list so TimespansOn is never null, even before any JSON is read.
        /// </summary>
        public DaySchedule()
        {
            TimespansOn = new List<TimeInterval>();
        }

        #region Json serialization/deserialization helper functions
        /// <summary>
        /// Must run after deserialization, because Newtonsoft fills only _TimespansOn and leaves
        /// TimespansOn unchanged.
        /// </summary>
        internal void PrepareForJsonDeserialization()
        {
            if (_TimespansOn != null)
            {
                TimespansOn = new List<TimeInterval>();
                int counter = 0;
                for (int i = 0; i < _TimespansOn.Length; i++)
                {
                    // An inner array of n strings yields n-1 intervals from adjacent elements.
                    // [a,b] gives a-b, [a,b,c] gives a-b and b-c, and an array with one element or
                    // none gives no interval.
                    for (int j = 0; j < (_TimespansOn[i].Length - 1); j++)
                    {
                        var current = new TimeInterval();
                        current.From = _TimespansOn[i][j];
                        current.To = _TimespansOn[i][j + 1];
                        TimespansOn.Add(current);
                    }
                    counter++;
                }
            }
            else
            {
                // When the JSON has no array, the existing list is emptied in place rather than
                // replaced.
                TimespansOn.Clear();
            }
        }

        /// <summary>
        /// Must run before serialization so the JSON array reflects the current list.
        /// </summary>
        internal void PrepareForJsonSerialization()
        {
            // Spans are written only when the list is non-empty and Activation is exactly
            // "per-timespan" (ordinal, case-sensitive). Otherwise the array becomes null and any
            // intervals in the list are not written.
            if (TimespansOn.Count < 1 || string.CompareOrdinal(Activation, "per-timespan") != 0)
            {
                _TimespansOn = null;
            }
            else
            {
                int counter = 0;
                _TimespansOn = new string[TimespansOn.Count][];
                foreach (var timeSpan in TimespansOn)
                {
                    // Each interval becomes a two-element [From, To] array, which
                    // PrepareForJsonDeserialization reads back as exactly one interval.
                    _TimespansOn[counter] = new string[2];
                    _TimespansOn[counter][0] = timeSpan.From;
                    _TimespansOn[counter][1] = timeSpan.To;
                    counter++;
                }
            }
        }
        #endregion
    }

    public class Holiday
    {
        [JsonIgnore]
        public int Id { get; set; }

        /// <summary>
        /// Unlike TagPermission, both raw bounds are fully private, so From and To are the only
        /// access.
        /// </summary>
        [JsonProperty("from")]
        private string FromRaw { get; set; }

        [JsonIgnore]
        public DateTime From
        {
            get
            {
                return string.IsNullOrEmpty(FromRaw) ? new DateTime() : ParseHelpers.ParseGarmeBexDateTime(FromRaw);
            }
            set
            {
                FromRaw = value == new DateTime() ? null : value.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            }
        }

        [JsonProperty("to")]
        private string ToRaw { get; set; }

        [JsonIgnore]
        public DateTime To
        {
            get
            {
                return string.IsNullOrEmpty(ToRaw) ? new DateTime() : ParseHelpers.ParseGarmeBexDateTime(ToRaw);
            }
            set
            {
                ToRaw = value == new DateTime() ? null : value.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            }
        }

        [JsonProperty("class")]
        public string Class { get; set; }

        public override string ToString()
        {
            // Index {3} is Id, so the text starts with the Id; From and To print in the invariant
            // culture's default DateTime form.
            return String.Format(CultureInfo.InvariantCulture, "Holiday Id {3} from {0} to {1}, class {2}", From, To, Class, Id);
        }
    }

    public class Device
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("operating-mode")]
        public string OperatingMode { get; set; }

        [JsonProperty("parent-id")]
        public string ParentId { get; set; }

        [JsonProperty("product")]
        public string Product { get; set; }

        [JsonProperty("product-type")]
        public string ProductType { get; set; }

        [JsonProperty("product-power")]
        public string ProductPower { get; set; }

        [JsonProperty("stored-battery-level")]
        public string BatteryLevel { get; set; }

        [JsonProperty("stored-last-activity")]
        public string StoredLastActivity { get; set; }

        [JsonProperty("state")]
        public DeviceState State { get; set; }

        [JsonProperty("details")]
        public DeviceDetails Details { get; set; }

        [JsonProperty("custom-data")]
        public DeviceCustomData CustomData { get; set; }

        [JsonProperty("configuration")]
        public DeviceConfiguration Configuration { get; set; }

        [JsonProperty("external-readers")]
        public DeviceExternalReaders ExternalReaders { get; set; }

        public override string ToString()
        {
            return String.Format(CultureInfo.InvariantCulture, "Device {0}", Id);
        }

        /// <summary>
        /// Each check is an exact, case-sensitive comparison with Product; a null or unlisted
        /// Product makes every check false.
        /// </summary>
        public bool IsCylinder { get { return Product == "ENIQCylinder"; } }
        public bool IsGuardian { get { return Product == "ENIQGuardian"; } }
        public bool IsRfnm { get { return (Product == "RFNetManager" || Product == "RFNetManagerV2"); } }
        public bool IsAcm { get { return (Product == "ACM" || Product == "ACMv2"); } }
        public bool IsCylinderV2 { get { return (Product == "ENIQPro"); } }
        public bool IsGuard { get { return (Product == "ENIQGuard"); } }
        public bool IsLoq { get { return (Product == "ENIQLoq"); } }
        /// <summary>
        /// True exactly when IsCylinderV2, IsGuard or IsLoq is true; "ENIQCylinder" is not part of
        /// this set.
        /// </summary>
        public bool IsDeviceV2 { get { return (Product == "ENIQPro" || Product == "ENIQGuard" || Product == "ENIQLoq"); } }
    }

    public class DeviceDetails
    {
        [JsonProperty("network-addr")]
        public string NetworkAddress { get; set; }

        [JsonProperty("network-subnetmask")]
        public string NetworkMask { get; set; }

        [JsonProperty("network-gateway")]
        public string NetworkGateway { get; set; }

        /// <summary>
        /// Nullable, so a missing key stays null and can be told apart from an explicit false.
        /// </summary>
        [JsonProperty("disable-dhcp")]
        public bool? DisableDhcp { get; set; }

        [JsonProperty("network-port")]
        public string NetworkPort { get; set; }

        /// <summary>
        /// CommandAck, CommandSend and CommandPending bind to keys named unlike the properties, so
        /// trace them by the JSON key.
        /// </summary>
        [JsonProperty("write-acks-in-cptr")]
        public int CommandAck { get; set; }

        [JsonProperty("write-cmds-out-cptr")]
        public int CommandSend { get; set; }

        [JsonProperty("pending-updates")]
        public int CommandPending { get; set; }

        [JsonProperty("alive-data")]
        public DeviceDetailsAliveData AliveData { get; set; }

        [JsonProperty("firmware-data")]
        public DeviceDetailsFirmwareData FirmwareData { get; set; }

        [JsonProperty("production-data")]
        public DeviceDetailsProductionData ProductionData { get; set; }

        [JsonProperty("ble-quality")]
        public string BLEQuality { get; set; }

        [JsonProperty("ble-quality-percentage")]
        public string BLEQualityPercentage { get; set; }
    }

    public class DeviceState
    {
        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("last-activity")]
        public string LastActivityRaw { get; set; }

        /// <summary>
        /// Parsed from LastActivityRaw on every read with nothing cached, and read-only, so it
        /// always follows the raw string.
        /// </summary>
        public DateTime LastActivity
        {
            get
            {
                return ParseHelpers.ParseGarmeBexDateTime(LastActivityRaw);
            }
        }

        [JsonProperty("event-first")]
        public long EventFirst { get; set; }

        [JsonProperty("event-last")]
        public long EventLast { get; set; }

        [JsonProperty("access-mode")]
        public string AccessMode { get; set; }

        [JsonProperty("battery-level")]
        public string BatteryLevel { get; set; }

        [JsonProperty("rtc-ok")]
        public string RtcOk { get; set; }

        [JsonProperty("input-state")]
        public string InputState { get; set; }

        [JsonProperty("output-state")]
        public string OutputState { get; set; }

        [JsonProperty("emergency-exit-counter")]
        public string EmergencyExitCounter { get; set; }
    }

    public static class ParseHelpers
    {
        /// <summary>
        /// An extension method on string. Null, empty and the all-zero text return
        /// default(DateTime) instead of throwing, and Z-suffixed input parses with Kind Utc.
        /// </summary>
        public static DateTime ParseGarmeBexDateTime(this string input)
        {
            if (string.IsNullOrEmpty(input) || string.CompareOrdinal(input, "0000-00-00T00:00:00Z") == 0)
            {
                return new DateTime();
            }

            //Without the DateTimeStyles, the datetime is not considered to be an UTC date/time.
            //AdjustToUniversal forces parsing in universal time (because of the Z after hh:mm:ss)
            return DateTime.Parse(input, CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal);
        }

        /// <summary>
        /// Null or empty input gives TimeSpan.Zero. Otherwise the text goes through
        /// invariant-culture TimeSpan.Parse, so "08:30" becomes 8 hours 30 minutes and malformed
        /// text throws FormatException.
        /// </summary>
        internal static TimeSpan ParseGarmeBexTimeSpan(this string input)
        {
            if (string.IsNullOrEmpty(input))
            {
                return new TimeSpan();
            }

            return TimeSpan.Parse(input, CultureInfo.InvariantCulture);
        }
    }

}
