/*
 * Encrypts and decrypts byte arrays with the Windows Data Protection API, scoped either to the
 * local machine or to the current user. Both directions use the same additional entropy, built
 * once from a fixed text plus processor details read through WMI and then cached in a static
 * field. Unprotect can only succeed when that entropy matches the one used by Protect.
 */
using System.Linq;
using System.Text;

using System.Security.Cryptography;
using System.Management;
using NLog;


namespace SOLTEDOR.HelpFunctions.Tools.Sicherheit
{
    /// <summary>
    /// Siehe: https://en.wikipedia.org/wiki/Data_Protection_API
    /// </summary>
    public static class DataProtectionHelper
    {
        static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        private static byte[] localAditionalEntropy = null;
        /// <summary>
        /// Built on first access: each processor returned by the Win32_Processor query appends its
        /// name, ID, socket and system name, so the bytes depend on the machine's processors and
        /// computer name.
        /// </summary>
        private static byte[] LocalAditionalEntropy
        {
            get
            {
                if (localAditionalEntropy == null)
                {
                    StringBuilder entropy = new StringBuilder();
                    entropy.Append("Data are always by protected by the Operating System.");
                
                    using (ManagementObjectSearcher processorSearcher = new ManagementObjectSearcher("select * from Win32_Processor"))
                    {
                        foreach (ManagementObject queryObj in processorSearcher.Get())
                        {
                            PropertyDataCollection properties = queryObj.Properties;
                            entropy.AppendFormat(" {0} {1} {2} {3}", properties["Name"], properties["ProcessorId"], properties["SocketDesignation"], properties["SystemName"]);
                        }
                    }

                    localAditionalEntropy = System.Text.Encoding.UTF8.GetBytes(entropy.ToString());
                }
                return localAditionalEntropy;
            }
        }

        /// <summary>
        /// The flag picks the scope: false uses LocalMachine, true uses CurrentUser. A
        /// CryptographicException is logged and turned into null, so callers have to check the
        /// result for null.
        /// </summary>
        public static byte[] Protect(byte[] data, bool protectedbyUser = false)
        {
            try
            {
                if (protectedbyUser)
                {
                    return ProtectedData.Protect(data, LocalAditionalEntropy, DataProtectionScope.CurrentUser);
                }
                else
                { 
                    return ProtectedData.Protect(data, LocalAditionalEntropy, DataProtectionScope.LocalMachine);
                }
            }
            catch (CryptographicException e)
            {
                logger.Error("Data was not encrypted. An error occurred.", e);
                return null;
            }
        }

        /// <summary>
        /// Needs the same flag and the same entropy as the Protect call; a failed decryption is
        /// logged and returns null instead of throwing.
        /// </summary>
        public static byte[] Unprotect(byte[] data, bool protectedbyUser = false)
        {
            try
            {
                if (protectedbyUser)
                {
                    return ProtectedData.Unprotect(data, LocalAditionalEntropy, DataProtectionScope.CurrentUser);
                }
                else
                {
                    return ProtectedData.Unprotect(data, LocalAditionalEntropy, DataProtectionScope.LocalMachine);
                }
            }
            catch (CryptographicException e)
            {
                logger.Error("Data was not decrypted. An error occurred.", e);
                return null;
            }
        }
    }
}
