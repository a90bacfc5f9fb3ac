/*
 * Event arguments naming a refused tag and its device, both fixed when constructed.
 */
namespace DrareRio.Events
{
    using System;

    public class TagRefusedEventArgs : EventArgs
    {
        public TagRefusedEventArgs(string tagId, string deviceId)
        {
            this.TagId = tagId;
            this.DeviceId = deviceId;
        }

        public string TagId { get; private set; }

        public string DeviceId { get; private set; }
    }
}
