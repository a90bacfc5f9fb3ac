/*
 * Wraps an SDK Device, copying its state, details and configuration into bindable properties, with
 * IDevice exposing the read side. RefreshDevice must run before Name, IsOnline or IsCoupled are
 * read, because those getters dereference Data or State directly. Type and AccessMode branch on
 * the concrete subclass. Static helpers map raw type ids to display names and hold version
 * thresholds that DevicesModel compares against the bridge API version.
 */
using GarmeBex.Entities;
using DrareRio.Resources;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows.Documents;

namespace DrareRio.Entities
{
    /// <summary>
    /// Read-only view of a device entity; DeviceEntity implements every member.
    /// </summary>
    public interface IDevice
    {
        Device Data { get; }
        IEnumerable<ViewModel.EventViewModel> ListOfEvents { get; }
        string AccessMode { get; }
        string TpsName { get; }
        DeviceConfiguration Config { get; }
        bool IsOnline { get; }
        bool IsCoupled { get; }
        string Id { get; }
        string Name { get; }
        string StoredLastActivity { get; }
        string ParentId { get; }
        string ParentName { get; }
        DeviceDetails Details { get; }
        DeviceState State { get; }
        string Status { get; }
        DeviceEntity.Devicetype Type { get; }
        string Battery { get; }
    }
    /// <summary>
    /// Abstract base class; subclasses supply ToString and may extend RefreshDevice.
    /// </summary>
    public abstract class DeviceEntity : IDevice
    {
        #region Public properties
        /// <summary>
        /// Null until RefreshDevice stores the SDK object. ListOfEvents tolerates null here, while
        /// Name dereferences it.
        /// </summary>
        public Device Data { get; protected set; } = null;
        /// <summary>
        /// Rebuilt on every get. Each non-null entry of Data.Events becomes an EventViewModel
        /// around a new DEVICE_EVENT Event tagged with this device's Id, with Data as
        /// UpdatedDevice. A null Data or null Events gives an empty list.
        /// </summary>
        public IEnumerable<ViewModel.EventViewModel> ListOfEvents
        {
            get
            {
                List<ViewModel.EventViewModel> list = new List<ViewModel.EventViewModel>();
                if (Data != null && Data.Events != null)
                {
                    foreach (var item in Data.Events)
                    {
                        if (item == null)
                            continue;
                        else
                            list.Add(new ViewModel.EventViewModel(new Event()
                            {
                                DeviceId = Data.Id,
                                Type = Event.EventType.DEVICE_EVENT,
                                Data = item
                            })
                            {
                                UpdatedDevice = this.Data
                            });

                    }
                }
                return list;
            }
        }
        public string Id { get; protected set; } = "";
        public string Name { get { return this.Data.Name; } }
        public string StoredLastActivity { get; protected set; } = "";
        public string ParentId { get; protected set; } = "";
        public string ParentName { get; protected set; } = "";
        public DeviceDetails Details { get; protected set; } = null;
        public DeviceState State { get; protected set; } = null;
        public string Status { get; protected set; } = "";
        /// <summary>
        /// Tests the concrete subclass in the order shown. The TypeId fallback is reached only by
        /// some other subclass, and it is a case-sensitive search for lowercase "rfnm".
        /// </summary>
        public Devicetype Type
        {
            get
            {
                if (this is RfnmEntity)
                    return Devicetype.RFNM;
                else if (this is AcmEntity)
                    return Devicetype.ACM;
                else if (this is CylinderEntity)
                    return Devicetype.CYLINDER;
                else if (this is GuardianEntity)
                    return Devicetype.GUARDIAN;
                // the issue is that RfIdProv2 is rfnm and *_2, ACM is acm and *_2 so order by length of string 
                else if (this.Data.TypeId.IndexOf("rfnm") >= 0) // Old rfnm final case
                {
                    return Devicetype.RFNM;
                }
                else return Devicetype.UNKNOWN;
            }
        }

        /// <summary>
        /// Text of State.Battery, set by RefreshDevice; empty until then.
        /// </summary>
        public string Battery { get; private set; } = "";

        /// <summary>
        /// Each known subclass casts Details to its own detail type and converts that type's
        /// AccessMode; any other subclass reports AccessModes.Normal.
        /// </summary>
        public string AccessMode
        {
            get
            {
                if (this is RfnmEntity)
                {
                    var rfnmDetail = this.Details as RfIdProxv2Details;
                    return StateConverter.ConvertAccessMode(rfnmDetail.AccessMode);
                }
                else if (this is AcmEntity)
                {
                    var acmDetail = this.Details as AcmDetails;
                    return StateConverter.ConvertAccessMode(acmDetail.AccessMode);
                }
                else if (this is CylinderEntity)
                {
                    var cylinderDetails = this.Details as CylinderDetails;
                    return StateConverter.ConvertAccessMode(cylinderDetails.AccessMode);
                }
                else return AccessModes.Normal;
            }
        }

