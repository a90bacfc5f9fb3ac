/*
 * Finds serial ports among Windows Plug and Play devices through WMI. ExecuteDeviceQuery runs a
 * WQL query against the local root\CIMV2 namespace. FilterComPorts keeps the returned devices
 * whose Name contains "(COM", and GetComPortFromManagementObject pulls the port name out of such a
 * device. GetComPortsByDeviceId chains these steps for one device ID pattern.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Text.RegularExpressions;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public static class ComPortHelper
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();
        private static Regex ComPartRegex = new Regex(@"COM\d+", RegexOptions.Compiled |
                                                                 RegexOptions.IgnoreCase |
                                                                 RegexOptions.Singleline |
                                                                 RegexOptions.CultureInvariant);

        public static IEnumerable<ManagementObject> GetComPortsByDeviceId(string pnpDeviceId)
        {
            // The device ID is used as a LIKE pattern, so SQL-style wildcards in it still match
            // more than one device; only backslashes and single quotes are escaped.
            return FilterComPorts(ExecuteDeviceQuery("SELECT Name FROM Win32_PnPEntity WHERE PNPDeviceID like '" + EscapeWqlQuotes(pnpDeviceId) + "'"));
        }

        private static string EscapeWqlQuotes(string value)
        {
            // Backslashes are doubled before quotes are escaped, so the backslash added in front
            // of a quote is not doubled again. A null value passes through as null.
            return value == null ? null : value.Replace("\\", "\\\\").Replace("'", "\\'");
        }

        public static IEnumerable<ManagementObject> FilterComPorts(ManagementObjectCollection deviceEntries)
        {
            // This is a lazy iterator: devices are filtered only as the caller enumerates the
            // result.
            foreach (ManagementObject manObj in deviceEntries)
            {
                #region Guard
                object nameAsObject = manObj["Name"];
                if (nameAsObject == null)
                {
                    logger.Debug("FilterComPorts: Skipping device {0}, because it has no name.",
                                 manObj.Path);
                    continue;
                }

                var nameAsString = nameAsObject.ToString();
                #endregion
                // This test is case-sensitive, unlike the regex used to extract the port.
                if (nameAsString.Contains("(COM"))
                {
                    yield return manObj;
                }
            }
        }

        public static ManagementObjectCollection ExecuteDeviceQuery(string query)
        {
            var windowsManagementScope = new ManagementScope("\\\\" + Environment.MachineName + "\\root\\CIMV2");
            var queryForPNPEntities = new SelectQuery(query);

            var deviceSearcher = new ManagementObjectSearcher(windowsManagementScope, queryForPNPEntities);

            return deviceSearcher.Get();
        }

        public static string GetComPortFromManagementObject(ManagementObject mObj)
        {
            // Takes the first COM followed by digits. For example, "USB Serial Port (COM12)" gives
            // "COM12". Without a match the result is empty, and a device without a Name throws
            // here.
            var foundMatch = ComPartRegex.Match(mObj["Name"].ToString());
            if (foundMatch.Success)
            {
                return foundMatch.Value;
            }

            return string.Empty;
        }
    }
}
