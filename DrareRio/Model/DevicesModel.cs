/*
 * Holds the device list built from the bridge's raw Device records, wrapping each record in a
 * typed entity, and offers typed and filtered views of that list. BuildDeviceList replaces the
 * whole list, recomputes FilteredDeviceList through DevicesFilterManager and raises
 * OnDevicesUpdated. UpdateDeviceInfo refreshes one existing entity in place and raises
 * OnDeviceUpdated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GarmeBex;
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Events;
using DrareRio.Manager;
using Seal.Logging;

namespace DrareRio.Model {
  public class DevicesModel {
    public event EventHandler<DeviceArgs> OnDeviceUpdated;
    public event EventHandler OnDevicesUpdated;

    private static DevicesModel _instance;
    public static DevicesModel Instance => _instance ??= new DevicesModel();

    private DevicesModel() {
      Devices = new List<DeviceEntity>();
      FilteredDeviceList = new List<DeviceEntity>();
    }

    public IEnumerable<DeviceEntity> Devices { get; private set; }

    /// <summary>
    /// A device is a root when it has no parent id or its parent id matches no device in the list.
    /// With A (no parent), B (parent A) and C (parent Z), the roots are A and C.
    /// </summary>
    public IEnumerable<DeviceEntity> RootDeviceList
      => Devices.Where(x => string.IsNullOrEmpty(x.ParentId) || !Devices.Any(y => y.Id == x.ParentId));

    public IEnumerable<DeviceEntity> FilteredDeviceList { get; private set; }

    /// <summary>
    /// Each typed list is a new query over Devices on every read, not a stored copy.
    /// </summary>
    public IEnumerable<RfnmEntity> RfnmList => Devices.Where(x => x.Type == DeviceEntity.Devicetype.RFNM).Cast<RfnmEntity>();
    public IEnumerable<RfnmEntity> RfnmV2List => Devices.Where(x => x.Type == DeviceEntity.Devicetype.RFNMV2).Cast<RfnmEntity>();
    public IEnumerable<AcmEntity> AcmList => Devices.Where(x => x.Type == DeviceEntity.Devicetype.ACM).Cast<AcmEntity>();
    public IEnumerable<AcmEntity> AcmV2List => Devices.Where(x => x.Type == DeviceEntity.Devicetype.ACMV2).Cast<AcmEntity>();
    public IEnumerable<CylinderEntity> CylinderList => Devices.Where(x => x.Type == DeviceEntity.Devicetype.CYLINDER).Cast<CylinderEntity>();
    public IEnumerable<GuardianEntity> GuardianList => Devices.Where(x => x.Type == DeviceEntity.Devicetype.GUARDIAN).Cast<GuardianEntity>();

    public void BuildDeviceList(IEnumerable<Device> devices) {
      List<DeviceEntity> list = new List<DeviceEntity>();
      // A null input still replaces Devices with an empty list and raises OnDevicesUpdated.
      if (devices != null) {
        foreach (var device in devices.ToList()) {
          // An ACMv2 that reports no access mode is relabelled RFNetManagerV2 before it is
          // classified, which changes the caller's Device object.
          if (device.Product == "ACMv2") {
            if (device.State?.AccessMode == null) {
              device.Product = "RFNetManagerV2";
            }
          }

          // The checks run in this order and the first match wins. Several flags share one entity
          // type: cylinder, cylinder v2 and Loq all become CylinderEntity, and anything unmatched
          // becomes UnknownEntity.
          if (device.IsRfnm) {
            list.Add(new RfnmEntity(device));
          }

          else if (device.IsCylinder) {
            list.Add(new CylinderEntity(device));
          }

          else if (device.IsAcm) {
            list.Add(new AcmEntity(device));
          }

          else if (device.IsGuardian) {
            list.Add(new GuardianEntity(device));
          }

          else if (device.IsCylinderV2) {
            list.Add(new CylinderEntity(device));
          }

          else if (device.IsGuard) {
            list.Add(new GuardianEntity(device));
          }
          else if (device.IsLoq) {
            list.Add(new CylinderEntity(device));
          }

          else {
            list.Add(new UnknownEntity(device));
          }
        }
      }

      Devices = list;
      // ToList takes a snapshot, so the filtered list changes only on the next build or
      // ApplyFilter.
      FilteredDeviceList = Devices.Where(DevicesFilterManager.Instance.FilterDataType).ToList();

      if (OnDevicesUpdated != null) {
        OnDevicesUpdated.Invoke(this, EventArgs.Empty);
      }
    }

    public void ApplyFilter() {
      FilteredDeviceList = Devices.Where(DevicesFilterManager.Instance.FilterDataType).ToList();
      if (OnDevicesUpdated != null) {
        OnDevicesUpdated.Invoke(this, EventArgs.Empty);
      }
    }

    public void UpdateDeviceInfo(Device device) {
      if (device == null) return;

      // SingleOrDefault throws if two devices share the same Id.
      var deviceToUpdate = Devices.SingleOrDefault(x => x.Id == device.Id);

      if (deviceToUpdate == null) return;

      // The entity is updated in place, so Devices and FilteredDeviceList both show the change
      // without a rebuild.
      deviceToUpdate.RefreshDevice(device);

      if (OnDeviceUpdated != null) {
        // The event carries the raw Device, not the entity.
        OnDeviceUpdated.Invoke(this, new DeviceArgs(device));
      }
    }

    /// <summary>
    /// Resets Devices but leaves FilteredDeviceList as it was.
    /// </summary>
    public void Init() {
      Devices = new List<DeviceEntity>();
    }

    public void RemoveDevices() {
      Devices = null;
    }
  }
}
