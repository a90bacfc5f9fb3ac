/*
 * Seven lowercase status names for devices; multi-word values such as out-of-sync use hyphens, not
 * underscores or spaces.
 */
namespace GarmeBex.Entities
{
	public static class DeviceStatus
	{
		public const string New = "new";
		public const string Coupling = "coupling";
		public const string Decoupling = "decoupling";
		public const string Missing = "missing";
		public const string Synced = "synced";
		public const string OutOfSync = "out-of-sync";
		public const string Syncing = "syncing";
	}
}
