namespace DrareRio.Entities
{
    using System.Globalization;
    using GarmeBex.Entities;

    /// <summary>
    /// Device record for an RFNM product; adds only its display text.
    /// </summary>
    public class RfnmEntity : DeviceEntity
    {
        public RfnmEntity(Device element) : base(element)
        {
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        public override string ToString()
        {
            // Invariant culture keeps the text independent of the user's locale.
            return string.Format(CultureInfo.InvariantCulture, "RFNM {0}", this.Id);
        }
    }
}
