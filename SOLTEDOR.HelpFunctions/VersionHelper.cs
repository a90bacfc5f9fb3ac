using System;

using System.Management;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public static class VersionHelper
    {

        /// <summary>
        /// Vergleicht die Actual Version gegen die Expected Version und gibt zurück, ob die Actual Version die Expected-Version erfüllt.
        /// Die Revision-Nummer wird nicht verglichen.
        /// </summary>
        /// <param name="actualMajor"></param>
        /// <param name="actualMinor"></param>
        /// <param name="expectedMajor"></param>
        /// <param name="expectedMinor"></param>
        /// <returns>ja wenn Version aus Core größer ist</returns>
        public static bool IstMindestensVersion(int actualMajor, int actualMinor, int expectedMajor, int expectedMinor)
        {
            // Only major and minor are compared: 2.0 meets 1.9, and 1.5 meets 1.5.
            if (actualMajor > expectedMajor) return true;
            if (actualMajor == expectedMajor && actualMinor >= expectedMinor) return true;
            return false;
        }


    }
}
