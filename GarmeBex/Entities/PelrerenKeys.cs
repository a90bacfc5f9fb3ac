/*
 * Receives a key bundle for the box: a success flag, a root password, root SSH keys, system master
 * and slave public keys and configs, and device ids with private keys for master and slave.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace GarmeBex.Entities
{
  public class SoltedorBoxKeys
  {
    [JsonProperty("success")]
    public bool Success { get; set; }

    /// <summary>
    /// JSON names use the pelreren- prefix while the properties use a Dombox prefix. Mapping goes
    /// only by the attribute string, so a rename must keep the attribute.
    /// </summary>
    [JsonProperty("pelreren-root-passwd")]
    public string DomboxRootPasswd { get; set; }

    [JsonProperty("pelreren-root-ssh-key")]
    public string DomboxRootSshKey { get; set; }

    [JsonProperty("pelreren-root-ssh-key-pub")]
    public string DomboxRootSshKeyPub { get; set; }

    /// <summary>
    /// The only list field. Each entry is one string, and it stays null if the JSON omits it.
    /// </summary>
    [JsonProperty("pelreren-root-ssh-ppk")]
    public List<string> DomboxRootSshPpk { get; set; }

    [JsonProperty("pelreren-system-master-pub")]
    public string DomboxSystemMasterPub { get; set; }

    [JsonProperty("pelreren-system-slave-pub")]
    public string DomboxSystemSlavePub { get; set; }

    [JsonProperty("pelreren-system-cfg-master")]
    public string DomboxSystemCfgMaster { get; set; }

    [JsonProperty("pelreren-system-cfg-slave")]
    public string DomboxSystemCfgSlave { get; set; }

    /// <summary>
    /// The getKeys fields come in pairs: a master device id with its private key, and a slave
    /// device id with its private key.
    /// </summary>
    [JsonProperty("pelreren-system-getKeys-MasterDeviceId")]
    public string DomboxSystemGetKeysMasterDeviceId { get; set; }

    [JsonProperty("pelreren-system-getKeys-MasterPrivateKey")]
    public string DomboxSystemGetKeysMasterPrivateKey { get; set; }

    [JsonProperty("pelreren-system-getKeys-SlaveDeviceId")]
    public string DomboxSystemGetKeysSlaveDeviceId { get; set; }

    [JsonProperty("pelreren-system-getKeys-SlavePrivateKey")]
    public string DomboxSystemGetKeysSlavePrivateKey { get; set; }
  }
}
