/*
 * Weekly template activation names and integer codes; the codes match DayScheduleValues.
 */
namespace GarmeBex.Entities
{
    public static class WeekTemplateValues
    {
        public const string ActivationAlwaysOn = "always-on";
        public const string ActivationAlwaysOff = "always-off";
        public const string ActivationForceAlwaysOn = "force-always-on";
        /// <summary>
        /// Only per-day has no integer code alongside it.
        /// </summary>
        public const string ActivationPerDay = "per-day";
        public const int AlwaysOff = 0;
        public const int AlwaysOn = 1;
        public const int ForceAlwaysOn = 255;
    }
}
