/*
 * Event payload holding a tag id and a device id, both init-only.
 */
using System;

namespace DrareRio.Events
{
    public class TagRefusedEventArgs : EventArgs
    {
        public string TagId { get; init; }
        public string DeviceId { get; init; }
    }
}
