/*
 * Tag permission strings: two authentication modes, then three roles.
 */
namespace GarmeBex.Entities
{
	public static class TagPermissionValues
	{
		public const string AuthModeUidOnly = "uid-only";
		public const string AuthModeSoltedorHeader = "soltedor-header";
		
        /// <summary>
        /// Same text as DeviceCommand.Normal.
        /// </summary>
        public const string RoleNormal = "normal";
        public const string RoleOpenPermanently = "open-permanently";
        public const string RoleClosePermanently = "close-permanently";
    }
}
