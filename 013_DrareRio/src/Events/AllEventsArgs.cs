/*
 * Event payload carrying one EventViewModel, set only at initialization.
 */
using System;

namespace DrareRio.Events
{
    public class AllEventsArgs : EventArgs
    {
        public ViewModel.EventViewModel Event { get; init; }
    }
}
