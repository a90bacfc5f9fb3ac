/*
 * Reads two groups of settings from a connected device and, unless writing is blocked, rewrites
 * them from a CSV entry. The routing group holds the server IP in an Ethernet interface dataset.
 * The online group holds the DHCP, IP, subnet mask and gateway settings. Both public methods act
 * only on address types 98 and 102 and print the current values before any write. Both
 * configurators create one instance, copy ReadOnlyMode from the parameters, and then call
 * ReadAndUpdateRouting before ReadAndUpdateConfigOnline on the same connection.
 */
using System;
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;

namespace SyteNo
{
    public class CsvProgrammer
    {
        public IUserMessage UserMessage { get; set; }
        public bool ReadOnlyMode { get; set; }

        public CsvProgrammer(IUserMessage userMessage)
        {
            UserMessage = userMessage;
        }

        public void ReadAndUpdateRouting(IDeviceConnection connection, SoltedorAddress devAddress, DeviceConfigEntry deviceEntry)
        {

            if (devAddress.AddressType != 98 && devAddress.AddressType != 102)
            {
                UserMessage.Print($"Device {devAddress} is not an ACM. No Update of Routing Data.");
                return;
            }

            // Reads routing record 1. Its Daten object is reused as the write payload, so only the
            // interface data and the shared key differ from what was read.
            RoutingReadResponse response = connection.SendDialog(new RoutingReadRequest { Index = 1 }, true) as RoutingReadResponse;
            if (response == null)
            {
                UserMessage.PrintError("Didn't get the routing...");
                return;
            }
            RoutingEthernetInterfaceDataset routing = response.Daten.InterfaceDaten as RoutingEthernetInterfaceDataset;
            if (routing != null)
            {
                UserMessage.Print($"Current Interface-Data: {routing}");
            }
            // In this method the ReadOnlyMode check comes before the null-entry check, so
            // read-only runs print no missing-entry error here. ReadAndUpdateConfigOnline checks
            // them in the opposite order.
            if (ReadOnlyMode)
            {
                UserMessage.Print("Not writing because of ReadOnlyMode ...");
                return;
            }
            UserMessage.Print($"Updating routing...");
            if (deviceEntry == null)
            {
                UserMessage.PrintError("No config entry. Skipping this step.");
                return;
            }

            if (string.IsNullOrWhiteSpace(deviceEntry.ServerIp))
            {
                UserMessage.PrintError("No ServerIp set. Skipping this step.");
                return;
            }
            // The new interface data always uses the default device UDP port; only the IP comes
            // from the CSV.
            response.Daten.InterfaceDaten = new RoutingEthernetInterfaceDataset { IPAddresse = deviceEntry.ServerIp, Port = SOLTEDOR.Communication.CommunicationConstants.DefaultDeviceUdpPort };
            // The record written back carries a new 32-byte SharedKey array instead of the one
            // that was read.
            response.Daten.SharedKey = new byte[32];
            var write_response = connection.SendDialog(new RoutingWriteRequest { Index = 1, Daten = response.Daten }, true);
            // Success is printed only for NO_ERROR; any other status is passed over silently.
            if (write_response.Status == StatusCode.NO_ERROR)
            {
                UserMessage.Print($"Updated routing ServerIp to {deviceEntry.ServerIp}:47119.");
            }
        }

        /// <summary>
        /// Sends a request whose Update is Empty, which serves as a read: the response carries the
        /// current online dataset.
        /// </summary>
        public static ConfigOnlineResponse ReadOnlineConfig(IDeviceConnection connection)
        {
            return connection.SendDialog(new ConfigOnlineRequest { Daten = new ConfigOnlineDataset { Update = OnlineFunctionUpdate.Empty } }, true) as ConfigOnlineResponse;
        }

        /// <summary>
        /// Changes onlineData in place. For example, if Disable has the DHCP bit set and Dhcp is
        /// true, only that bit is cleared and the other bits stay as they are. Online_Funktionen is
        /// added to Update so that the next request writes the data. Empty text fields (the CSV
        /// default is "") leave the device's values unchanged.
        /// </summary>
        public static void UpdateOnlineConfigWithDeviceEntry(ConfigOnlineDataset onlineData, DeviceConfigEntry deviceEntry)
        {
            if (deviceEntry.Dhcp)
            {
                onlineData.Disable = onlineData.Disable & (~OnlineFunctionDisable.DHCP);
            }
            else
            {
                onlineData.Disable = onlineData.Disable | OnlineFunctionDisable.DHCP;
            }
            onlineData.Update = onlineData.Update | OnlineFunctionUpdate.Online_Funktionen;

            if (!String.IsNullOrEmpty(deviceEntry.IpAddress))
            {
                onlineData.Device_IP = deviceEntry.IpAddress;
            }
            if (!String.IsNullOrEmpty(deviceEntry.Subnetmask))
            {
                onlineData.Device_Subnetmask = deviceEntry.Subnetmask;
            }
            if (!String.IsNullOrEmpty(deviceEntry.Gateway))
            {
                onlineData.Device_Gateway = deviceEntry.Gateway;
            }
        }

        public void ReadAndUpdateConfigOnline(IDeviceConnection connection, SoltedorAddress devAddress, DeviceConfigEntry deviceEntry)
        {
            if (devAddress.AddressType != 98 && devAddress.AddressType != 102)
            {
                UserMessage.Print($"Device {devAddress} is not an ACM. No Update of Online Values.");
                return;
            }
            // Follows a read, modify, write, read-back sequence; a null response at any step stops
            // it with an error.
            ConfigOnlineResponse online  = ReadOnlineConfig(connection);
            if(online == null)
            {
                UserMessage.PrintError("Didn't get the online config...");
                return;
            }
            ConfigOnlineDataset configs = online.Data;
            UserMessage.Print("Old Data:");
            UserMessage.Print(configs.ToString());
            UserMessage.Print("Updating online config...");
            if (deviceEntry == null)
            {
                UserMessage.PrintError("No config entry. Skipping this step.");
                return;
            }
            if (ReadOnlyMode)
            {
                UserMessage.Print("Not writing because of ReadOnlyMode ...");
                return;
            }

            UpdateOnlineConfigWithDeviceEntry(configs, deviceEntry);
            // Only a null response counts as a write failure here; the status code is not checked.
            online = connection.SendDialog(new ConfigOnlineRequest { Daten = configs }, true) as ConfigOnlineResponse;
            if(online == null)
            {
                UserMessage.PrintError("Didn't write the online config...");
                return;
            }
            // Reads the dataset again so the printed "New Data" shows what the device now holds,
            // not what was sent.
            online = ReadOnlineConfig(connection);
            if (online == null)
            {
                UserMessage.PrintError("Didn't read back the online config...");
                return;
            }
            configs = online.Data;
            UserMessage.Print("New Data:");
            UserMessage.Print(configs.ToString());
        }
    }
}
