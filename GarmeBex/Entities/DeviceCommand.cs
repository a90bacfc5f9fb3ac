/*
 * Lowercase hyphenated names for device commands: six operational ones, then two grouped last for
 * RF and BLE link tests.
 */
namespace GarmeBex.Entities
{
	public static class DeviceCommand
	{
		public const string WakeUp = "wakeup";
		public const string Restart = "restart";
		public const string Open = "open";
		public const string Normal = "normal";
		public const string PermanentlyClose = "permanently-close";
		public const string PermanentlyOpen = "permanently-open";

        public const string RFLinkTest = "rf-test";
        public const string BLETest = "ble-test";
    }
}
