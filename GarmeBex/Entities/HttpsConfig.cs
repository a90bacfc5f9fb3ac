/*
 * Carries private key and certificate text as the JSON fields private-key and certificate.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class HttpsConfig
  {
    [JsonProperty("private-key")]
    public string PrivateKey { get; set; }

    [JsonProperty("certificate")]
    public string Certificate { get; set; }
  }
}
