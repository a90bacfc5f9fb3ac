/*
 * Describes the network settings wanted for a device: a DHCP-off flag, IP, gateway and subnet
 * mask, plus a flag for whether they were applied.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class DeviceNetwork
  {
    /// <summary>
    /// Id is excluded from serialization, so it never appears in the JSON body.
    /// </summary>
    [JsonIgnore]
    public string Id { get; set; }

    [JsonProperty("wanted-config-applied")]
    public bool WantedConfigApplied { get; set; }

    [JsonProperty("wanted-disable-dhcp")]
    public bool WantedDisableDHCP { get; set; }

    [JsonProperty("wanted-network-ip")]
    public string WantedNetworkIp { get; set; }

    [JsonProperty("wanted-network-gateway")]
    public string WantedNetworkGateway { get; set; }

    [JsonProperty("wanted-network-subnetmask")]
    public string WantedNetworkSubmask { get; set; }
  }
}
