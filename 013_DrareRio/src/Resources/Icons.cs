/*
 * Shared WPF drawing brushes for battery, Bluetooth, signal, device type, status and navigation
 * icons. Every field uses a static initializer, so all brushes are built once, in declaration
 * order, when Icons is first used, with the _styletheme value current at that moment; nothing in
 * this class rebuilds them. An exception in any initializer surfaces as a
 * TypeInitializationException on every later access to Icons.
 */
using System.Windows;
using System.Windows.Media;

namespace DrareRio.Resources
{
    /// <summary>
    /// The fields are public and not readonly, so assigning one replaces the brush for every later
    /// reader. A DrawingBrush that is not frozen belongs to the thread that created it, which here
    /// is the thread that first touches Icons.
    /// </summary>
    public class Icons
    {
        #region icons

        /// <summary>
        /// The four battery brushes share one method and theme and differ only in resource key:
        /// Full, Medium, Low and No. Each cast to DrawingBrush throws InvalidCastException if the
        /// helper returns another type, which also fails type initialization.
        /// </summary>
        public static DrawingBrush HighBattery = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceBatteryLvl(MainIconsResx.StaticResources["IcoBatteryDeviceFull"], MainIconsResx._styletheme);
        public static DrawingBrush MediumBattery = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceBatteryLvl(MainIconsResx.StaticResources["IcoBatteryDeviceMedium"], MainIconsResx._styletheme);
        public static DrawingBrush LowBattery = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceBatteryLvl(MainIconsResx.StaticResources["IcoBatteryDeviceLow"], MainIconsResx._styletheme);
        public static DrawingBrush NoBattery = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceBatteryLvl(MainIconsResx.StaticResources["IcoBatteryDeviceNo"], MainIconsResx._styletheme);

        /// <summary>
        /// These read the battery brushes above, so they must stay declared after them. Moved
        /// earlier, they would receive null, because those fields would not yet be set.
        /// </summary>
        public static DrawingBrush HighBattery_reverse = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceBatteryLvlHMT(Icons.HighBattery, MainIconsResx._styletheme);
        /// <summary>
        /// Each _reverse field pairs with the plain brush of the same level through
        /// ApplyDeviceBatteryLvlHMT.
        /// </summary>
        public static DrawingBrush MediumBattery_reverse = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceBatteryLvlHMT(Icons.MediumBattery, MainIconsResx._styletheme);
        public static DrawingBrush LowBattery_reverse = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceBatteryLvlHMT(Icons.LowBattery, MainIconsResx._styletheme);
        public static DrawingBrush NoBattery_reverse = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceBatteryLvlHMT(Icons.NoBattery, MainIconsResx._styletheme);

        /// <summary>
        /// The Bluetooth brushes come from GetBLEIcon with a level word rather than a resource key.
        /// </summary>
        public static DrawingBrush BLEHigh = (DrawingBrush)MainIconsResx._CurrentApp.GetBLEIcon("High");
        public static DrawingBrush BLEMedium = (DrawingBrush)MainIconsResx._CurrentApp.GetBLEIcon("Medium");
        public static DrawingBrush BLELow = (DrawingBrush)MainIconsResx._CurrentApp.GetBLEIcon("Low");
        public static DrawingBrush BLEDisconnected = (DrawingBrush)MainIconsResx._CurrentApp.GetBLEIcon("Disconnected");

        /// <summary>
        /// The signal brushes run from 0 to 4 bars, each through ApplyDeviceNetworkLvl.
        /// </summary>
        public static DrawingBrush Signal0Bars = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceNetworkLvl(MainIconsResx.StaticResources["IcoSignal0Bars"], MainIconsResx._styletheme);
        public static DrawingBrush Signal1Bars = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceNetworkLvl(MainIconsResx.StaticResources["IcoSignal1Bars"], MainIconsResx._styletheme);
        public static DrawingBrush Signal2Bars = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceNetworkLvl(MainIconsResx.StaticResources["IcoSignal2Bars"], MainIconsResx._styletheme);
        public static DrawingBrush Signal3Bars = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceNetworkLvl(MainIconsResx.StaticResources["IcoSignal3Bars"], MainIconsResx._styletheme);
        public static DrawingBrush Signal4Bars = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceNetworkLvl(MainIconsResx.StaticResources["IcoSignal4Bars"], MainIconsResx._styletheme);

