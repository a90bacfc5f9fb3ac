/*
 * Event arguments that carry a single Device, set in the constructor and never replaced.
 */
namespace DrareRio.Events
{
    using System;
    using GarmeBex.Entities;

    public class DeviceArgs : EventArgs
    {
        public DeviceArgs(Device device)
        {
            this.Device = device;
        }

        public Device Device { get; private set; }
    }
}
