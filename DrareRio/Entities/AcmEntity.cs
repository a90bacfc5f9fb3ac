namespace DrareRio.Entities
{
    using System.Globalization;
    using GarmeBex.Entities;

    /// <summary>
    /// Device record for a product of type ACM; adds nothing beyond the base except its display
    /// text.
    /// </summary>
    public class AcmEntity : DeviceEntity
    {
        public AcmEntity(Device element)
            : base(element)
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
            return string.Format(CultureInfo.InvariantCulture, "ACM {0}", this.Id);
        }
    }
}
