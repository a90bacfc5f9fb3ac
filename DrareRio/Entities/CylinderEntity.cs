namespace DrareRio.Entities
{
    using System.Globalization;
    using GarmeBex.Entities;

    /// <summary>
    /// Device record that also keeps its battery level as the text received from the device data.
    /// </summary>
    public class CylinderEntity : DeviceEntity
    {
        public CylinderEntity(Device element)
            : base(element)
        {
            // The base constructor runs RefreshDevice first, and the override also sets this; both
            // paths assign the same value.
            this.BatteryLevel = element.BatteryLevel;
        }

        public string BatteryLevel { get; private set; }

        public override void RefreshDevice(Device element)
        {
            // Base runs first so that a null element throws before BatteryLevel is read.
            base.RefreshDevice(element);
            this.BatteryLevel = element.BatteryLevel;
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        public override string ToString()
        {
            return string.Format(CultureInfo.InvariantCulture, "Cylinder {0}", this.Id);
        }
    }
}
