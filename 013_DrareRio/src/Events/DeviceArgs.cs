/*
 * Payload that DevicesModel raises after an update, carrying the raw SDK Device.
 */
using System;
using GarmeBex.Entities;
    
namespace DrareRio.Events
{
    public class DeviceArgs : EventArgs
    {
        public GarmeBex.Entities.Device Device { get; init; }
    }
}
