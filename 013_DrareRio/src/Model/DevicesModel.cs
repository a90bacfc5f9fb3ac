/*
 * Singleton store of device entities built from SDK Device objects. BuildDeviceList replaces every
 * list and raises OnDevicesUpdated. UpdateDeviceInfo swaps one device in place, re-sorts, and
 * raises OnDeviceUpdated. RemoveDevices empties all lists. Each recognized device goes into a
 * master list and into one per-type list, with RFNM and ACM split into v1 and v2 lists by the
 * bridge ApiVersion. DevicesFilterManager.UpdateFilter calls ApplyFilter, which copies the
 * filtered list into the current list. Public getters hand out copies, so callers never hold the
 * model's own lists.
 */
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Events;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DrareRio.Model
{
    /// <summary>
    /// Devices model for app configuration data architecture.
    /// </summary>
    public class DevicesModel
    {
        /// <summary>
        /// Explicit static constructor, so the type is not beforefieldinit and instance is built on
        /// first access.
        /// </summary>
        static DevicesModel()
        {

        }

        private static readonly DevicesModel instance = new DevicesModel();

        public static DevicesModel Instance
        {
            get { return instance; }
        }

        private DevicesModel()
        {
        }

        #region Public Properties

        /// <summary>
        /// Enumerates a fresh copy of the master list through a lazy Concat. The copy is taken when
        /// this getter runs, not when the result is enumerated.
        /// </summary>
        public IEnumerable<DeviceEntity> Devices
        {
            get
            {
                if (RootDeviceList != null)
                {
                    IEnumerable<DeviceEntity> all = new List<DeviceEntity>();
                    all = all.Concat(RootDeviceList);
                    return all;
                }
                else
                {
                    return new List<DeviceEntity>();
                }
            }
        }



        /// <summary>
        /// Copies the master list on every get, so a caller can iterate while UpdateDeviceInfo
        /// removes and adds entries without a collection-modified exception.
        /// </summary>
        public IEnumerable<DeviceEntity> RootDeviceList
        {
            get
            {
                return new List<DeviceEntity>(_on_sdk_updated_list);
            }
        }

        /// <summary>
        /// Copy of the list that ApplyFilter publishes and that UpdateDeviceInfo keeps in step with
        /// the master list.
        /// </summary>
        public IEnumerable<DeviceEntity> FilteredDeviceList
        {
            get
            {
                return new List<DeviceEntity>(_filter_device_list);
            }
        }

        /// <summary>
        /// The per-type getters also return copies. Within one build, the v1 and v2 lists of a type
        /// never share a device.
        /// </summary>
        public IEnumerable<RfnmEntity> RfnmList
        {
            get
            {
                return new List<RfnmEntity>(_rfnm_list);
            }
        }

        public IEnumerable<RfnmEntity> RfnmV2List
        {
            get
            {
                return new List<RfnmEntity>(_rfnm_v2_list);
            }
        }

        public IEnumerable<AcmEntity> AcmList
        {
            get
            {
                return new List<AcmEntity>(_acm_list);
            }
        }

        public IEnumerable<AcmEntity> AcmV2List
        {
            get
            {
                return new List<AcmEntity>(_acm_v2_list);
            }
        }
        public IEnumerable<CylinderEntity> CylinderList
        {
            get
            {
                return new List<CylinderEntity>(_cylinder_list);
            }
        }

        public IEnumerable<GuardianEntity> GuardianList
        {
            get
            {
                return new List<GuardianEntity>(_guardian_list);
            }
        }


        #endregion

        #region Public Methods

        /// <summary>
        /// Rebuilds from scratch. For each device, the TypeId is tested case-insensitively for
        /// "rfnm", then "acm", then "cylinder_v2", then "guardian", and the first hit wins, so
        /// "RFNM_ACM" becomes an RFNM entity. A TypeId with none of these, such as plain
        /// "cylinder", is left out of every list.
        /// </summary>
        public void BuildDeviceList(IEnumerable<Device> devices)
        {
            // On clean les listes au début de chaque refresh
            _on_sdk_updated_list = new List<DeviceEntity>();
            _rfnm_list = new List<RfnmEntity>();
            _rfnm_v2_list = new List<RfnmEntity>();
            _acm_list = new List<AcmEntity>();
            _acm_v2_list = new List<AcmEntity>();
            _cylinder_list = new List<CylinderEntity>();
            _guardian_list = new List<GuardianEntity>();


            // On re-build les instances pour chaque device,
            // et on les stock dans les bonnes listes.
            foreach (Device sdk_device in devices)
            {
                // RFNM
                if (sdk_device.TypeId.Contains("rfnm", StringComparison.InvariantCultureIgnoreCase))
                {
                    // Each entity is refreshed before it is stored, so its getters have Data and
                    // State.
                    RfnmEntity instance = new RfnmEntity();
                    instance.RefreshDevice(sdk_device);
                    _on_sdk_updated_list.Add(instance);

                    // Goes to the v2 list when ApiVersion equals or contains the current-culture
                    // text of DevicePackidMinVersion, or when the bridge is virtual. Under a
                    // dot-decimal culture, "3.7.1" goes to the v2 list and "3.5" to the v1 list.
                    if (string.Equals(DomBridgeModel.Instance.ApiVersion, DeviceEntity.DevicePackidMinVersion.ToString()) ||
                        DomBridgeModel.Instance.ApiVersion.Contains(DeviceEntity.DevicePackidMinVersion.ToString()) ||
                        DomBridgeModel.Instance.IsVirtual)
                        _rfnm_v2_list.Add(instance);
                    else
                        _rfnm_list.Add(instance);
                }

                // ACM
                else if (sdk_device.TypeId.Contains("acm", StringComparison.InvariantCultureIgnoreCase))
                {
                    AcmEntity instance = new AcmEntity();
                    instance.RefreshDevice(sdk_device);
                    _on_sdk_updated_list.Add(instance);

                    // Same version rule as for RFNM.
                    if (string.Equals(DomBridgeModel.Instance.ApiVersion, DeviceEntity.DevicePackidMinVersion.ToString()) ||
                        DomBridgeModel.Instance.ApiVersion.Contains(DeviceEntity.DevicePackidMinVersion.ToString()) ||
                        DomBridgeModel.Instance.IsVirtual)
                        _acm_v2_list.Add(instance);
                    else
                        _acm_list.Add(instance);
                }

                // CYLINDER
                else if (sdk_device.TypeId.Contains("cylinder_v2", StringComparison.InvariantCultureIgnoreCase))
                {
                    // Cylinders and guardians each have a single list, with no version split.
                    CylinderEntity instance = new CylinderEntity();
                    instance.RefreshDevice(sdk_device);
                    _on_sdk_updated_list.Add(instance);
                    _cylinder_list.Add(instance);
                }

                // GUARDIAN
                else if (sdk_device.TypeId.Contains("guardian", StringComparison.InvariantCultureIgnoreCase))
                {
                    GuardianEntity instance = new GuardianEntity();
                    instance.RefreshDevice(sdk_device);
                    _on_sdk_updated_list.Add(instance);
                    _guardian_list.Add(instance);
                }
            }

            // _device_list now refers to the same List object as the master list, until
            // ApplyFilter replaces it with a copy. Until then, removing from one also removes from
            // the other.
            _device_list = _on_sdk_updated_list;
            //reset filter
            _filter_device_list = new List<DeviceEntity>(_on_sdk_updated_list);

            // Enfin on notifie à toute l'App que les devices sont à jour
            OnDevicesUpdated?.Invoke(this, new EventArgs());
        }

        public void ApplyFilter()
        {
            // Does no filtering itself; it publishes the current filtered list as a separate copy.
            _device_list = new List<DeviceEntity>(_filter_device_list);
        }

        /// <summary>
        /// Replaces the one device identified by Id. It removes the old entity from the master,
        /// filtered and current lists, adds a refreshed one to the master and filtered lists, and
        /// re-sorts both. It then rebuilds the per-type entry and raises OnDeviceUpdated once.
        /// Unlike BuildDeviceList, an unrecognized TypeId is kept as an RfnmEntity in the master
        /// and filtered lists, and no per-type list changes.
        /// </summary>
        public void UpdateDeviceInfo(Device device)
        {
            // On (re)créé le bon DeviceEntity suivant son type
            DeviceEntity instance;
            if (device.TypeId.Contains("rfnm", StringComparison.InvariantCultureIgnoreCase))
            {
                instance = new RfnmEntity();
            }
            else if (device.TypeId.Contains("acm", StringComparison.InvariantCultureIgnoreCase))
            {
                instance = new AcmEntity();
            }
            else if (device.TypeId.Contains("cylinder_v2", StringComparison.InvariantCultureIgnoreCase))
            {
                instance = new CylinderEntity();
            }
            else if (device.TypeId.Contains("guardian", StringComparison.InvariantCultureIgnoreCase))
            {
                instance = new GuardianEntity();
            }
            else
            {
                instance = new RfnmEntity();
            }

            // Each removal loop stops at the first matching Id, so only one entry per Id is
            // removed. Breaking right after Remove is needed, because continuing a foreach over a
            // modified list would throw.
            foreach (DeviceEntity sdk_dev in _on_sdk_updated_list)
            {
                if (sdk_dev.Id == device.Id)
                {
                    _on_sdk_updated_list.Remove(sdk_dev);
                    break;
                }
            }

            foreach (DeviceEntity sdk_dev in _filter_device_list)
            {
                if (sdk_dev.Id == device.Id)
                {
                    _filter_device_list.Remove(sdk_dev);
                    break;
                }
            }

            // The new entity is not added to _device_list; it appears there after the next
            // ApplyFilter.
            foreach (DeviceEntity cur_dev in _device_list)
            {
                if (cur_dev.Id == device.Id)
                {
                    _device_list.Remove(cur_dev);
                    break;
                }
            }

            instance.RefreshDevice(device);
            _on_sdk_updated_list.Add(instance);
            _filter_device_list.Add(instance);

            // First orders by the number formed from the digits in Id ("rfnm12" gives 12), then
            // stably by a key of 1 for Status "main" and 0 otherwise. Devices with Status "main"
            // therefore end up after the rest, each group still in numeric order, so Ids 2 (main)
            // and 5 come out as 5, 2. An Id with no digits, or with digits beyond int range, makes
            // int.Parse throw.
            _on_sdk_updated_list = _on_sdk_updated_list.OrderBy(
                elem => (int.Parse((new string(elem.Id.Where(char.IsDigit).ToArray())))))
                .OrderBy( //Main devices first 
                elem => (elem.Status == "main" ? 1 : 0)).ToList();

            // Same ordering for the filtered list. Both ToList calls create new lists, so the
            // master list no longer shares its object with _device_list.
            _filter_device_list = _filter_device_list.OrderBy(
                elem => (int.Parse((new string(elem.Id.Where(char.IsDigit).ToArray())))))
                .OrderBy( //Main devices first 
                elem => (elem.Status == "main" ? 1 : 0)).ToList();


            // The refreshed device is now in the master list, so this loop finds it. The per-type
            // lists receive a second, separately refreshed entity, not the one held in the master
            // list.
            foreach (DeviceEntity d in _on_sdk_updated_list)
            {
                if (d.Id == device.Id)
                {
                    RfnmEntity rfnm_instance;
                    AcmEntity acm_instance;
                    CylinderEntity cylinder_instance;
                    GuardianEntity guardian_instance;

                    // On (re)créé le bon DeviceEntity suivant son type
                    if (device.TypeId.Contains("rfnm", StringComparison.InvariantCultureIgnoreCase))
                    {
                        foreach (RfnmEntity dd_rfnm in _rfnm_list)
                        {
                            if (dd_rfnm.Id == device.Id)
                            {
                                _rfnm_list.Remove(dd_rfnm);
                                break;
                            }
                        }
                        foreach (RfnmEntity dd_rfnm_v2 in _rfnm_v2_list)
                        {
                            if (dd_rfnm_v2.Id == device.Id)
                            {
                                _rfnm_v2_list.Remove(dd_rfnm_v2);
                                break;
                            }
                        }

                        // The device is removed from both version lists first, so one whose
                        // version classification changed does not stay in the old list.
                        rfnm_instance = new RfnmEntity();
                        rfnm_instance.RefreshDevice(device);

                        if (string.Equals(DomBridgeModel.Instance.ApiVersion, DeviceEntity.DevicePackidMinVersion.ToString()) ||
                            DomBridgeModel.Instance.ApiVersion.Contains(DeviceEntity.DevicePackidMinVersion.ToString()) ||
                            DomBridgeModel.Instance.IsVirtual)
                            _rfnm_v2_list.Add(rfnm_instance);
                        else
                            _rfnm_list.Add(rfnm_instance);
                    }
                    else if (device.TypeId.Contains("acm", StringComparison.InvariantCultureIgnoreCase))
                    {
                        foreach (AcmEntity dd_acm in _acm_list)
                        {
                            if (dd_acm.Id == device.Id)
                            {
                                _acm_list.Remove(dd_acm);
                                break;
                            }
                        }

                        foreach (AcmEntity dd_acm_v2 in _acm_v2_list)
                        {
                            if (dd_acm_v2.Id == device.Id)
                            {
                                _acm_v2_list.Remove(dd_acm_v2);
                                break;
                            }
                        }

                        acm_instance = new AcmEntity();
                        acm_instance.RefreshDevice(device);

                        if (string.Equals(DomBridgeModel.Instance.ApiVersion, DeviceEntity.DevicePackidMinVersion.ToString()) ||
                            DomBridgeModel.Instance.ApiVersion.Contains(DeviceEntity.DevicePackidMinVersion.ToString()) ||
                            DomBridgeModel.Instance.IsVirtual)
                            _acm_v2_list.Add(acm_instance);
                        else
                            _acm_list.Add(acm_instance);
                    }
                    else if (device.TypeId.Contains("cylinder_v2", StringComparison.InvariantCultureIgnoreCase))
                    {
                        foreach (CylinderEntity dd_cylinder in _cylinder_list)
                        {
                            if (dd_cylinder.Id == device.Id)
                            {
                                _cylinder_list.Remove(dd_cylinder);
                                break;
                            }
                        }

                        cylinder_instance = new CylinderEntity();
                        cylinder_instance.RefreshDevice(device);

                        // Same remove-then-add pattern with no version split; the replacement is
                        // appended at the end of the list.
                        _cylinder_list.Add(cylinder_instance);
                    }
                    else if (device.TypeId.Contains("guardian", StringComparison.InvariantCultureIgnoreCase))
                    {
                        foreach (GuardianEntity dd_guardian in _guardian_list)
                        {
                            if (dd_guardian.Id == device.Id)
                            {
                                _guardian_list.Remove(dd_guardian);
                                break;
                            }
                        }

                        guardian_instance = new GuardianEntity();
                        guardian_instance.RefreshDevice(device);

                        _guardian_list.Add(guardian_instance);
                    }

                    // Raised with the raw SDK Device after the lists are consistent; it is raised
                    // even for an unrecognized TypeId.
                    OnDeviceUpdated?.Invoke(this, new DeviceArgs { Device = device });
                    break;
                }
            }
        }

        public void Init()
        {

        }

        /// <summary>
        /// Clears every list in place and raises no event.
        /// </summary>
        public void RemoveDevices()
        {
            _on_sdk_updated_list.Clear();
            _rfnm_list.Clear();
            _rfnm_v2_list.Clear();
            _acm_list.Clear();
            _acm_v2_list.Clear();
            _cylinder_list.Clear();
            _guardian_list.Clear();
            _device_list.Clear();
            _filter_device_list.Clear();
        }
        #endregion

        #region Private properties

        // A chaque update depuis le SDK, on stock dans cette liste
        private List<DeviceEntity> _on_sdk_updated_list = new List<DeviceEntity>();
        /// <summary>
        /// Per-type lists; RFNM and ACM have v1 and v2 variants, chosen by the bridge ApiVersion.
        /// </summary>
        private List<RfnmEntity> _rfnm_list = new List<RfnmEntity>();
        private List<RfnmEntity> _rfnm_v2_list = new List<RfnmEntity>();
        private List<AcmEntity> _acm_list = new List<AcmEntity>();
        private List<AcmEntity> _acm_v2_list = new List<AcmEntity>();
        private List<CylinderEntity> _cylinder_list = new List<CylinderEntity>();
        private List<GuardianEntity> _guardian_list = new List<GuardianEntity>();

        /// <summary>
        /// _device_list is the current list that ApplyFilter publishes; _filter_device_list is the
        /// filtered source it copies from.
        /// </summary>
        private List<DeviceEntity> _device_list = new List<DeviceEntity>();
        private List<DeviceEntity> _filter_device_list = new List<DeviceEntity>();
        #endregion

        #region Private delegates and events
        /// <summary>
        /// Raised once per UpdateDeviceInfo call that finds its device. OnDevicesUpdated is raised
        /// at the end of every BuildDeviceList.
        /// </summary>
        public event EventHandler<DeviceArgs> OnDeviceUpdated;
        public event EventHandler OnDevicesUpdated;
        #endregion
    }
}
