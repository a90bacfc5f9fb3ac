/*
 * Holds the command-line options for the CSV configurators; Filename is the first positional
 * argument, and the Description attributes give the help text.
 */
using System.ComponentModel;

namespace SyteNo
{
    public class CsvDeviceConfiguratorParameters
    {
        public bool Help { get; set; }

        [Args.ArgsMemberSwitch(0)]
        [Description("Path to the Csv File to import.")]
        public string Filename { get; set; }

        [Description("If this switch is present, the programm will just read the values. It won't change them.")]
        public bool ReadOnlyMode { get; set; }

        [Description("If this switch is present, the Program works in Bluetooth Mode. It will scan for devices. If it doesn't find a new device during scan time, it will stop.")]
        public bool Bluetooth { get; set; }

        [Description("Time in ms to wait for a new device to configure.If a device to configure is found, the scan time starts again.")]
        public int ScanTime { get; set; } = 3000;
    }
}
