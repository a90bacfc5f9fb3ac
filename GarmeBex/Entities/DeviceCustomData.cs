/*
 * Holds a device's tps-name and an optional mute-buzzer flag. The constructor defaults the name to
 * an empty string. When serialized with DefaultValueHandling.Ignore, a null MuteBuzzer is left out
 * of the JSON.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class DeviceCustomData
  {
    public DeviceCustomData(string deviceName = "")
    {
      this.TpsName = deviceName;
    }

    [JsonProperty("tps-name")]
    public string TpsName { get; set; }

    [JsonProperty("mute-buzzer")]
    public bool? MuteBuzzer { get; set; }
  }
}
