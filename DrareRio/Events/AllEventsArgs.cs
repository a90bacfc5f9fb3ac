/*
 * Event arguments that carry one event view model, fixed at construction and read-only afterwards.
 */
namespace DrareRio.Events
{
    using System;
    using GarmeBex.Entities;
    using DrareRio.ViewModel;

    public class AllEventsArgs : EventArgs
    {
        public AllEventsArgs(EventViewModel e)
        {
            this.Event = e;
        }

        public EventViewModel Event { get; private set; }
    }
}
