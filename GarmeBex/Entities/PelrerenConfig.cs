/*
 * Holds a box's serial number and object number as JSON serial-number and object-number.
 */
using Newtonsoft.Json;

namespace GarmeBex.Entities
{
  public class SoltedorBoxConfig
  {
    [JsonProperty("serial-number")]
    public string SerialNumber { get; set; }

    [JsonProperty("object-number")]
    public string ObjectNumber { get; set; }
  }
}