        /// <summary>
        /// The device type brushes go through ApplyDeviceImgType, each with its own resource key
        /// except the two noted below.
        /// </summary>
        public static DrawingBrush Acm = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceImgType(MainIconsResx.StaticResources["IcoDevTypeAcm"], MainIconsResx._styletheme);

        public static DrawingBrush Rfnm = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceImgType(MainIconsResx.StaticResources["IcoDevTypeRfnm"], MainIconsResx._styletheme);

        public static DrawingBrush Cylinder = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceImgType(MainIconsResx.StaticResources["IcoDevTypeCylinder"], MainIconsResx._styletheme);

        public static DrawingBrush Guardian = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceImgType(MainIconsResx.StaticResources["IcoDevTypeGuardian"], MainIconsResx._styletheme);

        /// <summary>
        /// A separate field built from the same "IcoDevTypeCylinder" key as Cylinder.
        /// </summary>
        public static DrawingBrush CylinderV2 = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceImgType(MainIconsResx.StaticResources["IcoDevTypeCylinder"], MainIconsResx._styletheme);

        /// <summary>
        /// Uses the Guardian resource key, like the Guardian field.
        /// </summary>
        public static DrawingBrush Guard = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceImgType(MainIconsResx.StaticResources["IcoDevTypeGuardian"], MainIconsResx._styletheme);

        public static DrawingBrush Loq = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDeviceImgType(MainIconsResx.StaticResources["IcoDevTypeLoq"], MainIconsResx._styletheme);

        /// <summary>
        /// Passes the class name text "RfnmEntity" to GetStatusIcon, unlike the fields that use
        /// resource keys.
        /// </summary>
        public static DrawingBrush PingTest = (DrawingBrush)MainIconsResx._CurrentApp.GetStatusIcon("RfnmEntity");

        /// <summary>
        /// Online and Offline go through ApplyDevStatStatus.
        /// </summary>
        public static DrawingBrush Online = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDevStatStatus(MainIconsResx.StaticResources["IcoDevStatStatusOnline"], MainIconsResx._styletheme);

        public static DrawingBrush Offline = (DrawingBrush)MainIconsResx._CurrentApp.ApplyDevStatStatus(MainIconsResx.StaticResources["IcoDevStatStatusOffline"], MainIconsResx._styletheme);

        /// <summary>
        /// The remaining brushes, from Plus through GreenCheckMark, all go through ApplyNavImgType.
        /// </summary>
        public static DrawingBrush Plus = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonPlus"], MainIconsResx._styletheme);

        public static DrawingBrush Minus = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonMinus"], MainIconsResx._styletheme);

        public static DrawingBrush Display = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonDisplay"], MainIconsResx._styletheme);

        public static DrawingBrush ExpandAll = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonExpandAll"], MainIconsResx._styletheme);

        public static DrawingBrush CollapseAll = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonCollapseAll"], MainIconsResx._styletheme);

        public static DrawingBrush Home = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonHome"], MainIconsResx._styletheme);

        public static DrawingBrush Device = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonDevice"], MainIconsResx._styletheme);

        public static DrawingBrush Event = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonEvent"], MainIconsResx._styletheme);

        public static DrawingBrush ButtonPanelLeft = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonPanelLeft"], MainIconsResx._styletheme);

        public static DrawingBrush ButtonPanelRight = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonPanelRight"], MainIconsResx._styletheme);

        /// <summary>
        /// Flag brushes for the FR, UK, DE and NL resource keys.
        /// </summary>
        public static DrawingBrush FlagFR = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonFlagFR"], MainIconsResx._styletheme);

        public static DrawingBrush FlagUK = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonFlagUK"], MainIconsResx._styletheme);

        public static DrawingBrush FlagDE = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonFlagDE"], MainIconsResx._styletheme);

        public static DrawingBrush FlagNL = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonFlagNL"], MainIconsResx._styletheme);

        /// <summary>
        /// A navigation-style brush, distinct from the device-type Cylinder brush.
        /// </summary>
        public static DrawingBrush CylinderLogo = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonCylinderLogo"], MainIconsResx._styletheme);

        public static DrawingBrush GreenCheckMark = (DrawingBrush)MainIconsResx._CurrentApp.ApplyNavImgType(MainIconsResx.StaticResources["IcoButtonGreenCheckMark"], MainIconsResx._styletheme);
        #endregion
    }
}