        /// <summary>
        /// String values for the access modes; Normal is the default that AccessMode returns.
        /// </summary>
        public static class AccessModes
        {
            public const string Normal = "Normal";
            public const string PermanentlyOpen = "PermanentOpening";
            public const string PermanentlyClose = "PermanentClosing";
            public const string TemporaryRelease = "TemporaryRelease";
        }

        /// <summary>
        /// Set from State.ParentName, so it always equals ParentName after a refresh.
        /// </summary>
        public string TpsName { get; private set; } = "";

        public DeviceConfiguration Config { get; set; }

        /// <summary>
        /// Reads State directly, so it throws before the first RefreshDevice.
        /// DevicesFilterManager's online and offline filters read it.
        /// </summary>
        public bool IsOnline
        {
            get
            {
                return (this.State.IsOnline);
            }
        }
        public bool IsCoupled
        {
            get
            {
                return (this.State.IsCoupled);
            }
        }

        /// <summary>
        /// Takes the leading number of the firmware text: "3.7.2-beta" matches "3.7" and gives 3.7,
        /// and "12" gives 12. A null State or Firmware, or text not starting with a digit, gives 0,
        /// because TryParse leaves version at 0.
        /// </summary>
        public float FirmwareVersion
        {
            get
            {
                var match = Regex.Match(Convert.ToString(this.State?.Firmware, CultureInfo.InvariantCulture) ?? "", @"^\d+(\.\d+)?");
                float.TryParse(match.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out float version);
                return version;
            }
        }
        #endregion

        #region Public methods

        /// <summary>
        /// Stores references to element's state, details and config, then copies the scalar fields
        /// out of State. Both element and element.State must be non-null.
        /// </summary>
        public virtual void RefreshDevice(Device element)
        {
            this.Data = element;
            this.State = element.State;
            this.Details = element.Details;
            this.Config = element.Config;

            this.Id = element.Id;
            this.Status = this.State.Status;
            this.StoredLastActivity = this.State.LastActivity;
            this.ParentId = this.State.ParentId;
            this.ParentName = this.State.ParentName;
            this.TpsName = this.State.ParentName;

            this.Battery = this.State.Battery.ToString();
        }
        /// <summary>
        /// Converti les noms des device de façon à les voir en anglais au lieu de version programmeur (acm_v2)
        /// </summary>
        /// <param name="name"> Nom à convertir </param>
        /// <returns></returns>
        public static string MapToOfficialNaming(string name)
        {
            // Compares the lowercase text produced by ToLower in the current culture, so "ACM_V2"
            // maps to "DICACM". A null name throws here.
            switch (name.ToLower())
            {
                case "acm":
                case "acm_v2":
                    return "DICACM";
                case "acm_v2_2":
                    return "DICACMv2";
                case "rfnm":
                case "rfnm_v2":
                    return "DICRFNM";
                case "cylinder":
                case "cylinder_v2":
                    return "DICCYLINDER";
                case "guardian":
                    return "Guardian";
                case "generic_device_cp":
                    return "DICCP";
                case "generic_device_la":
                    return "DICLA";
                case "generic_device_mla":
                    return "DICMLA";
                case "generic_device_rl":
                    return "DICRL";
                case "generic_device_iorack":
                    return "DICIORACK";
                case "raspberry_pi_3":
                    return "DICRASPI3";
                case "other":
                    // The only case resolved through localized resources rather than a fixed
                    // string.
                    return (string)StringResource.TryFindResource("Other");
                default:
                    break;
            }

            // Unmatched names come back unchanged, with their original casing, so "Foo_X" stays
            // "Foo_X".
            return name;
        }
        #endregion
        #region Public constants
        public const double DeviceOssMinVersion = 3.5;

        /// <summary>
        /// DevicesModel turns this value into text and looks for it in the bridge ApiVersion to
        /// choose the v2 RFNM and ACM lists.
        /// </summary>
        public const double DevicePackidMinVersion = 3.7;

        /// <summary>
        /// Matches "61." or "65." followed by exactly eight hex digits of either case, for example
        /// "65.00ab12CD". The anchors reject any extra characters.
        /// </summary>
        public const string EXTERNAL_READER_REGEX = @"^(61|65)\.[0-9a-fA-F]{8}$";
        #endregion
        #region Public enumerators
        // DO NOT CHANGE those two enum values, Test.StateConverter need them
        public NetworkType ProductType = NetworkType.UNKNOWN;
        public enum NetworkType
        {
            UNKNOWN,
            ACCESS,
            NETWORK,
        }

        public PowerType ProductPower = PowerType.UNKNOWN;
        public enum PowerType
        {
            UNKNOWN,
            MAINS,
            BATTERY,
        }

        /// <summary>
        /// Type only ever returns UNKNOWN, RFNM, ACM, CYLINDER or GUARDIAN; this class produces
        /// none of the other members.
        /// </summary>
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
            ACMV2
        }
        #endregion
    }
}
