/*
 * Configures devices reached by a broadcast search instead of by Bluetooth advertisements.
 * ConfigureDevicesByBroadcast loads the CSV entries and then calls WaitForDeviceToConfig forever,
 * one device per call. Each call searches with a limit of 30. It skips an address that was handled
 * less than 5 seconds ago (tracked in wakeupLock) and skips encrypted devices. Otherwise it runs
 * CsvProgrammer routing and then online config. A device without an entry still goes through
 * CsvProgrammer, which prints its current values and stops at the null entry.
 */
using System;
using System.Collections.Generic;
using SOLTEDOR.Communication;
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;

namespace SyteNo
{

    class RfCsvDeviceConfigurator
    {
        private IDictionary<string, DeviceConfigEntry> ConfigEntries { get; set; }
        /// <summary>
        /// Keeps only the last handled device, so the 5-second block applies just to an immediate
        /// repeat of the same address.
        /// </summary>
        private WakeupLock wakeupLock;

        public SoltedorDeviceSearcher Searcher { get; set; }
        public IUserMessage UserMessage { get; set; }
        public CsvDeviceConfiguratorParameters Config { get; set; }
        public CsvProgrammer Programmer { get; set; }

        public RfCsvDeviceConfigurator(SoltedorDeviceSearcher searcher, IUserMessage userMessage)
        {
            UserMessage = userMessage;
            Searcher = searcher;
            Programmer = new CsvProgrammer(userMessage);
        }

        public void ConfigureDevicesByBroadcast(CsvDeviceConfiguratorParameters config)
        {
            Config = config;
            Programmer.ReadOnlyMode = config.ReadOnlyMode;
            ConfigEntries = DeviceConfigEntry.LoadCsvConfigEntries(config.Filename);
            // There is no exit condition, so the method never returns normally; it ends only
            // through an exception or when the process ends.
            while (true)
            {
                WaitForDeviceToConfig();
            }
        }

        DeviceConfigEntry SearchConfigEntryFor(string str)
        {
            if (ConfigEntries.ContainsKey(str))
            {
                return ConfigEntries[str];
            }
            return null;
        }

        private void WaitForDeviceToConfig()
        {
            UserMessage.Print($"Wait 30 Seconds for Broadcast...");

            // A null result returns at once, and the loop then starts a new search.
            DeviceSearchResult search = Searcher.SearchDevice((SoltedorAddress)"01.FFFFFFFF", 30);
            if (search == null)
            {
                return;
            }

            IDeviceConnection connection = search.Connection;
            SoltedorDevice device = connection.Device;

            UserMessage.Print($"Device {device.Routing.Address} (v{device.Version}) found...");
            //Wenn wir das gleiche Geraet nacheinander finden kommt's in den kalten Hals.
            if (wakeupLock != null)
            {
                if (wakeupLock.DeviceAddress.Equals(device.Routing.Address))
                {
                    // Example: with LockingTime 12:00:00, at 12:00:03 the value now-5s is
                    // 11:59:58, which is earlier, so the device is skipped. At 12:00:06 the value
                    // is 12:00:01, so the device is handled.
                    if (DateTime.Now.AddSeconds(-5).CompareTo(wakeupLock.LockingTime) < 0)
                    {
                        return;
                    }
                }
            }
            if (device.Routing.Crypto == 1)
            {
                UserMessage.Print("Device is encrypted and can't be configured.");
                return;
            }

            SoltedorAddress devAddress = device.Routing.Address;
            DeviceConfigEntry deviceEntry = SearchConfigEntryFor(devAddress.ToString());
            if (deviceEntry == null)
            {
                UserMessage.PrintError($"No config entry available for Device {devAddress} ...");
            }
            else
            {
                UserMessage.Print($"Config entry found for Device {devAddress.ToString()} ...");
                UserMessage.Print(deviceEntry.ToString());
            }

            Programmer.ReadAndUpdateRouting(connection, devAddress, deviceEntry);
            Programmer.ReadAndUpdateConfigOnline(connection, devAddress, deviceEntry);
            
            // The lock is set after the programming steps whatever their outcome, including when
            // the device had no entry.
            wakeupLock = new WakeupLock { DeviceAddress = devAddress, LockingTime = DateTime.Now };
        }
    }
}
