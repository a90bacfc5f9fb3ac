/*
 * Pairs a device id, JSON id, with an rfnm id, JSON rfnmid.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class SwitchOnlineDetails
  {
    [JsonProperty("id")]
    public string DeviceId { get; set; }

    [JsonProperty("rfnmid")]
    public string RfnmId { get; set; }
  }
}
