/*
 * Names one system component and its version string.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class SystemComponentVersion
  {
    [JsonProperty("component")]
    public string Component { get; set; }

    [JsonProperty("version")]
    public string Version { get; set; }
  }
}
