namespace DrareRio.ViewModel
{
    /// <summary>
    /// One module of the device file that SyteNo configures: a line in the order of
    /// ConfigureRFNMViewModel's HEADER, "SerialNumber;Dhcp;IpAddress;Subnetmask;Gateway;ServerIp",
    /// with Dhcp as "1" or "0".
    /// </summary>
    public class RFNMConfiguration
    {
        private const char SEPARATOR = ';';

        public RFNMConfiguration()
        {
        }

        /// <summary>
        /// Reads a line that CreateLine wrote; missing trailing fields stay empty.
        /// </summary>
        public RFNMConfiguration(string csvLine)
        {
            var fields = csvLine.Split(SEPARATOR);
            string Field(int index) => index < fields.Length ? fields[index].Trim() : string.Empty;

            SerialNumber = Field(0);
            DHCP_Check = Field(1);
            IpAddress = Field(2);
            Subnetmask = Field(3);
            Gateway = Field(4);
            ServerIp = Field(5);
        }

        public string SerialNumber { get; set; }
        public string DHCP_Check { get; set; }
        public string IpAddress { get; set; }
        public string Subnetmask { get; set; }
        public string Gateway { get; set; }
        public string ServerIp { get; set; }

        public string CreateLine()
        {
            return string.Join(SEPARATOR.ToString(), SerialNumber, DHCP_Check, IpAddress, Subnetmask, Gateway, ServerIp);
        }
    }
}
