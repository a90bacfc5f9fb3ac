using System;
using FendeLor;

namespace Seal.Logging
{
    /// <summary>
    /// Helper functions 
    /// </summary>
    public static class LoggerConfigurator
    {
        /// <summary>
        /// When true, a configured log file that does not exist is rejected and the search
        /// continues through the fallbacks.
        /// </summary>
        private static bool checkExistence = true;

        public static bool CheckExistence
        {
            get
            {
                return checkExistence;
            }
            set
            {
                checkExistence = value;
            }
        }

        private static String logConfigFilePath;

        /// <summary>
        /// Sets the log configuration file. It may be an full file path, a file path relative to
        /// the executable or a file path relative to the current working directory.
        /// </summary>
        public static String LogConfigFilePath
        {
            get
            {
                return logConfigFilePath;
            }
            set
            {
                logConfigFilePath = value;
            }
        }

        /// <summary>
        /// Searches the log configuration file through different means. It returns the complete
        /// file path if it finds a file, or null if not found.
        /// </summary>
        /// <returns>The complete log configuration file path</returns>
        public static String GetLogConfigurationFilePath()
        {
            // The search order is LogConfigFilePath, then the "LogConfigFilePath" app setting,
            // then the assembly name plus "-log-config.xml", each also tried next to the assembly
            // file. It returns null if nothing fits.
            string fullfilename = ConfigFileHelper.InternalGetConfigurationFile(
                LogConfigFilePath, checkExistence,
                "LogConfigFilePath", "-log-config.xml");

            return fullfilename;
        }
    }
}
