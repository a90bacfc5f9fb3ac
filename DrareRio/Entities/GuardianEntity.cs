namespace DrareRio.Entities
{
    using System.Globalization;
    using GarmeBex.Entities;

    /// <summary>
    /// Shares battery handling with CylinderEntity and differs only in its display text.
    /// </summary>
    public class GuardianEntity : CylinderEntity
    {
        public GuardianEntity(Device device)
            : base(device)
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
            return string.Format(CultureInfo.InvariantCulture, "Guardian {0}", this.Id);
        }
    }
}
