/*
 * Groups card settings for DESFire and MIFARE Classic, together with public, private and host
 * public key strings, into one JSON object.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class MIFAREClassic
  {
    /// <summary>
    /// StartBlock and KeyType are kept as strings, so no number or enum checking happens here.
    /// </summary>
    [JsonProperty("start-block")]
    public string StartBlock { get; set; }

    [JsonProperty("key")]
    public string Key { get; set; }

    [JsonProperty("key-type")]
    public string KeyType { get; set; }
  }

  /// <summary>
  /// Nested Desfire and MifareClassic stay null unless set or present in the JSON.
  /// </summary>
  public class OSSConfiguration
  {
    [JsonProperty("desfire")]
    public DESFire Desfire { get; set; }

    [JsonProperty("classic")]
    public MIFAREClassic MifareClassic { get; set; }

    [JsonProperty("public-key")]
    public string PublicKey{ get; set; }

    [JsonProperty("private-key")]
    public string PrivateKey{ get; set; }

    [JsonProperty("host-public-key")]
    public string HostPublicKey{ get; set; }
  }
}
