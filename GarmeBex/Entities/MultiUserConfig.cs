/*
 * Multi-user settings: classic start sector, week schedule, reopening timeout and blinking time.
 * Id is kept out of the JSON. The ints that are 0 are dropped when serialized with
 * DefaultValueHandling.Ignore.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class MultiUserConfig
  {
    [JsonIgnore]
    public string Id { get; set; }

    [JsonProperty("classic-start-sector")]
    public int ClassicStartSector { get; set; }

    [JsonProperty("week-schedule")]
    public int WeekSchedule { get; set; }

    [JsonProperty("timeout-reopening")]
    public int TimeoutReopening { get; set; }

    [JsonProperty("blinking-time")]
    public int BlinkingTime { get; set; }
  }
}
