/*
 * Wraps an IDeviceConnection and turns single device operations into request/response dialog
 * exchanges. Each public method asks SoltedorDialogFactory for a request object keyed by its
 * command and the device's Version, fills in any parameters, sends it through the connection and
 * returns a field of the typed response. Most methods are a single round trip, while event and
 * EPROM reads page through the device over several requests, and week schedules are split into
 * batches before writing. The only shared state is the connection given to the constructor and the
 * static TEST switch. Within a method, each send waits for its response before the next request is
 * built.
 */
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Dialogs.ProductionData;
using SOLTEDOR.HelpFunctions.Tools;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using SOLTEDOR.Communication.Dialoge;
using SOLTEDOR.Enums.Firmware;
using NLog;

namespace SOLTEDOR.Communication
{
    public class DeviceProgrammer
    {
        /// <summary>
        /// Static, so switching it affects every DeviceProgrammer instance. While it is true, each
        /// operation first sends an alive request to device.Routing.Address, which adds one extra
        /// round trip per dialog.
        /// </summary>
        private static bool TEST = false;

        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Twelve zero bytes give 96 bits, all false; the field below has the same size with every
        /// bit set.
        /// </summary>
        private static BitArray intervalsOff = new BitArray(new byte[12]);

        private static BitArray intervalsOn = new BitArray(new byte[]{255,255,255,255,255,255,255,255,255,255,255,255});

        private IDeviceConnection Connection { get; set; }

        /// <summary>
        /// Every method of this instance sends its dialogs through this connection; nothing is sent
        /// at construction.
        /// </summary>
        public DeviceProgrammer(IDeviceConnection connection)
        {
            Connection = connection;
        }

        /// <summary>
        /// Builds an alive request that is marked as expecting a response and addressed to target.
        /// It prints the responder's TypUID to the console and hands the typed response back. The
        /// TEST path of the other methods calls it before their real dialog.
        /// </summary>
        public AliveResponse SendAliveRequest(SoltedorAddress target)
        {
            AliveRequest req = new AliveRequest();
            req.Handling = HandlingFlags.RESPONSE_EXPECTED;
            req.TypUID = target;
            AliveResponse resp = Connection.SendDialog(req, true) as AliveResponse;
            Console.WriteLine("Alive Device = "+resp.TypUID);
            return resp;
        }

