/*
 * Event payload carrying a list of SDK events, set at initialization.
 */
using System;
using GarmeBex.Entities;
using System.Collections.Generic;

namespace DrareRio.Events
{
    public class DevicesEventsArgs : EventArgs
    {
        public List<Event> DeviceEvents { get; init; }
    }
}
