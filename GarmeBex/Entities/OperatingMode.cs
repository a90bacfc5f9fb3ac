/*
 * The two operating modes as lowercase strings: online and offline.
 */
namespace GarmeBex.Entities
{
    public static class OperatingMode
    {
        public const string Online = "online";
        public const string Offline = "offline";
    }
}