        /// <summary>
        /// As in the other read methods, the request comes from the factory keyed by command and
        /// device.Version, so the request object can differ per device version; the result is the
        /// response's Data.
        /// </summary>
        public FirmwareVersionDataset ReadFirmwareVersion(SoltedorDevice device)
        {
            SoltedorDialog request = SoltedorDialogFactory.GetSoltedorDialogObject(FirmwareVersionReadRequest.DialogCommand, device.Version) as FirmwareVersionReadRequest;

            if(TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            FirmwareVersionReadResponse response = Connection.SendDialog(request, true) as FirmwareVersionReadResponse;

            return response.Data;
        }

        public DeviceParameterDataset ReadDeviceParameter(SoltedorDevice device)
        {
            SoltedorDialog request = SoltedorDialogFactory.GetSoltedorDialogObject(DeviceParameterReadRequest.DialogCommand, device.Version) as DeviceParameterReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            DeviceParameterReadResponse response = Connection.SendDialog(request, true) as DeviceParameterReadResponse;

            return response.Data;
        }

        public DateTime ReadDateTime(SoltedorDevice device)
        {
            SoltedorDialog request = SoltedorDialogFactory.GetSoltedorDialogObject(DateTimeReadRequest.DialogCommand, device.Version) as DateTimeReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            DateTimeReadResponse response = Connection.SendDialog(request, true) as DateTimeReadResponse;

            // The device answers with a raw RTC value, which DatumUhrzeit converts to a DateTime
            // before it is returned.
            return DatumUhrzeit.ConvertUnixZeitInDateTime(response.RTC_Value);
        }

        public byte[] ReadEngineParameter(SoltedorDevice device)
        {
            VEepromReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(VEepromReadRequest.DialogCommand, device.Version) as VEepromReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            // This read and WriteEngineParameter address the same VEeprom number 0 and label 44,
            // so bytes read here can be written back there.
            request.VEepromNumber = 0;
            request.LabelNumber = 44;

            VEepromReadResponse response = Connection.SendDialog(request, true) as VEepromReadResponse;

            return response.EpromData;
        }

        public bool WriteEngineParameter(SoltedorDevice device, byte[] engineData)
        {
            VEepromWriteRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(VEepromWriteRequest.DialogCommand, device.Version) as VEepromWriteRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            request.VEepromNumber = 0;
            request.LabelNumber = 44;
            // Length is taken from the array itself, so an empty array sends a zero-length write.
            request.Length = engineData.Length;
            request.Data = engineData;

            VEepromWriteResponse response = Connection.SendDialog(request, true) as VEepromWriteResponse;

            // Success needs both a no-error status and an echoed length equal to the one sent. For
            // example, sending 64 bytes and getting Length 60 back returns false even when the
            // status is NACHRICHTEN_NO_ERROR.
            return response.Status == StatusCode.NACHRICHTEN_NO_ERROR && response.Length == request.Length;
        }

        public RtcConfigDataset ReadTimeZoneInfo(SoltedorDevice device)
        {
            RtcConfigReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(RtcConfigReadRequest.DialogCommand, device.Version) as RtcConfigReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            RtcConfigReadResponse response = Connection.SendDialog(request, true) as RtcConfigReadResponse;

            return response.Data;
        }

        public BatteryInfoResetDataset ReadBatteryInfo(SoltedorDevice device, bool BatteryReset = false)
        {
            BatteryInfoResetRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(BatteryInfoResetRequest.DialogCommand, device.Version) as BatteryInfoResetRequest;

            // The same dialog serves both reading and resetting: Index 0 is sent when BatteryReset
            // is true and Index 1 for a plain read. The response's Data is returned either way.
            if (BatteryReset)
            {
                request.Index = 0;
            }
            else
            {
                request.Index = 1;
            }

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            BatteryInfoResetResponse response = Connection.SendDialog(request, true) as BatteryInfoResetResponse;

            return response.Data;
        }

        public SpecialFunctionTimesDataset ReadSpecialFunctionTimes(SoltedorDevice device)
        {
            SpecialFunctionTimesReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(SpecialFunctionTimesReadRequest.DialogCommand, device.Version) as SpecialFunctionTimesReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            SpecialFunctionTimesReadResponse response = Connection.SendDialog(request, true) as SpecialFunctionTimesReadResponse;

            return response.Data;
        }

        public ExternalReaderDataset ReadExternalReaders(SoltedorDevice device)
        {
            ExternalReaderReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(ExternalReaderReadRequest.DialogCommand, device.Version) as ExternalReaderReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            ExternalReaderReadResponse response = Connection.SendDialog(request, true) as ExternalReaderReadResponse;

            return response.Data;
        }

        public MifareConfigDataset ReadMifareConfig(SoltedorDevice device)
        {
            MifareConfigReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(MifareConfigReadRequest.DialogCommand, device.Version) as MifareConfigReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            MifareConfigReadResponse response = Connection.SendDialog(request, true) as MifareConfigReadResponse;

            return response.Data;
        }

        #region Eprom und Events

        public EventCountDataset ReadEventCounts(SoltedorDevice device)
        {
            EventCountRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(EventCountRequest.DialogCommand, device.Version) as EventCountRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            EventCountResponse response = Connection.SendDialog(request, true) as EventCountResponse;

            return response.Data;
        }

        /// <summary>
        /// Unlike the dataset reads, the count methods in this region return only the response's
        /// Count.
        /// </summary>
        public int ReadSpecialDayCount(SoltedorDevice device)
        {
            VacationCountRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(VacationCountRequest.DialogCommand, device.Version) as VacationCountRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            VacationCountResponse response = Connection.SendDialog(request, true) as VacationCountResponse;

            return response.Count;
        }

        public SpecialFunctionWeeklySchedulesDataset ReadSpecialFunctionWeekModels(SoltedorDevice device)
        {
            SpecialFunctionWeeklyScheduleReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(SpecialFunctionWeeklyScheduleReadRequest.DialogCommand, device.Version) as SpecialFunctionWeeklyScheduleReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            SpecialFunctionWeeklyScheduleReadResponse response = Connection.SendDialog(request, true) as SpecialFunctionWeeklyScheduleReadResponse;

            return response.Data;
        }

        public PermissionCountDataset ReadPermissionCounts(SoltedorDevice device)
        {
            PermissionCountRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(PermissionCountRequest.DialogCommand, device.Version) as PermissionCountRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            PermissionCountResponse response = Connection.SendDialog(request, true) as PermissionCountResponse;

            return response.Data;
        }

        public int ReadDailyScheduleCount(SoltedorDevice device)
        {
            DailyScheduleCountRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(DailyScheduleCountRequest.DialogCommand, device.Version) as DailyScheduleCountRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            DailyScheduleCountResponse response = Connection.SendDialog(request, true) as DailyScheduleCountResponse;

            return response.Count;
        }

        public int ReadWeeklyScheduleCount(SoltedorDevice device)
        {
            WeeklyScheduleCountRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(WeeklyScheduleCountRequest.DialogCommand, device.Version) as WeeklyScheduleCountRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            WeeklyScheduleCountResponse response = Connection.SendDialog(request, true) as WeeklyScheduleCountResponse;

            return response.Count;
        }

        public ProductionDataSoltedorDataset ReadProductionDataSoltedor(SoltedorDevice device)
        {
            ProductionDataSoltedorReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(ProductionDataSoltedorReadRequest.DialogCommand, device.Version) as ProductionDataSoltedorReadRequest;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            ProductionDataSoltedorReadResponse response = Connection.SendDialog(request, true) as ProductionDataSoltedorReadResponse;

            return response.Data;
        }

        /// <summary>
        /// Collects all events by paging. Each request asks for the range just after the last event
        /// received, up to the last event the device reported. The loop repeats until the newest
        /// received number equals that last one.
        /// </summary>
        public List<EventDataset> ReadEvents(SoltedorDevice device)
        {
            List<EventDataset> events = new List<EventDataset>();

            // Starting at 0 makes the first request begin at event 1. Using uint.MaxValue as the
            // upper bound asks for everything until the device reports its real last event.
            uint firstEvent = 0;
            uint lastEvent = uint.MaxValue;

            // Example: the device holds 250 events and returns 100 per reply. The request
            // 1..MaxValue yields 1–100, so firstEvent becomes 100 and lastEvent 250. Next,
            // 101..250 yields 101–200, and 201..250 yields 201–250. At that point firstEvent
            // equals lastEvent and the loop stops.
            while (firstEvent != lastEvent)
            {
                EventReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(EventReadRequest.DialogCommand, device.Version) as EventReadRequest;
                request.FirstWishedEvent = firstEvent + 1;
                request.LastWishedEvent = lastEvent;

                if (TEST)
                {
                    SendAliveRequest(device.Routing.Address);
                }

                EventReadResponse response = Connection.SendDialog(request, true) as EventReadResponse;

                // A reply without events moves neither bound, so paging ends here.
                if (response.Elemente.Count == 0) break;

                foreach (SoltedorDataset dat in response.Elemente)
                {
                    EventDataset eventDatensatz = (EventDataset) dat;
                    // Elements are handled in the order received, so firstEvent ends as the
                    // LaufendeNummer of the reply's final element, and the next request starts one
                    // after it. lastEvent is refreshed from every reply, so a growing
                    // LastExistingEventInDB extends the range.
                    firstEvent = eventDatensatz.LaufendeNummer;
                    lastEvent = response.LastExistingEventInDB;
                    events.Add(eventDatensatz);
                }

            }

            return events;
        }

        /// <summary>
        /// Reads the EPROM in 180-byte chunks at offsets startIndex, startIndex+180 and so on, as
        /// long as the offset is at most endIndex. It then joins the chunks in request order into
        /// one array. If startIndex exceeds endIndex, nothing is sent and an empty array is
        /// returned.
        /// </summary>
        public byte[] ReadEprom(SoltedorDevice device, int startIndex = 0, int endIndex = 1800)
        {
            byte[] responseData = new byte[] { };
            List<byte[]> responseDataArrayList = new List<byte[]>();

            // endIndex bounds the offset, not the last byte. With the defaults 0 and 1800, the
            // offsets are 0, 180, …, 1800, which makes 11 requests. The last chunk covers bytes
            // 1800 to 1979, so up to 1980 bytes come back.
            for (int index = startIndex; index <= endIndex; index += 180)
            {
                EpromReadRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(EpromReadRequest.DialogCommand, device.Version) as EpromReadRequest;
                request.Length = 180;
                request.Offset = index;
                request.Timeout = 120;
                request.Retries = 5;

                if (TEST)
                {
                    SendAliveRequest(device.Routing.Address);
                }

                EpromReadResponse response = Connection.SendDialog(request, true) as EpromReadResponse;

                responseDataArrayList.Add(response.EpromData);
            }

            // The result is sized from the lengths actually returned, so a shorter chunk shortens
            // the result rather than leaving a gap. Chunks are copied back to back.
            responseData = new byte[responseDataArrayList.Sum(bytes => bytes.Length)];
            int position = 0;

            foreach (byte[] bytes in responseDataArrayList)
            {
                bytes.CopyTo(responseData, position);
                position += bytes.Length;
            }

            return responseData;
        }

        #endregion

        #region WochenProgramme

        /// <summary>
        /// Packs the schedules into as few write requests as MaxElemente allows, sends them in
        /// order and returns the sum of the Count values the device reports.
        /// </summary>
        public byte WriteWeekSchedules(SoltedorDevice device, List<WeeklyScheduleDataset> weekSchedules)
        {
            List<WeeklyScheduleWriteRequest> requests = new List<WeeklyScheduleWriteRequest>();

            WeeklyScheduleWriteRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(WeeklyScheduleWriteRequest.DialogCommand, device.Version) as WeeklyScheduleWriteRequest;

            // The batch limit is read once from the first request object and applied to every
            // later batch.
            int maxElements = request.MaxElemente;

            foreach (WeeklyScheduleDataset weekSchedule in weekSchedules)
            {
                // Example with MaxElemente 4 and ten schedules: the first four fill the first
                // request. The fifth finds Anzahl at 4, so that request is queued and a fresh one
                // takes the fifth. The result is batches of 4, 4 and 2.
                if (maxElements > request.Anzahl)
                {
                    request.AddDatensatz(weekSchedule);
                }
                else
                {
                    requests.Add(request);
                    request = SoltedorDialogFactory.GetSoltedorDialogObject(WeeklyScheduleWriteRequest.DialogCommand, device.Version) as WeeklyScheduleWriteRequest;
                    request.AddDatensatz(weekSchedule);
                }

            }

            // Queues the last, partly filled batch. With an empty list Anzahl stays 0, so nothing
            // is sent and 0 is returned.
            if (request.Anzahl>0)
            {
                requests.Add(request);
            }

            // The total is summed in a byte, so under C#'s default unchecked arithmetic a sum
            // above 255 wraps around; for example, 200 plus 100 yields 44.
            byte WeekScheduleCount = 0;

            foreach (WeeklyScheduleWriteRequest req in requests)
            {
                if (TEST)
                {
                    SendAliveRequest(device.Routing.Address);
                }

                WeeklyScheduleWriteResponse response = Connection.SendDialog(req, true) as WeeklyScheduleWriteResponse;
                WeekScheduleCount += response.Count;
            }
            return WeekScheduleCount;
        }

        #endregion

        public ConfigOnlineDataset ReadOnlineConfig(SoltedorDevice device)
        {
            ConfigOnlineRequest request = SoltedorDialogFactory.GetSoltedorDialogObject(ConfigOnlineRequest.DialogCommand, device.Version) as ConfigOnlineRequest;
            // The request's own Daten is marked READ_ONLY before sending, and the configuration
            // returned comes from the response's Data.
            request.Daten.Update = OnlineFunctionUpdate.READ_ONLY;

            if (TEST)
            {
                SendAliveRequest(device.Routing.Address);
            }

            ConfigOnlineResponse response = Connection.SendDialog(request, true) as ConfigOnlineResponse;

            return response.Data;
        }
    }
}
