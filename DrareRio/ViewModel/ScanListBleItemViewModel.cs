/*
 * Holds one BLE scan entry (id, signal text, quality text) and turns the quality text into a
 * localized tooltip and an icon brush for display. Both derived properties are computed from
 * Quality on every read, and no change notification is raised.
 */
using System.Windows.Media;
using DrareRio.Resources;
using DrareRio.Properties;

namespace DrareRio.ViewModel
{
    public class ScanListBleItemViewModel
    {
        public string Id { get; set; }
        public string SignalRSSI { get; set; }
        public string Quality { get; set; }

        public string QualityTooltip
        {
            get
            {
                // Matching is an exact, case-sensitive string match; a null or unknown Quality
                // gives an empty tooltip.
                switch (Quality)
                {
                    case "high":
                        return Properties.Resources.High;
                    case "medium":
                        return Properties.Resources.Medium;
                    case "low":
                        return Properties.Resources.Low;
                    case "disconnected":
                        return Properties.Resources.Disconnected;
                    default:
                        return string.Empty;
                }
            }
        }

        public DrawingBrush QualityIcon
        {
            get
            {
                switch (Quality)
                {
                    case "high":
                        return Icons.BLEHigh;
                    case "medium":
                        return Icons.BLEMedium;
                    case "low":
                        return Icons.BLELow;
                    case "disconnected":
                        return Icons.BLEDisconnected;
                    // A null or unknown Quality falls back to the disconnected icon, so the icon
                    // can show disconnected while the tooltip is empty.
                    default:
                        return Icons.BLEDisconnected;
                }
            }
        }
    }
}
