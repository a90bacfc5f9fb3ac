/*
 * Opens Windows performance counters only after checking that the category and the counter exist,
 * and returns null otherwise.
 */
using System.Diagnostics;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public static class PerformanceCounterHelper
    {
        public static PerformanceCounter GetPerformanceCounter(string categoryName, string counterName, bool readOnly = false)
        {
            if (!PerformanceCounterCategory.Exists(categoryName))
                return null;

            if (!PerformanceCounterCategory.CounterExists(counterName, categoryName))
                return null;
            
            return new PerformanceCounter(categoryName, counterName, readOnly);
        }

        public static void IncrementPerformanceCounter(string categoryName, string counterName, int incrementBy = 1)
        {
            // Each call opens the counter writable, increments it and disposes it. A missing
            // category or counter makes the call do nothing.
            using (var pfc = GetPerformanceCounter(categoryName, counterName))
            {
                if (pfc != null)
                    pfc.IncrementBy(incrementBy);
            }
        }
    }
}
