/*
 * Event arguments holding the events of one device, filtered from a given list when constructed.
 */
namespace DrareRio.Events
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using GarmeBex.Entities;

    public class DevicesEventsArgs : EventArgs
    {
        public DevicesEventsArgs(List<Event> e, string deviceId)
        {
            // Copies the exact id matches into a new list, so later changes to the source list do
            // not appear here.
            this.DeviceEvents = e.Where(x => x.Device == deviceId).ToList();
        }

        public List<Event> DeviceEvents { get; private set; }
    }
}
