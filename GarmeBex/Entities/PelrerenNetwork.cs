/*
 * Holds the gateway's network settings under its JSON names so Newtonsoft.Json can read and write
 * them, with no parsing or checks of its own.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  /// <summary>
  /// All values, including mode and DHCP range, are passed through as raw strings.
  /// </summary>
  public class SoltedorBoxNetwork
  {
    [JsonProperty("address")]
    public string Address { get; set; }

    [JsonProperty("dhcp-range")]
    public string DhcpRange { get; set; }

    /// <summary>
    /// Each DNS slot stands alone; if this is sent through DataProtocol.Set with ignoreDefault, a
    /// null slot is left out of the body.
    /// </summary>
    [JsonProperty("dns-server-1")]
    public string DnsServer1 { get; set; }

    [JsonProperty("dns-server-2")]
    public string DnsServer2 { get; set; }

    [JsonProperty("dns-server-3")]
    public string DnsServer3 { get; set; }

    [JsonProperty("gateway")]
    public string Gateway { get; set; }

    [JsonProperty("hostname")]
    public string Hostname { get; set; }

    [JsonProperty("inet")]
    public string Inet { get; set; }

    [JsonProperty("mode")]
    public string Mode { get; set; }

    [JsonProperty("netmask")]
    public string Netmask { get; set; }
  }
}
