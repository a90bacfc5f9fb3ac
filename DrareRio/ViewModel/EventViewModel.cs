/*
 * Builds a read-only display row from one Event. It copies the identifiers and picks the reporting
 * device from whichever detail block is present. It looks up that device's name to form DoorName,
 * converts the time to local time, and chooses a Details line and a two-byte hex EventCode. The
 * three detail references are kept in fields because the private Tag and Quality properties read
 * them while the constructor runs.
 */
using GarmeBex.Entities;
using DrareRio.Entities;
using DrareRio.Manager;
using DrareRio.Model;
using System;
using System.Linq;

namespace DrareRio.ViewModel
{
    public class EventViewModel
    {
        private AccesEventData _accessEventData;
        private SystemEventData _systemEventData;
        private RFLinkDetails _rfLinkDetails;

        public EventViewModel(Event newEvent)
        {
            // These fields must be set before the Details step below, since Tag and Quality read
            // them.
            _rfLinkDetails = newEvent.RFLinkDetails;
            _accessEventData = newEvent.AccessEventData;
            _systemEventData = newEvent.SystemEventData;

            Sequence = newEvent.Sequence;
            Id = newEvent.Id;
            Code = newEvent.Code;
            What = newEvent.What;

            Device = _rfLinkDetails != null ? _rfLinkDetails.Device : _systemEventData != null ? _systemEventData.Device : newEvent.Device;

            // SingleOrDefault yields null when no device has this Id, which leaves DoorName null;
            // it throws if several devices share the Id.
            DeviceEntity deviceEntity = DevicesModel.Instance.Devices.SingleOrDefault(x => x.Id == Device);
            if (deviceEntity != null)
            {
                DoorName = deviceEntity.Name;

                if (newEvent?.AccessEventData != null) 
                { 

                    // A reader number above zero is appended, e.g. Reader "2" turns "Gate" into
                    // "Gate : Reader 2"; "0" leaves the name as is.
                    if (int.Parse(newEvent?.AccessEventData.Reader) > 0)
                    {
                        DoorName = $"{DoorName} : Reader {newEvent?.AccessEventData?.Reader}";
                    }
                }                
            }

            RawData = newEvent.RawData;

            When = GarmeBex.Entities.ParseHelpers.ParseGarmeBexDateTime(newEvent.When).ToLocalTime();

            // Details priority is the system message, then the access tag id, then the RF quality
            // text; with none of these Details stays null.
            if (_systemEventData != null)
            {
                Details = _systemEventData.Message;
            }
            else
            {
                if (!string.IsNullOrWhiteSpace(Tag))
                {
                    Details = Tag;
                }
                else
                {
                    if (!string.IsNullOrWhiteSpace(Quality))
                    {
                        Details = Quality;
                    }
                }
            }

            // The high and low bytes are printed in hex, e.g. Code 0x1A2B gives "1A 2B h"; codes
            // above 0xFFFF get an empty string.
            if (newEvent.Code <= 0xFFFF)
            {
                EventCode = $"{((newEvent.Code >> 8) & 0xFF):X2} {(newEvent.Code & 0xFF):X2} h";
            }
            else
            {
                EventCode = "";
            }
        }

        public DateTime When { get; set; }

        private string Tag
        {
            get
            {
                if (_accessEventData == null)
                {
                    return "";
                }

                return $"{_accessEventData.TagId}";
            }
        }

        private string Quality
        {
            get
            {
                if (_rfLinkDetails == null)
                {
                    return "";
                }

                return $"Quality : {_rfLinkDetails.Quality}";
            }
        }

        public string Device { get; private set; }

        public string DoorName { get; private set; }
        public uint Sequence { get; private set; }
        public ulong Id { get; private set; }
        public uint Code { get; private set; }
        public string What { get; private set; }
        public string Details { get; private set; }
        public string RawData { get; private set; }
        public string EventCode { get; private set; }
    }
}
