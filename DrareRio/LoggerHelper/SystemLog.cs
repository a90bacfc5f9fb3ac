/*
 * Points the Seal logger at the given configuration file, then logs one info line with the
 * operating system, current user name and machine name read from the environment.
 */
using System;

using Seal.Logging;

namespace DrareRio.LoggerHelper
{
    public class SystemLog
    {
        public static void Start(string config_file) {

            LoggerConfigurator.LogConfigFilePath = config_file;
            Logger.Info(String.Format("SYSTEM -> OS {0} | User {1} | Machine {2}.", SystemO.Os, SystemO.User, SystemO.MachineName));

        }

        /// <summary>
        /// Read-only wrappers over Environment; each getter reads its value on every access and
        /// caches nothing.
        /// </summary>
        internal class SystemO
        {
            public static string User {
                get {
                    return Environment.UserName;
                }
            }
            public static string Os {
                get {
                    return Environment.OSVersion.ToString();
                }
            }
            public static string MachineName {
                get {
                    return Environment.MachineName;
                }
            }
        }

    }
}
