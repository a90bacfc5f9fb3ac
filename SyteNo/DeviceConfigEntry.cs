/*
 * Holds one CSV row of per-device network settings and loads a whole file into a dictionary keyed
 * by SerialNumber.
 */
using System.Collections.Generic;
using System.IO;
using CsvHelper;
using Soltedor.Communication.Bluetooth;
using SOLTEDOR.Communication;
using SOLTEDOR.Dialogs;
using SOLTEDOR.HelpFunctions.Tools;

namespace SyteNo
{
    public class DeviceConfigEntry
    {
        public string SerialNumber { get; set; }
        public bool Dhcp { get; set; }
        public string IpAddress { get; set; }
        public string Subnetmask { get; set; }
        public string Gateway { get; set; }
        public string ServerIp { get; set; }

        public DeviceConfigEntry()
        {
        }

        /// <summary>
        /// Joins the fields with ';' in the column order of the mapping. For example, SerialNumber
        /// "A" with Dhcp false and empty strings elsewhere gives "A;False;;;;".
        /// </summary>
        public override string ToString()
        {
            char delim = ';';
            return SerialNumber + delim +
                Dhcp + delim +
                IpAddress + delim +
                Subnetmask + delim +
                Gateway + delim +
                ServerIp;
        }

        /// <summary>
        /// Reads a file that has a header row and ';' delimiters, using DeviceConfigCsvMapping.
        /// Dictionary.Add throws on a duplicate SerialNumber, so each serial may appear only once.
        /// </summary>
        public static IDictionary<string, DeviceConfigEntry> LoadCsvConfigEntries(string csvFileName)
        {
            IDictionary<string, DeviceConfigEntry> configEntries = new Dictionary<string, DeviceConfigEntry>();
            using (TextReader reader = File.OpenText(csvFileName))
            {
                CsvReader csv = new CsvReader(reader);
                csv.Configuration.HasHeaderRecord = true;
                csv.Configuration.RegisterClassMap<DeviceConfigCsvMapping>();
                csv.Configuration.Delimiter = ";";

                foreach (DeviceConfigEntry cfg in csv.GetRecords<DeviceConfigEntry>())
                {
                    configEntries.Add(cfg.SerialNumber, cfg);
                }
            }
            return configEntries;
        }
    }
}
