/*
 * Reads command-line options into CsvDeviceConfiguratorParameters and shows help when asked or
 * when no filename is given; otherwise it configures devices from that file over one of two links.
 * With the Bluetooth option it opens the first available dongle and configures devices found by
 * advertisement. Without it, it searches over the RF stick through RFStickBroadcaster and
 * RFStickSender and configures devices found by broadcast. Both paths share one
 * DeviceConnectionFactory built with a fixed private key. An exception prints its message and
 * stack trace, and the finally block closes the dongle.
 */
using System;
using SyteNo;
using SOLTEDOR.Communication.Keys;
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Communication;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.Communication.NetworkLayer;
using SOLTEDOR.ZalraTia;
using Args;
using Soltedor.Communication.BluetoothDongle;
using Soltedor.Communication.Bluetooth;

namespace SyteNo
{
    class Program
    {
        /// <summary>
        /// Returns -1 on bad arguments, -2 on any exception, and 0 otherwise, including when help
        /// is shown.
        /// </summary>
        static int Main(string[] args)
        {
            // Declared outside the try so the finally block can close it even when a configurator
            // throws.
            SoltedorBluetoothDongle dongle = null;
            try
            {
                CsvDeviceConfiguratorParameters config = ParseParameters<CsvDeviceConfiguratorParameters>(args);
                // ParseParameters returns default(T), null for this class, after it has already
                // printed the error and the help.
                if(config == null)
                {
                    return -1;
                }

                IUserMessage userMessage = new UserMessageConsole();

                // Help is printed both when asked for and when the filename is missing.
                if (config.Help || String.IsNullOrEmpty(config.Filename))
                {
                    if (String.IsNullOrEmpty(config.Filename)) userMessage.Print("First Parameter Filename is missing");
                    PrintHelp<CsvDeviceConfiguratorParameters>();
                    return 0;
                }
                // The factory goes to both configurators, so either link uses the same key
                // provider.
                var connectionFactory = new DeviceConnectionFactory(new GeneratedKeyProvider { PrivateKey = (CryptoKey)"1234567812345678123456781234567812345678123456781234567812345678" });
                IDeviceSender sender = null;
                if (config.Bluetooth)
                {
                    // Set before a dongle is opened.
                    SoltedorBluetoothDongle.ActiveScanning = 0;
                    dongle = SoltedorBluetoothDongle.GetFirstAvailableDongle(false);
                    sender = new Soltedor.Communication.Bluetooth.BluetoothDeviceSender(dongle, null);
                    BleCsvDeviceConfigurator btConfigurator = new BleCsvDeviceConfigurator(dongle, connectionFactory, userMessage);
                    btConfigurator.ConfigureDevicesByAdvertisement(config);
                }
                else
                {
                    RFStickBroadcaster broadcaster = new RFStickBroadcaster();
                    sender = new RFStickSender();
                    // The searcher listens through the broadcaster and reaches the locks it finds
                    // through the sender; both use the same static RF stick.
                    SoltedorDeviceSearcher searcher = new SoltedorDeviceSearcher(broadcaster, sender, connectionFactory);
                    RfCsvDeviceConfigurator programmer = new RfCsvDeviceConfigurator(searcher, userMessage);
                    programmer.ConfigureDevicesByBroadcast(config);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Fehler aufgetreten!");
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
                return -2;
            }
            finally
            {
                // The dongle is closed on both success and error; it is null in radio mode.
                dongle?.Close();
                SoltedorConsole.WaitForEnterIfDebug();
            }
            // Reached only after a configurator returns without throwing, once the finally block
            // has run.
            return 0;
        }

        /// <summary>
        /// Prints the error and help on bad input and returns default(T), which the caller treats
        /// as failure.
        /// </summary>
        private static T ParseParameters<T>(string[] args)
        {
            try
            {
                // Any exception from binding, such as an unknown option, is caught below, so Main
                // sees a parse failure as a null result.
                return Args.Configuration.Configure<T>().CreateAndBind(args);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error while parsing arguments:");
                Console.WriteLine(ex.Message);
                PrintHelp<T>();
            }
            return default(T);

        }
        private static void PrintHelp<TModel>()
        {
            var argsModel = Configuration.Configure<TModel>();
            var modelHelp  = new Args.Help.HelpProvider().GenerateModelHelp(argsModel);
            Console.WriteLine(Args.Help.Formatters.HelpFormatterExtensions.GetHelp(new Args.Help.Formatters.ConsoleHelpFormatter(80, 1, 5), modelHelp));
        }

    }
}
