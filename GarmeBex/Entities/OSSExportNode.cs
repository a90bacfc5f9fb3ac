/*
 * Flat record of one exported node: serial, OSS configuration text, battery, name, last activity
 * time, device state and body number.
 */
using System;

namespace GarmeBex.Entities
{
  public class OssExportNode
  {
    public string Serial { get; set; }

    public string OssCfg { get; set; }

    public string Battery { get; set; }

    public string Name { get; set; }

    public DateTime LastActivity { get; set; }

    public DeviceState DeviceOfState { get; set; }

    public string BodyNumber { get; set; }
  }
}
