/*
 * Names up to three external readers, serialized as reader-1 through reader-3.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class DeviceExternalReaders
  {
    /// <summary>
    /// Each reader defaults to an empty string, not null. An unset reader therefore serializes as
    /// "" and is still written under DefaultValueHandling.Ignore, because "" differs from the
    /// string default null.
    /// </summary>
    public DeviceExternalReaders(string externalReader1 = "", string externalReader2 = "", string externalReader3 = "")
    {
      this.Reader1 = externalReader1;
      this.Reader2 = externalReader2;
      this.Reader3 = externalReader3;
    }

    [JsonProperty("reader-1")]
    public string Reader1 { get; set; }

    [JsonProperty("reader-2")]
    public string Reader2 { get; set; }

    [JsonProperty("reader-3")]
    public string Reader3 { get; set; }
  }
}
