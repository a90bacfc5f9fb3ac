/*
 * Guardian entity that inherits the cylinder battery handling and changes only ToString, which
 * fills the "DevicesToStringGuardian" template with name, ids, state, firmware, access mode and
 * battery.
 */
using GarmeBex.Entities;

namespace DrareRio.Entities
{
    public class GuardianEntity : CylinderEntity
    {
        public override string ToString()
        {
            return string.Format((string)Resources.StringResource.TryFindResource("DevicesToStringGuardian"),
                Data.Name,
                Data.Id,
                Data.TypeId,
                Data.State.IsCoupled,
                Data.State.IsOnline,
                Data.State.Firmware,
                Data.Details.AccessMode,
                Battery);
        }
    }
}
