/*
 * Event arguments that carry one received Entities.Event, set once at construction and read-only
 * afterwards.
 */
using System;

namespace GarmeBex
{
    public class EventReceivedEventArgs : EventArgs
    {
        public EventReceivedEventArgs(Entities.Event ev)
        {
            this.Event = ev;
        }

        public Entities.Event Event { get; private set; }
    }

}
