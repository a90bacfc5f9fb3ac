/*
 * Represents one event. When, Code, RawData and EventCode are stored, while Device, DoorName,
 * Sequence, Id, What and Details are computed by passing this object to EventsService on every
 * read.
 */
using System;

using DrareRio.Services;

namespace DrareRio.ViewModel
{
    public class EventViewModel
    {
        public DateTime When { get; set; }
        public string Device => EventsService.Instance.TryFindDevice(this);
        public string DoorName => EventsService.Instance.TryFindDoor(this);
        public uint Sequence => EventsService.Instance.TryGetSequence(this);
        public ulong Id => EventsService.Instance.TryGetId(this);
        public uint Code { get; internal set; }
        public string What => EventsService.Instance.TryFormat(this);

        public string Details => EventsService.Instance.TryGetDetails(this);
        public string RawData { get; internal set; }
        public string EventCode { get; internal set; }
    }
}
