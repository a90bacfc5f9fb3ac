/*
 * Maps the CSV header names to DeviceConfigEntry properties. When a value is missing, Dhcp
 * defaults to false and the text columns default to empty strings, which CsvProgrammer treats as
 * "leave unchanged".
 */
using CsvHelper.Configuration;

namespace SyteNo
{
    public sealed class DeviceConfigCsvMapping : CsvClassMap<DeviceConfigEntry>
    {
        public DeviceConfigCsvMapping()
        {
            Map(c => c.SerialNumber).Name("SerialNumber");
            Map(c => c.Dhcp).Name("Dhcp").Default(false);
            Map(c => c.IpAddress).Name("IpAddress").Default("");
            Map(c => c.Subnetmask).Name("Subnetmask").Default("");
            Map(c => c.Gateway).Name("Gateway").Default("");
            Map(c => c.ServerIp).Name("ServerIp").Default("");
        }
    }
}
