/*
 * NTP settings: a forced sync flag, the client on or off, and up to three server names. Under
 * DefaultValueHandling.Ignore, false flags and null servers are omitted.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class SoltedorBoxNTP
  {
    [JsonProperty("force-ntp-sync")]
    public bool ForceNTPSync { get; set; }

    [JsonProperty("ntp-client")]
    public bool NTPClient { get; set; }

    [JsonProperty("ntp-server-1")]
    public string NTPServer1 { get; set; }

    [JsonProperty("ntp-server-2")]
    public string NTPServer2 { get; set; }

    [JsonProperty("ntp-server-3")]
    public string NTPServer3 { get; set; }
  }
}
