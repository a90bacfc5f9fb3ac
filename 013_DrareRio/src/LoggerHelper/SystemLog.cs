/*
 * Startup check for the configuration file, plus helpers that read the Windows user name, the OS
 * description and the machine name.
 */
using DrareRio.Resources;
using System.IO;
using System.Runtime.InteropServices;

namespace DrareRio.LoggerHelper
{
    public class SystemLog
    {
        /// <summary>
        /// Only reports a missing file, by passing a localized message to
        /// ErrorViewModel.Instance.NotifyMessage. An existing file is not read here.
        /// </summary>
        public static void Start(string config_file)
        {
            if (!File.Exists(config_file))
            {
                ViewModel.ErrorViewModel.Instance.NotifyMessage((string)StringResource.TryFindResource("configFileAbsentError"));
            }
        }

        internal class SystemO
        {
            [DllImport("advapi32.dll", CharSet = CharSet.Auto)]
            private extern static bool GetUserName(System.Text.StringBuilder sb, ref int length);

            /// <summary>
            /// Calls Win32 GetUserName with a 64-character buffer. On failure, for example when the
            /// name needs a larger buffer, it returns an empty string instead of throwing.
            /// </summary>
            public static string User
            {
                get
                {
                    string username = "";
                    int length = 64;
                    System.Text.StringBuilder builder = new System.Text.StringBuilder(length);
                    bool result = GetUserName(builder, ref length);
                    if (result) { username = builder.ToString(); }
                    return username;
                }
            }

            public static string Os
            {
                get
                {
                    return RuntimeInformation.OSDescription;
                }
            }

            public static string MachineName
            {
                get 
                {
                    return System.Environment.MachineName;
                }
            }
        }
    }
}
