/*
 * Loads named drawing brushes from the running application's resources into static fields. It also
 * maps the three navigation ids "Overview", "Devices" and "Events" to and from their brushes. The
 * brushes are looked up the first time Icons is used. From then on, the two converter methods
 * compare brush references and id strings against those stored fields. As a result, only the exact
 * brush objects held in Icons map back to an id.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace DrareRio.Resources {

    /// <summary>
    /// Every field is filled by the static initializer on first access to Icons.
    /// Application.Current must therefore exist with these keys already loaded. FindResource throws
    /// for an absent key, which makes that first access fail. A resource that exists but is not a
    /// DrawingBrush gives null through "as".
    /// </summary>
    public class Icons {
        public static DrawingBrush HighBattery = Application.Current.FindResource("highbattery") as DrawingBrush;
        public static DrawingBrush MediumBattery = Application.Current.FindResource("mediumbattery") as DrawingBrush;
        public static DrawingBrush LowBattery = Application.Current.FindResource("lowbattery") as DrawingBrush;
        public static DrawingBrush NoBattery = Application.Current.FindResource("nobattery") as DrawingBrush;

        public static DrawingBrush HighBattery_reverse = Application.Current.FindResource("highbattery_reverse") as DrawingBrush;
        public static DrawingBrush MediumBattery_reverse = Application.Current.FindResource("mediumbattery_reverse") as DrawingBrush;
        public static DrawingBrush LowBattery_reverse = Application.Current.FindResource("lowbattery_reverse") as DrawingBrush;
        public static DrawingBrush NoBattery_reverse = Application.Current.FindResource("nobattery_reverse") as DrawingBrush;

        public static DrawingBrush BLEHigh = Application.Current.FindResource("BLEHigh") as DrawingBrush;
        public static DrawingBrush BLEMedium = Application.Current.FindResource("BLEMedium") as DrawingBrush;
        public static DrawingBrush BLELow = Application.Current.FindResource("BLELow") as DrawingBrush;
        public static DrawingBrush BLEDisconnected = Application.Current.FindResource("BLEDisconnected") as DrawingBrush;

        public static DrawingBrush Signal0Bars = Application.Current.FindResource("Signal0Bars") as DrawingBrush;
        public static DrawingBrush Signal1Bars = Application.Current.FindResource("Signal1Bars") as DrawingBrush;
        public static DrawingBrush Signal2Bars = Application.Current.FindResource("Signal2Bars") as DrawingBrush;
        public static DrawingBrush Signal3Bars = Application.Current.FindResource("Signal3Bars") as DrawingBrush;
        public static DrawingBrush Signal4Bars = Application.Current.FindResource("Signal4Bars") as DrawingBrush;

        public static DrawingBrush Acm = Application.Current.FindResource("acm") as DrawingBrush;
        public static DrawingBrush Rfnm = Application.Current.FindResource("rfnm") as DrawingBrush;
        public static DrawingBrush Cylinder = Application.Current.FindResource("cylinder") as DrawingBrush;
        public static DrawingBrush Guardian = Application.Current.FindResource("guardian") as DrawingBrush;
        /// <summary>
        /// CylinderV2, Guard and Loq reuse the "cylinder" and "guardian" keys, so they show the
        /// same drawings as Cylinder and Guardian.
        /// </summary>
        public static DrawingBrush CylinderV2 = Application.Current.FindResource("cylinder") as DrawingBrush;
        public static DrawingBrush Guard = Application.Current.FindResource("guardian") as DrawingBrush;
        public static DrawingBrush Loq = Application.Current.FindResource("cylinder") as DrawingBrush;
        public static DrawingBrush PingTest = Application.Current.FindResource("PingIcon") as DrawingBrush;

        public static DrawingBrush Online = Application.Current.FindResource("Online") as DrawingBrush;
        public static DrawingBrush Offline = Application.Current.FindResource("Offline") as DrawingBrush;

        public static DrawingBrush Plus = Application.Current.FindResource("plus") as DrawingBrush;
        public static DrawingBrush Minus = Application.Current.FindResource("minus") as DrawingBrush;
        public static DrawingBrush Display = Application.Current.FindResource("display") as DrawingBrush;
        public static DrawingBrush ExpandAll = Application.Current.FindResource("expandall") as DrawingBrush;
        public static DrawingBrush CollapseAll = Application.Current.FindResource("collapseall") as DrawingBrush;
        public static DrawingBrush Home = Application.Current.FindResource("home") as DrawingBrush;
        public static DrawingBrush Device = Application.Current.FindResource("device") as DrawingBrush;
        public static DrawingBrush Event = Application.Current.FindResource("event") as DrawingBrush;

        public static DrawingBrush ButtonPanelLeft = Application.Current.FindResource("RedArrowDeviceEventLeft") as DrawingBrush;
        public static DrawingBrush ButtonPanelRight = Application.Current.FindResource("RedArrowDeviceEventRight") as DrawingBrush;

        public static DrawingBrush FlagFR = Application.Current.FindResource("FRFlag") as DrawingBrush;
        public static DrawingBrush FlagUK = Application.Current.FindResource("UKFlag") as DrawingBrush;
        public static DrawingBrush FlagDE = Application.Current.FindResource("DEFlag") as DrawingBrush;
        public static DrawingBrush FlagNL = Application.Current.FindResource("NLFlag") as DrawingBrush;

        public static DrawingBrush CylinderLogo = Application.Current.FindResource("LogoCylinder") as DrawingBrush;

        public static DrawingBrush GreenCheckMark = Application.Current.FindResource("GreenCheckMark") as DrawingBrush;
    }

    /// <summary>
    /// Gives a two-way mapping between the Home, Device and Event brushes and their ids. Each known
    /// id converts to a brush and back to the same id.
    /// </summary>
    public class Converters {
        // Convert Drawing brush to String Ids
        public static string ConvertIconToId(DrawingBrush ic) {
            // DrawingBrush has no equality overload, so == compares references here. A brush that
            // looks the same but was not taken from Icons returns null.
            if (ic == Icons.Home)
                return "Overview";
            else if (ic == Icons.Device)
                return "Devices";
            else if (ic == Icons.Event)
                return "Events";
            else
                return null;
        }

        // Convert String Ids into Drawing Brush icons
        public static DrawingBrush ConvertIdToIcon(string id) {
            // Matching is exact and case-sensitive. For example, "devices" or null return null
            // rather than Icons.Device.
            if (id == "Overview")
                return Icons.Home;
            else if (id == "Devices")
                return Icons.Device;
            else if (id == "Events")
                return Icons.Event;
            else
                return null;
        }

        /// <summary>
        /// Unknown ids add null entries, so the output always has the same length and order as the
        /// input. For example, ["Overview", "x"] gives [Home, null]. A null idList throws in the
        /// foreach.
        /// </summary>
        public static List<DrawingBrush> ConvertIdListToIconList(IEnumerable<string> idList) {
            List<DrawingBrush> brushList = new List<DrawingBrush>();

            foreach (string id in idList) {
                brushList.Add(ConvertIdToIcon(id));
            }

            return brushList;
        }
    }
}
