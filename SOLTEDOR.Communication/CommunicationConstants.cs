/*
 * Default port numbers for device, slave, master, discovery and older-system links, plus a device
 * restart pause.
 */
namespace SOLTEDOR.Communication
{
	public static class CommunicationConstants
	{
		public const int DefaultDeviceUdpPort = 47119;
		public const int DefaultSlaveTcpPort = 47118;
		public const int DefaultMasterTcpPort = 47117;
		public const int DefaultSlaveDiscoveryPort = 47116;
		public const int DefaultOldSystemTcpPort = 47110;
		public const int DeviceRestartSleepTime = 2000; // in ms
	}
}
