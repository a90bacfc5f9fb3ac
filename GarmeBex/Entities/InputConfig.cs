/*
 * Models a device's input, output and alarm setup as nested JSON objects. InputConfig is the root.
 * It holds the two main inputs, two inputs for each of three readers, the main output, a
 * door-left-opened watch duration and a list of alarm events. Main inputs carry a function, a
 * mode, a dependency on the other main input and a list of end devices. Reader inputs carry only a
 * mode.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace GarmeBex.Entities
{
  /// <summary>
  /// Properties without JsonProperty, such as function, mode and enddevices, serialize under their
  /// C# names exactly as written, lowercase included.
  /// </summary>
  public class MainInput1
  {
    public string function { get; set; }

    public string mode { get; set; }

    /// <summary>
    /// The JSON name points at the other main input; MainInput2 mirrors this with
    /// depend-on-input-1.
    /// </summary>
    [JsonProperty("depend-on-input-2")]
    public string DependOnInput2 { get; set; }

    /// <summary>
    /// The list stays null when the JSON omits enddevices, since nothing here creates it.
    /// </summary>
    public List<string> enddevices { get; set; }
  }

  public class MainInput2
  {
    public string function { get; set; }

    public string mode { get; set; }

    [JsonProperty("depend-on-input-1")]
    public string DependOnInput1 { get; set; }

    public List<string> enddevices { get; set; }
  }

  /// <summary>
  /// Each of the six reader input classes holds only a mode string under the JSON name mode.
  /// </summary>
  public class Reader1Input1
  {
    public string mode { get; set; }
  }

  public class Reader1Input2
  {
    public string mode { get; set; }
  }

  public class Reader2Input1
  {
    public string mode { get; set; }
  }

  public class Reader2Input2
  {
    public string mode { get; set; }
  }

  public class Reader3Input1
  {
    public string mode { get; set; }
  }

  public class Reader3Input2
  {
    public string mode { get; set; }
  }

  public class MainOutput
  {
    public string function { get; set; }

    /// <summary>
    /// An int, so a duration of 0 is dropped when serialized with DefaultValueHandling.Ignore.
    /// </summary>
    [JsonProperty("activation-duration")]
    public int ActivationDuration { get; set; }
  }

  public class AlarmEvent
  {
    [JsonProperty("event-code")]
    public string EventCode { get; set; }

    /// <summary>
    /// The JSON name alarm-duration maps to the property AlarmTime.
    /// </summary>
    [JsonProperty("alarm-duration")]
    public int AlarmTime { get; set; }

    /// <summary>
    /// Joins code and duration with "=". For example, EventCode "A1" with AlarmTime 30 gives
    /// "A1=30", and a null EventCode gives "=30".
    /// </summary>
    public override string ToString()
    {
      return EventCode + "=" + AlarmTime;
    }
  }

  public class InputConfig
  {
    [JsonProperty("main-input-1")]
    public MainInput1 MainInput1 { get; set; }

    [JsonProperty("main-input-2")]
    public MainInput2 MainInput2 { get; set; }

    [JsonProperty("reader-1-input-1")]
    public Reader1Input1 Reader1Input1 { get; set; }

    [JsonProperty("reader-1-input-2")]
    public Reader1Input2 Reader1Input2 { get; set; }

    [JsonProperty("reader-2-input-1")]
    public Reader2Input1 Reader2Input1 { get; set; }

    [JsonProperty("reader-2-input-2")]
    public Reader2Input2 Reader2Input2 { get; set; }

    [JsonProperty("reader-3-input-1")]
    public Reader3Input1 Reader3Input1 { get; set; }

    [JsonProperty("reader-3-input-2")]
    public Reader3Input2 Reader3Input2 { get; set; }

    [JsonProperty("main-output")]
    public MainOutput MainOutput { get; set; }

    /// <summary>
    /// An int, so 0 is omitted under DefaultValueHandling.Ignore.
    /// </summary>
    [JsonProperty("watch-door-left-opened-duration")]
    public int WatchDoorLeftOpenedDuration { get; set; }

    [JsonProperty("alarm-events")]
    public List<AlarmEvent> AlarmEvents { get; set; }
  }
}
