/*
 * Describes one door: site and door ids, groups, opening delays, texts, configuration and
 * manufacturer data. The constructor fills non-null defaults. OssId joins SiteId and DoorId into
 * one key that is not serialized.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Globalization;

namespace GarmeBex.Entities
{
  public class OSSDoor
  {
    /// <summary>
    /// DoorGroups starts as an empty list, so callers can enumerate it without a null check. The
    /// delays start as the strings "5" and "10" from the constants below.
    /// </summary>
    public OSSDoor()
    {
      this.DoorGroups = new List<string>();
      this.DefaultOpenDelay = DEFAULT_OPENING_TIME;
      this.ExtendedOpenDelay = DEFAULT_EXTENDED_OPENING_TIME;
    }

    [JsonProperty("site-id")]
    public string SiteId { get; set; }

    [JsonProperty("door-id")]
    public string DoorId { get; set; }

    [JsonProperty("door-groups")]
    public IEnumerable<string> DoorGroups { get; set; }

    [JsonProperty("default-open-delay")]
    public string DefaultOpenDelay { get; set; }

    [JsonProperty("extended-open-delay")]
    public string ExtendedOpenDelay { get; set; }

    [JsonProperty("name")]
    public string Name { get; set; }

    [JsonProperty("description")]
    public string Description { get; set; }

    [JsonProperty("configuration")]
    public string Configuration { get; set; }

    [JsonProperty("manufacturerData")]
    public ManufacturerData ManufacturerData { get; set; }

    /// <summary>
    /// Built on each read. For example, SiteId "12" and DoorId "3" give "12.3". A null SiteId gives
    /// ".3", since string.Format writes null as empty.
    /// </summary>
    [JsonIgnore]
    public string OssId 
    {
      get
      {
        return string.Format(CultureInfo.InvariantCulture, "{0}.{1}", SiteId, DoorId);
      }
    }

    /// <summary>
    /// DeviceId and BodyNumber carry no JsonProperty and serialize as DeviceId and BodyNumber.
    /// </summary>
    public string DeviceId { get; set; }
    
    public string BodyNumber { get; set; }

    /// <summary>
    /// Kept as strings because both delay properties are strings.
    /// </summary>
    public const string DEFAULT_OPENING_TIME = "5";

    public const string DEFAULT_EXTENDED_OPENING_TIME = "10";
  }
}
