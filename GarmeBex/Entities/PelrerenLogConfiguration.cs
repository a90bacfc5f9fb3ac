/*
 * Holds three log levels as integers under the JSON names logs, php and syslogs.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class SoltedorBoxLogConfiguration
  {
    [JsonProperty("logs")]
    public int LogLevel { get; set; }

    [JsonProperty("php")]
    public int PhpLogLevel { get; set; }

    [JsonProperty("syslogs")]
    public int SystemLogLevel { get; set; }
  }
}
