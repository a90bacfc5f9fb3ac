using Newtonsoft.Json;
using System.Collections.Generic;

namespace GarmeBex.Entities
{
  /// <summary>
  /// Key material in the gateway's JSON names; Success comes from the same response body.
  /// </summary>
  public class PelreRenKeys
  {
    [JsonProperty("success")]
    public bool Success { get; set; }

    [JsonProperty("pelreren-root-passwd")]
    public string PelrerenRootPasswd { get; set; }

    [JsonProperty("pelreren-root-ssh-key")]
    public string PelrerenRootSshKey { get; set; }

    [JsonProperty("pelreren-root-ssh-key-pub")]
    public string PelrerenRootSshKeyPub { get; set; }

    /// <summary>
    /// The only field here that is a list of strings instead of one string.
    /// </summary>
    [JsonProperty("pelreren-root-ssh-ppk")]
    public List<string> PelrerenRootSshPpk { get; set; }

    [JsonProperty("pelreren-system-master-pub")]
    public string PelrerenSystemMasterPub { get; set; }

    [JsonProperty("pelreren-system-slave-pub")]
    public string PelrerenSystemSlavePub { get; set; }

    [JsonProperty("pelreren-system-cfg-master")]
    public string PelrerenSystemCfgMaster { get; set; }

    [JsonProperty("pelreren-system-cfg-slave")]
    public string PelrerenSystemCfgSlave { get; set; }

    [JsonProperty("pelreren-system-getKeys-MasterDeviceId")]
    public string PelrerenSystemGetKeysMasterDeviceId { get; set; }

    [JsonProperty("pelreren-system-getKeys-MasterPrivateKey")]
    public string PelrerenSystemGetKeysMasterPrivateKey { get; set; }

    [JsonProperty("pelreren-system-getKeys-SlaveDeviceId")]
    public string PelrerenSystemGetKeysSlaveDeviceId { get; set; }

    [JsonProperty("pelreren-system-getKeys-SlavePrivateKey")]
    public string PelrerenSystemGetKeysSlavePrivateKey { get; set; }
  }
}
