/*
 * Carries the box log as one base64 string in pelreren-log-base64.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class SoltedorBoxLogs
  {
    [JsonProperty("pelreren-log-base64")]
    public string DomboxLogBase64 { get; set; }
  }
}
