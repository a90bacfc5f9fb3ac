/*
 * Lists five selectable measurement modes, numbered 0 to 4 in the order declared.
 */
using SOLTEDOR.HelpFunctions;

namespace SOLTEDOR.Enums
{
	public enum WakeCircuitMeasureFunction
	{
		OriginalMeasurement = 0,
		ValuesOfLastRestart = 1,
		Last32ValuesAndTouch = 2,
		CheckDifferentFrequencies = 3,
		CheckDifferentFrequenciesWithDelays = 4,
	}
}
