/*
 * Holds device detail records: an RF link entry, production data and firmware data. Every value is
 * a string mapped to a hyphenated JSON name.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class RFLinkDetails
  {
    [JsonProperty("device")]
    public string Device { get; set; }

    /// <summary>
    /// The JSON name value maps to the property Quality.
    /// </summary>
    [JsonProperty("value")]
    public string Quality { get; set; }
  }

  /// <summary>
  /// Device production Data
  /// </summary>
  public class DeviceDetailsProductionData
  {
    /// <summary>
    /// Production fields stay strings, so production-date is neither parsed nor checked as a date.
    /// </summary>
    [JsonProperty("hardware-version")]
    public string HardwareVersion { get; set; }

    [JsonProperty("mechanics-version")]
    public string MechanicsVersion { get; set; }

    [JsonProperty("production-date")]
    public string ProductionDate { get; set; }

    [JsonProperty("production-number")]
    public string ProductionNumber { get; set; }

    [JsonProperty("production-variant")]
    public string ProductionVariant { get; set; }

    [JsonProperty("device-group")]
    public string DeviceGroup { get; set; }

    [JsonProperty("device-type")]
    public string DeviceType { get; set; }

    [JsonProperty("body-length-front")]
    public string BodyLengthFront { get; set; }

    [JsonProperty("body-length-back")]
    public string BodyLengthBack { get; set; }

    [JsonProperty("body-number")]
    public string BodyNumber { get; set; }
  }

  /// <summary>
  /// Get the Firmware Information
  /// </summary>
  public class DeviceDetailsFirmwareData
  {
    [JsonProperty("firmware-version")]
    public string FirmwareVersion { get; set; }

    /// <summary>
    /// The datetime fields are plain strings, so no parsing or time zone handling happens in this
    /// class.
    /// </summary>
    [JsonProperty("compilation-datetime")]
    public string CompilationDatetime { get; set; }

    [JsonProperty("svn-datetime")]
    public string SvnDatetime { get; set; }

    [JsonProperty("svn-revision")]
    public string SvnRevision { get; set; }

    [JsonProperty("svn-local-dirty")]
    public string SvnLocalDirty { get; set; }

    [JsonProperty("svn-revision-mix")]
    public string SvnRevisionMix { get; set; }

    /// <summary>
    /// The CRC is kept as text, so its number format depends entirely on the sender.
    /// </summary>
    [JsonProperty("application-crc")]
    public string ApplicationCrc { get; set; }
  }
}
