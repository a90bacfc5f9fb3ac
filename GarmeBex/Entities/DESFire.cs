/*
 * Carries a DESFire application id and key as the JSON fields aid and key.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class DESFire
  {
    [JsonProperty("aid")]
    public string Aid { get; set; }

    [JsonProperty("key")]
    public string Key { get; set; }
  }
}
