using System.Collections.Generic;

namespace GarmeBex.Entities
{
  /// <summary>
  /// Outcome of an import plus the devices whose configuration must be updated.
  /// </summary>
  public class ResultImport
  {
    public bool Result { get; set; }

    public string ResultMessage { get; set; }

    /// <summary>
    /// List of device Ids with the corresponding OSS configuration of all imported API items (Devices, Doors, Zones)
    /// </summary>
    public IEnumerable<DeviceDataToUpdate> SerialToUpdateOssConfigList { get; set; }
  }

  public class DeviceDataToUpdate
  {
    public string DeviceId { get; set; }

    public string OssConfig { get; set; }

    /// <summary>
    /// When true the entry marks a device to drop rather than update.
    /// </summary>
    public bool Remove { get; set; }
  }
}
