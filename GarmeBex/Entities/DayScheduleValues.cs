/*
 * Pairs each day-schedule activation name with an integer code: always-off is 0, always-on 1, and
 * force-always-on 255.
 */
namespace GarmeBex.Entities
{
    public static class DayScheduleValues
    {
        public const string ActivationAlwaysOn = "always-on";
        public const string ActivationAlwaysOff = "always-off";
        public const string ActivationForceAlwaysOn = "force-always-on";
        public const int AlwaysOff = 0;
        public const int AlwaysOn = 1;
        public const int ForceAlwaysOn = 255;
    }
}
