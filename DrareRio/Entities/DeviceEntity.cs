/*
 * Wraps a raw Device record in an entity with typed fields for display. RefreshDevice is run by
 * the constructor and can be called again later. It copies the record's fields, parses its product
 * type and power strings into enums, and maps its product name to a Devicetype. Parent and display
 * names come from DoorsManager, and the event list is filtered from EventsManager each time it is
 * read. Derived entities extend RefreshDevice.
 */
namespace DrareRio.Entities
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Linq;
    using GarmeBex.Entities;
    using DrareRio.ViewModel;
    using Manager;

    public abstract class DeviceEntity : IDevice
    {
        public const double DeviceOssMinVersion = 3.5;

        public const double DevicePackidMinVersion = 3.7;

        /// <summary>
        /// Matches "61" or "65", a dot, then exactly eight hex digits with nothing around them, so
        /// "61.0A1B2C3D" matches and "61.0A1B2C3" does not.
        /// </summary>
        public const string EXTERNAL_READER_REGEX = @"^(61|65)\.[0-9a-fA-F]{8}$";

        public static class AccessModes
        {
            public const string Normal = "Normal";
            public const string PermanentlyOpen = "PermanentOpening";
            public const string PermanentlyClose = "PermanentClosing";
            public const string TemporaryRelease = "TemporaryRelease";
        }

        public enum Devicetype
        {
            UNKNOWN,
            RFNM,
            ACM,
            CYLINDER,
            GUARDIAN,
            PROV2,
            GUARD,
            LOQ,
            RFNMV2,
            ACMV2,
        }

        public enum NetworkType
        {
            UNKNOWN,
            ACCESS,
            NETWORK
        }

        /// <summary>
        /// Set by RefreshDevice through a case-insensitive parse of the record's ProductType
        /// string; it falls back to UNKNOWN when that string is null or unrecognised.
        /// </summary>
        public NetworkType ProductType;

        public enum PowerType
        {
            UNKNOWN,
            MAINS,
            BATTERY
        }

        /// <summary>
        /// Filled the same way as ProductType, from the record's ProductPower string.
        /// </summary>
        public PowerType ProductPower;

        /// <summary>
        /// Calls the virtual RefreshDevice, so a derived override runs before the derived
        /// constructor body; overrides must not rely on fields that constructor sets.
        /// </summary>
        protected DeviceEntity(Device element)
        {
            this.RefreshDevice(element);
        }

        /// <summary>
        /// Rebuilds every field from the given record, so calling it again with a newer Device
        /// replaces the whole snapshot.
        /// </summary>
        public virtual void RefreshDevice(Device element)
        {
            if (element == null)
            {
                throw new ArgumentNullException("element");
            }

            // Workaround to set ACMv2 as RFNMv2 if AccessMode is null, or an invalid ACM
            if (element.Product == "ACMv2")
            {
                // Changes Product on the caller's Device object itself, so the switch below maps
                // an ACMv2 without an access mode to RFNMV2.
                if (element.State?.AccessMode == null)
                {
                    element.Product = "RFNetManagerV2";
                }
            }

            this.Data = element;
            this.Id = element.Id;
            // Enum.TryParse also accepts numeric text, so "2" becomes NETWORK, while "access"
            // becomes ACCESS because case is ignored.
            if (!Enum.TryParse(element.ProductType, true, out this.ProductType))
            {
                this.ProductType = NetworkType.UNKNOWN;
            }

            if (!Enum.TryParse(element.ProductPower, true, out this.ProductPower))
            {
                this.ProductPower = PowerType.UNKNOWN;
            }

            this.ParentId = element.ParentId;
            // Looked up once per refresh, unlike Name, which asks DoorsManager on every read.
            this.ParentName = DoorsManager.Instance.GetName(this.ParentId);
            this.StoredLastActivity = element.StoredLastActivity;
            this.Details = element.Details;
            this.State = element.State;
            this.Status = this.State != null ? this.State.Status : string.Empty;
            // Matching is exact and case-sensitive, so "acm" falls to UNKNOWN.
            switch (element.Product)
            {
                case "ACM":
                    this.Type = Devicetype.ACM;
                    break;
                case "ENIQCylinder":
                    this.Type = Devicetype.CYLINDER;
                    break;
                case "ENIQGuardian":
                    this.Type = Devicetype.GUARDIAN;
                    break;
                case "RFNetManager":
                    this.Type = Devicetype.RFNM;
                    break;
                case "ENIQPro":
                    this.Type = Devicetype.PROV2;
                    break;
                case "ENIQGuard":
                    this.Type = Devicetype.GUARD;
                    break;
                case "ENIQLoq":
                    this.Type = Devicetype.LOQ;
                    break;
                case "RFNetManagerV2":
                    this.Type = Devicetype.RFNMV2;
                    break;
                case "ACMv2":
                    this.Type = Devicetype.ACMV2;
                    break;
                default:
                    this.Type = Devicetype.UNKNOWN;
                    break;
            }
        }

        /// <summary>
        /// Takes the same Product keys as RefreshDevice's switch and returns "Unknown" for anything
        /// else, including null.
        /// </summary>
        public static string MapToOfficialNaming(string name)
        {
            switch (name)
            {
                case "ENIQCylinder":
                    return "ENiQ Pro V1";
                case "ENIQPro":
                    return "ENiQ Pro V2";
                case "ENIQLoq":
                    return "ENiQ LoQ";
                case "RFNetManager":
                    return "ENiQ RFNM V1";
                case "RFNetManagerV2":
                    return "ENiQ RFNM V2";
                case "ACM":
                    return "ENiQ ACM V1";
                case "ACMv2":
                    return "ENiQ ACM V2";
                case "ENIQGuardian":
                    return "ENiQ Guardian";
                case "ENIQGuard":
                    return "ENiQ Guard";
                default:
                    return "Unknown";
            }
        }

        public Device Data { get; protected set; }

        /// <summary>
        /// Filters the manager's current events lazily on each enumeration, so results follow later
        /// changes to AllEvents.
        /// </summary>
        public IEnumerable<EventViewModel> ListOfEvents
        {
            get { return EventsManager.Instance.AllEvents.Where(x => x.Device == this.Id); }
        }

        public string Id { get; protected set; }

        public string Name
        {
            get
            {
                // Falls back to TpsName when DoorsManager has no name; the result is null when
                // both are missing.
                return DoorsManager.Instance.GetName(this.Id) ?? this.TpsName;
            }
        }

        public string StoredLastActivity { get; protected set; }

        public string ParentId { get; protected set; }

        public string ParentName { get; protected set; }

        public DeviceDetails Details { get; protected set; }

        public DeviceState State { get; protected set; }

        public string Status { get; protected set; }

        public Devicetype Type { get; private set; }

        public string Battery
        {
            // Data is never null after construction, because RefreshDevice rejects a null record.
            get { return this.Data.BatteryLevel; }
        }

        /// <summary>
        /// Empty string when there is no state; it can still be null when the state has no access
        /// mode.
        /// </summary>
        public string AccessMode
        {
            get
            {
                if (this.Data.State == null)
                {
                    return string.Empty;
                }

                return this.Data.State.AccessMode;
            }
        }

        public string TpsName { get { return this.Data?.CustomData?.TpsName; } }

        public DeviceConfiguration Config { get; set; }

        /// <summary>
        /// The comparison is exact, so "Online" counts as offline.
        /// </summary>
        public bool IsOnline { get { return this.Data?.OperatingMode == "online"; } }

        /// <summary>
        /// A null State gives true, because null differs from each of the three listed statuses.
        /// </summary>
        public bool IsCoupled { get { return this.State?.Status != "new" && this.State?.Status != "coupling" && this.State?.Status != "decoupling"; } }

        public float FirmwareVersion
        {
            get
            {
                // A missing version yields 0; a present value such as "3.7" parses as 3.7
                // regardless of the machine's culture, and non-numeric text throws.
                if (this.Details?.FirmwareData?.FirmwareVersion == null)
                {
                    return 0;
                }

                return float.Parse(this.Details?.FirmwareData?.FirmwareVersion, CultureInfo.InvariantCulture);
            }
        }
    }
}
