/*
 * Holds PackId settings as strings: the enable and white-list flags, contactless and zone ids, a
 * zone master key and two token signature keys. Id is kept out of the JSON.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class PackId
  {
    [JsonIgnore]
    public string Id { get; set; }

    [JsonProperty("enable-packid")]
    public string EnablePackId { get; set; }

    [JsonProperty("enable-white-list")]
    public string WhiteList { get; set; }

    [JsonProperty("contactless-id")]
    public string ContactLessId { get; set; }

    [JsonProperty("zone-id")]
    public string ZoneId { get; set; }

    [JsonProperty("zone-master-key")]
    public string MasterKey { get; set; }

    [JsonProperty("token-signature-key-1")]
    public string TokenKey1 { get; set; }

    [JsonProperty("token-signature-key-2")]
    public string TokenKey2 { get; set; }

    /// <summary>
    /// EnablePackId starts as the text "false", not a bool. Every other field starts as an empty
    /// string, so none is null. Because "" is not the string default, DefaultValueHandling.Ignore
    /// still writes each of them.
    /// </summary>
    public PackId()
    {
      this.EnablePackId = "false";

      this.WhiteList = string.Empty;
      this.ContactLessId = string.Empty;
      this.ZoneId = string.Empty;
      this.MasterKey = string.Empty;
      this.TokenKey1 = string.Empty;
      this.TokenKey2 = string.Empty;
    }
  }
}
