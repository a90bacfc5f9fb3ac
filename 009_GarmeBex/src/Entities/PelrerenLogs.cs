using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  /// <summary>
  /// The log arrives base64-encoded and must be decoded by the caller.
  /// </summary>
  public class PelreRenLogs
  {
    [JsonProperty("pelreren-log-base64")]
    public string PelrerenLogBase64 { get; set; }
  }
}
