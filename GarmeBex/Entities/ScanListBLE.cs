/*
 * One BLE scan entry: device id, RSSI signal and quality, all kept as strings.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class ScanListBLE
  {
    [JsonProperty("device-id")]
    public string Id { get; set; }

    [JsonProperty("signal-RSSI")]
    public string SignalRSSI { get; set; }

    [JsonProperty("quality")]
    public string Quality { get; set; }
  }
}
