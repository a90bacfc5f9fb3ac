/*
 * Device entity with no added behaviour, using only the base DeviceEntity members.
 */
namespace DrareRio.Entities
{
    using GarmeBex.Entities;

    public class UnknownEntity : DeviceEntity
    {
        public UnknownEntity(Device element)
            : base(element)
        {
        }
    }
}
