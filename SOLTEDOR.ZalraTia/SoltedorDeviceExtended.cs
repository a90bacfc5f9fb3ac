/*
 * Holds a device's address, routing, counters and the datasets read from it, and turns them into a
 * text report for the console and a per-device file. The constructor sets placeholder values.
 * FillFromBroadcastResponse then replaces the address, CPU id and routing with what the device
 * reported. The dataset properties are filled from outside. PrintDeviceInfo reads the properties
 * and sends each report line through OutputWrite, which appends to a file whose name comes from
 * Routing.Address. OutputDeleteFile builds the same name, so calling it before PrintDeviceInfo
 * starts the file fresh, as long as the address has not changed in between.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SOLTEDOR.Communication;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Dialogs.ProductionData;
using SOLTEDOR.Communication.Keys;
using SOLTEDOR.HelpFunctions.Tools;
using System.IO;
using SOLTEDOR.Dialogs;

namespace SOLTEDOR.ZalraTia
{
    /// <summary>
    /// Device with the datasets read from it; PrintDeviceInfo needs every dataset it prints to be
    /// set, or it throws NullReferenceException.
    /// </summary>
    public class SoltedorDeviceExtended : SOLTEDOR.Communication.SoltedorDevice
    {
        #region addinfos
        /// <summary>
        /// Backing field for FirmwareVersion, so the setter can keep Version in step with the
        /// dataset it stores.
        /// </summary>
        private FirmwareVersionDataset firmwareVersion;
        public FirmwareVersionDataset FirmwareVersion
        {
            get { return firmwareVersion; }
            // Setting the firmware also sets Version, which DecryptPacket uses to choose dialog
            // classes; a null value throws.
            set
            {
                firmwareVersion = value;
                this.Version = new VersionMajorMinor(value.MainVersion, value.SubVersion);
            }
        }
        /// <summary>
        /// These datasets start as null and stay so until assigned. Each one PrintDeviceInfo reads
        /// must be set before it runs.
        /// </summary>
        public DeviceParameterDataset DeviceParameter { get; set; }
        public byte[] EpromData { get; set; }
        public DateTime DeviceDateTime { get; set; }
        public RtcConfigDataset RtcConfig { get; set; }
        public BatteryInfoResetDataset BatteryInfo { get; set; }
        public SpecialFunctionTimesDataset SpecialFunctionTimes { get; set; }
        public ExternalReaderDataset ExternalReader { get; set; }
        public MifareConfigDataset MifareConfig { get; set; }
        public EventCountDataset EventCounts { get; set; }
        public List<SpecialTransponderDataset> SpecialTransponders { get; set; }
        /// <summary>
        /// SpecialDayCount, DailyScheduleCount and WeeklyScheduleCount are set apart from their
        /// lists. PrintDeviceInfo prints them in the section headers and iterates the lists on
        /// their own, so a header count can differ from the number of rows printed.
        /// </summary>
        public int SpecialDayCount { get; set; }
        public List<VacationDataset> SpecialDays { get; set; }
        public SpecialFunctionWeeklySchedulesDataset SpecialFunctionWeeklySchedules { get; set; }
        public PermissionCountDataset PermissionCounts { get; set; }
        public List<PermissionDataset> Permissions { get; set; }
        public int DailyScheduleCount { get; set; }
        public List<DailyScheduleDataset> DailySchedules { get; set; }
        public int WeeklyScheduleCount { get; set; }
        public List<WeeklyScheduleDataset> WeeklySchedules { get; set; }
        public ProductionDataSoltedorDataset ProductionDataSoltedor { get; set; }
        public List<EventDataset> Events { get; set; }
        public List<FlashBatteryValueDataset> FlashBatteryValues { get; set; }
        public ConfigOnlineDataset OnlineConfig { get; set; }


        #endregion


        public SoltedorDeviceExtended()
            : base()
        {
            // Twelve zero bytes until FillFromBroadcastResponse copies in the CPUID from the alive
            // response. PrintDeviceInfo prints whatever is here as hex.
            DeviceCpuId = new byte[12];
            // Version 1.0 is used until the FirmwareVersion setter replaces it with the device's
            // main and sub version.
            Version = new VersionMajorMinor(1, 0);
            // A routing object must exist before the next line, because the placeholder address is
            // stored on it.
            Routing = new SoltedorRouting();

            // Placeholder address until FillFromBroadcastResponse sets the real one.
            Routing.Address = new SoltedorAddress("50", "FFFFFFFF");
        }

        /// <summary>
        /// Takes the address, CPU id, public key, nonce, signature and crypto flags from the alive
        /// response and pairs them with the caller's shared key. The result is a new Routing that
        /// DalbevioDialogEncryption.InitEncryption later reads from the device.
        /// </summary>
        public void FillFromBroadcastResponse(BroadcastResponse response, CryptoKey sourceSharedKey, CryptoKey sourcePublicKey, CryptoKey sourcePrivateKey)
        {
            // The counters start from the download and upload counts the device reports in its
            // alive response.
            SimpleInMemoryPaketCounter counter = new SimpleInMemoryPaketCounter(response.AliveResponse.DownloadCount, response.AliveResponse.UploadCount);

            // The address is written to the old routing first, so the SoltedorRouting constructor
            // below can read it back through Routing.Address.
            Routing.Address = response.AliveResponse.TypUID;
            // Overwrites the placeholder CPU id set in the constructor.
            DeviceCpuId = response.AliveResponse.CPUID;
            // Routing is replaced as a whole; the address set just before is carried into it.
            // sourcePublicKey and sourcePrivateKey are not used.
            Routing = new SoltedorRouting(Routing.Address,
                                         (CryptoKey)TypConvertierungen.ByteArrayToHexString(response.AliveResponse.PublicKey, false),
                                         sourceSharedKey, counter, response.AliveResponse.Nonce,
                                         response.AliveResponse.Signatur, response.AliveResponse.Crypto);

        }

        /// <summary>
        /// Opens, appends to and closes the file again for every message. With toScreen false the
        /// line still goes to the file and only the console output is skipped.
        /// </summary>
        public void OutputWrite(string message, bool toScreen = true)
        {
            // Console output comes before the file write, so a line can reach the screen even if
            // the file write below throws.
            if (toScreen)
                Console.WriteLine(message);
            // Appends to a file named after the address type and serial, so output from earlier
            // runs stays unless OutputDeleteFile is called first.
            using (StreamWriter sw = new StreamWriter(string.Format("INFO_{0}_{1}.txt", TypConvertierungen.ByteToHexString(Routing.Address.AddressType), TypConvertierungen.ByteArrayToHexString(Routing.Address.Serial, false)), true))
                sw.WriteLine(message);
        }

        /// <summary>
        /// Uses the same file name as OutputWrite, so the address must not change between the two
        /// calls.
        /// </summary>
        public void OutputDeleteFile()
        {
            // Builds the file name the same way as OutputWrite and deletes the file only if it
            // exists.
            if (File.Exists(string.Format("INFO_{0}_{1}.txt", TypConvertierungen.ByteToHexString(Routing.Address.AddressType), TypConvertierungen.ByteArrayToHexString(Routing.Address.Serial, false))))
                File.Delete(string.Format("INFO_{0}_{1}.txt", TypConvertierungen.ByteToHexString(Routing.Address.AddressType), TypConvertierungen.ByteArrayToHexString(Routing.Address.Serial, false)));
        }

        /// <summary>
        /// Writes the report in a fixed order: identity and versions, counters and events,
        /// parameters, special-function schedules, clock and time zone, crypto, battery, special
        /// transponders, daily and weekly tables, vacations, permissions, public key and events.
        /// Each line is one OutputWrite call, so the file grows line by line as the report runs.
        /// </summary>
        public void PrintDeviceInfo()
        {
            this.OutputWrite("########RF Device #############################################################", true);
            this.OutputWrite("# ", true);
            this.OutputWrite("# Device                            : " + TypConvertierungen.ByteToHexString(Routing.Address.AddressType) + "." + TypConvertierungen.ByteArrayToHexString(Routing.Address.Serial, false), true);
            this.OutputWrite("# CPU_ID                            : " + TypConvertierungen.ByteArrayToHexString(this.DeviceCpuId, false), true);
            // First use of ProductionDataSoltedor; the next lines and the construction-form and
            // length lines also need it.
            this.OutputWrite("# Bodynumber                        : " + this.ProductionDataSoltedor.Koerpernummer, true);
            this.OutputWrite("# Electronic Version                : " + this.ProductionDataSoltedor.HardwareVersionMajor.ToString() + "." + this.ProductionDataSoltedor.HardwareVersionMinor.ToString(), true);
            this.OutputWrite("# Mechatronic version               : " + this.ProductionDataSoltedor.MechatronikVersionMajor.ToString() + "." + this.ProductionDataSoltedor.MechatronikVersionMinor.ToString(), true);
            // The firmware lines read the FirmwareVersion dataset directly, not Version, so they
            // need the property to be set.
            this.OutputWrite("# Firmware Version                  : " + this.FirmwareVersion.MainVersion.ToString() + "." + this.FirmwareVersion.SubVersion.ToString(), true);
            this.OutputWrite("# Firmware Build                    : " + this.FirmwareVersion.SvnRevision.ToString(), true);
            this.OutputWrite("# Construction form                 : " + this.ProductionDataSoltedor.BauformDescription, true);
            this.OutputWrite("# Length Outside                    : " + this.ProductionDataSoltedor.AussenbauLaenge.ToString(), true);
            this.OutputWrite("# Length inside                     : " + this.ProductionDataSoltedor.InnenbauLaenge.ToString(), true);
            this.OutputWrite("# ", true);
            // Shows the counter values at print time. These start from the alive response counts
            // and may have moved since then.
            this.OutputWrite("# Packet Count Download             : " + this.Routing.Counter.GetCurrentCounterDownload(), true);
            this.OutputWrite("# Packet Count Upload               : " + this.Routing.Counter.GetCurrentCounterUpload(), true);
            this.OutputWrite("# First existing Event              : " + this.EventCounts.FirstExistingEventInDB.ToString(), true);
            this.OutputWrite("# Last existing Event               : " + this.EventCounts.LastExistingEventInDB.ToString(), true);
            // Last minus first, e.g. 120 - 20 = 100.
            this.OutputWrite("# Count existing Events             : " + (this.EventCounts.LastExistingEventInDB - this.EventCounts.FirstExistingEventInDB).ToString(), true);
            this.OutputWrite("# ", true);
            // AccessTime and Res are printed as stored, with "seconds" appended.
            this.OutputWrite("# Access Time                       : " + this.DeviceParameter.AccessTime + " seconds", true);
            this.OutputWrite("# Reserve (Anti Passback Time)      : " + this.DeviceParameter.Res + " seconds", true);
            this.OutputWrite("# Event Output Level                : 0x" + this.DeviceParameter.EventOutputlevel, true);
            this.OutputWrite("# ", true);
            this.OutputWrite("# Permanently open                  : " + this.SpecialFunctionWeeklySchedules.PermanentlyOpen + " weekly schedule", true);
            this.OutputWrite("# Permanently locked                : " + this.SpecialFunctionWeeklySchedules.PermanentlyClose + " weekly schedule", true);
            this.OutputWrite("# Extra criterion                   : " + this.SpecialFunctionWeeklySchedules.ExtraCriterium + " weekly schedule", true);
            this.OutputWrite("# Four eyes                         : " + this.SpecialFunctionWeeklySchedules.FourEyesPrinciple + " weekly schedule", true);
            this.OutputWrite("# Access repeat block               : " + this.SpecialFunctionWeeklySchedules.AntiPassBack + " weekly schedule", true);
            this.OutputWrite("# Temporariy access                 : " + this.SpecialFunctionWeeklySchedules.TemporaryRelease + " weekly schedule", true);
            this.OutputWrite("# flip-flop mode                    : " + this.SpecialFunctionWeeklySchedules.FlipFlop + " weekly schedule", true);
            this.OutputWrite("# device schedule                   : " + this.SpecialFunctionWeeklySchedules.DeviceWeeklySchedule + " weekly schedule", true);
            // Indexes 0 to 3 are read, so LowerLevelWeeklySchedule must hold at least four entries
            // or an IndexOutOfRangeException ends the report here.
            this.OutputWrite("# Parent weekly schedule reader 00  : " + this.SpecialFunctionWeeklySchedules.LowerLevelWeeklySchedule[0] + " weekly schedule", true);
            this.OutputWrite("# Parent weekly schedule reader 01  : " + this.SpecialFunctionWeeklySchedules.LowerLevelWeeklySchedule[1] + " weekly schedule", true);
            this.OutputWrite("# Parent weekly schedule reader 02  : " + this.SpecialFunctionWeeklySchedules.LowerLevelWeeklySchedule[2] + " weekly schedule", true);
            this.OutputWrite("# Parent weekly schedule reader 03  : " + this.SpecialFunctionWeeklySchedules.LowerLevelWeeklySchedule[3] + " weekly schedule", true);
            this.OutputWrite("# ", true);


            //prüfe auf unzulässige Zeitunerschiede
            ConsoleColor back = Console.ForegroundColor;
            // A device clock more than 5 seconds away from UTC in either direction is shown in red
            // and beeps three times.
            TimeSpan ts = DateTime.UtcNow - this.DeviceDateTime;
            // ts is positive when the device clock is behind UTC. For example, a device 7 seconds
            // behind gives 7 and a device 7 seconds ahead gives -7, and both exceed 5.
            if (Math.Abs(ts.TotalSeconds) > 5)
            {
                Console.ForegroundColor = ConsoleColor.Red;
                this.OutputWrite("# UTC                               : " + this.DeviceDateTime.ToString(), true);
                // The cast to long drops the fraction, so 7.9 seconds prints as 7.
                this.OutputWrite("# UTC Diff                          : " + (long)ts.TotalSeconds + " seconds", true);
                Console.ForegroundColor = back;
                Console.Beep();
                Console.Beep();
                Console.Beep();
            }
            else
            {
                // Inside the 5 second window the time is printed in the normal color without the
                // difference.
                this.OutputWrite("# UTC                               : " + this.DeviceDateTime.ToString(), true);
            }
            // The sign test uses integer division, so an offset between -3599 and -1 still gets
            // "+", e.g. -1800 prints "+-1800 sec. = +0 h".
            this.OutputWrite("# GMT Offset                        : " + ((this.RtcConfig.LocalOffsetGmt / 3600) >= 0 ? "+" : " ") + this.RtcConfig.LocalOffsetGmt + " sec. = " + ((this.RtcConfig.LocalOffsetGmt / 3600) >= 0 ? "+" : " ") + this.RtcConfig.LocalOffsetGmt / 3600 + " h", true);
            // Uses the same sign test as the GMT line, e.g. 3600 prints "+3600 sec. = +1 h".
            this.OutputWrite("# Daylightsaving Offset             : " + ((this.RtcConfig.SummerTimeOffsetGmt / 3600) >= 0 ? "+" : " ") + this.RtcConfig.SummerTimeOffsetGmt + " sec. = " + ((this.RtcConfig.SummerTimeOffsetGmt / 3600) >= 0 ? "+" : " ") + this.RtcConfig.SummerTimeOffsetGmt / 3600 + " h", true);
            // Three start/end pairs are printed, one for each of three years, in the order the
            // RtcConfig dataset holds them.
            this.OutputWrite("# Daylightsaving 1                  : from " + this.RtcConfig.SummerTimeStart1stYear.ToString() + " to " + this.RtcConfig.SummerTimeEnd1stYear.ToString(), true);
            this.OutputWrite("# Daylightsaving 2                  : from " + this.RtcConfig.SummerTimeStart2ndYear.ToString() + " to " + this.RtcConfig.SummerTimeEnd2ndYear.ToString(), true);
            this.OutputWrite("# Daylightsaving 3                  : from " + this.RtcConfig.SummerTimeStart3rdYear.ToString() + " to " + this.RtcConfig.SummerTimeEnd3rdYear.ToString(), true);
            this.OutputWrite("# ", true);
            // Only the value 1 prints YES; any other value prints NO.
            this.OutputWrite("# Crypto                            : " + (this.Routing.Crypto == 1 ? "YES" : "NO"), true);
            this.OutputWrite("# ", true);
            this.OutputWrite("###############################################################################", true);
            this.OutputWrite("# ", true);
            // Any non-zero battery warning level is shown in red with two beeps.
            if (this.BatteryInfo.Batt_WS != 0)
            {
                // Red is set only for the warning line and is reset before the beeps.
                Console.ForegroundColor = ConsoleColor.Red;
                this.OutputWrite("# Battery Warning level             : !! " + this.BatteryInfo.Batt_WS + " !!", true);
                Console.ForegroundColor = back;
                Console.Beep();
                Console.Beep();
            }
            else
            {
                this.OutputWrite("# Battery Warning level             : " + this.BatteryInfo.Batt_WS.ToString(), true);
            }
            this.OutputWrite("# Battery Capacity                  : " + this.BatteryInfo.Batt_CAP.ToString() + " %", true);
            // The raw value is in 16 mV steps, e.g. 200 * 16 / 1000 = 3.2 V.
            this.OutputWrite("# Battery Voltage                   : " + ((Convert.ToDouble((this.BatteryInfo.Batt_UL) * 16) / 1000)).ToString() + " V", true);
            // The normalized voltage uses the same 16 mV steps as the raw voltage above.
            this.OutputWrite("# Battery Voltage ~                 : " + (Convert.ToDouble((this.BatteryInfo.Batt_UL_Norm) * 16) / 1000).ToString() + " V", true);
            // Integer arithmetic, so Fahrenheit is truncated, e.g. 21 °C gives 21*9/5 = 37, +32 =
            // 69 °F.
            this.OutputWrite("# Temperature                       : " + this.BatteryInfo.Batt_Temp.ToString() + " °C / " + ((this.BatteryInfo.Batt_Temp * 9 / 5) + 32).ToString() + " °F", true);
            this.OutputWrite("# ", true);
            this.OutputWrite("# Battery change date               : " + this.BatteryInfo.Batt_Change_Date.ToString(), true);
            this.OutputWrite("# Battery change energy             : " + this.BatteryInfo.Batt_Change_Energy.ToString(), true);
            this.OutputWrite("# Battery cycles                    : " + this.BatteryInfo.Batt_Change_Cycles.ToString(), true);
            this.OutputWrite("# Battery test cycles               : " + this.BatteryInfo.Batt_Management_Cycles.ToString(), true);
            this.OutputWrite("# ", true);
            this.OutputWrite("###############################################################################", true);
            this.OutputWrite("# ", true);
            // Unlike the other section headers, this count comes from the list itself, so it
            // always matches the rows printed below.
            this.OutputWrite("# Special Transponder[" + this.SpecialTransponders.Count + "] : ", true);
            foreach (SpecialTransponderDataset CT in this.SpecialTransponders)
            {
                // Type and mode are printed as hex bytes and the UID as a hex string, followed by
                // the special transponder type.
                this.OutputWrite("# Typ: " + TypConvertierungen.ByteToHexString(CT.TransponderType) + " UID: " + TypConvertierungen.ByteArrayToHexString(CT.UID, false) + " Mode: " + TypConvertierungen.ByteToHexString(CT.Mode) + " " + CT.SpecialTransponderType, true);
            }
            this.OutputWrite("# ", true);
            // The daily and weekly schedule tables go to the file only, not to the screen.
            this.OutputWrite("###############################################################################", false);
            this.OutputWrite("# ", false);
            this.OutputWrite("# Day Schedules[" + this.DailyScheduleCount + "]:", false);
            this.OutputWrite("# ", false);
            this.OutputWrite("#                    00:00 01:00 02:00 03:00 04:00 05:00 06:00 07:00 08:00 09:00 10:00 11:00 12:00 13:00 14:00 15:00 16:00 17:00 18:00 19:00 20:00 21:00 22:00 23:00", false);
            // Each row is the dataset's own ToString output, printed under the hour header with no
            // extra formatting.
            foreach (DailyScheduleDataset FS in this.DailySchedules)
            {
                this.OutputWrite(FS.ToString(), false);
            }
            this.OutputWrite("# ", false);
            this.OutputWrite("###############################################################################", false);
            this.OutputWrite("# ", false);
            this.OutputWrite("# Week Schedules[" + this.WeeklyScheduleCount + "]:", false);
            this.OutputWrite("# ", false);
            this.OutputWrite("#                     Mo   Tu   We   Thu  Fr   Sa   Su   SP1  SP2  SP3", false);
            foreach (WeeklyScheduleDataset Wp in this.WeeklySchedules)
            {
                this.OutputWrite(Wp.ToString(), false);
            }

            this.OutputWrite("# ", false);
            // From this separator on, lines go to the screen again.
            this.OutputWrite("###############################################################################", true);
            this.OutputWrite("# ", true);
            this.OutputWrite("# Vacations[" + this.SpecialDayCount + "]:", true);
            foreach (VacationDataset FT in this.SpecialDays)
            {
                // Only the vacation entries go to the file alone; the vacation header and count
                // above are also shown on screen.
                this.OutputWrite("Vacation Number " + FT.Nummer.ToString() + " Start " + FT.Beginn.ToString() + " End " + FT.Ende.ToString() + " Level " + FT.Level.ToString(), false);
            }
            this.OutputWrite("# ", true);

            this.OutputWrite("###############################################################################", true);
            this.OutputWrite("# ", true);
            // Count and CountMax come from PermissionCounts, while the rows come from the
            // Permissions list, so the two are not tied together.
            this.OutputWrite("# Authoritys[" + this.PermissionCounts.Count + "/" + this.PermissionCounts.CountMax + "]", true);
            foreach (PermissionDataset PB in this.Permissions)
            {
                // Card type and UID are printed as hex, followed by the validity range, weekly
                // schedule, special function, SPS bits and auth mode.
                this.OutputWrite("# card "+TypConvertierungen.ByteToHexString(PB.TransponderTyp) + "." + TypConvertierungen.ByteArrayToHexString(PB.TransponderUID, false) + " from " + PB.GueltigVon.ToString() + " to " + PB.GueltigBis.ToString() + " WS " + PB.Wochenplan + " SF " + PB.Sonderfunktion + " SPS " + PB.SPSBits + " AuthMode [" + PB.AuthMode.ToString() + "]", true);
            }
            this.OutputWrite("# ", true);
            this.OutputWrite("# DevicePublicKey : ", true);
            // After FillFromBroadcastResponse this is the public key the device sent in its alive
            // response.
            this.OutputWrite("# [" + this.Routing.PublicKey.ToReadableString() + "]", true);
            this.OutputWrite("# ", true);
            this.OutputWrite("###############################################################################", true);
            this.OutputWrite("# ", true);
            // The shown count is last minus first, as above, and need not equal the number of
            // entries in Events.
            this.OutputWrite("# Events[" + (this.EventCounts.LastExistingEventInDB - this.EventCounts.FirstExistingEventInDB) + "]:", true);
            foreach (EventDataset Event in this.Events)
            {
                // The event's Unix time is converted to a DateTime for display. Reader number and
                // event info value both come from the event's InfoByte.
                this.OutputWrite("# Event Number " + Event.LaufendeNummer + " card " + Event.Typ + "." + Event.UID + " UnixTime " + HelpFunctions.Tools.DatumUhrzeit.ConvertUnixZeitInDateTime(Event.TimeUnix) + " Reader " + Event.InfoByte.ReaderNumber + " EventCode " + Event.EreignisCode + " EventInfoValue " + Event.InfoByte.EventCodeInfoValue, true);
            }
            this.OutputWrite("# ", true);
            this.OutputWrite("###############################################################################", true);
        }
    }
}
