using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  /// <summary>
  /// Request body for moving children from an old rfnm to a substitute.
  /// </summary>
  public class ReplaceRfnmDetails
  {
    /// <summary>
    /// Gets or sets the old rfnm.
    /// </summary>
    [JsonProperty("old-rfnm")]
    public string OldRfnm { get; set; }

    /// <summary>
    /// Gets or sets the substitute rfnm.
    /// </summary>
    [JsonProperty("substitute-rfnm")]
    public string SubstituteRfnm { get; set; }

    /// <summary>
    /// Gets or sets the children to transfer.
    /// </summary>
    [JsonProperty("children-to-transfer")]
    public string[] ChildrenToTransfer { get; set; }
  }
}
