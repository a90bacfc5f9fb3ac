/*
 * Formats an ACM device as text. ToString fills the "DevicesToStringACM" resource template with
 * the device's name, ids, coupled and online flags, firmware, proof strength and access mode.
 */
namespace DrareRio.Entities
{
    public class AcmEntity : DeviceEntity
    {
        public override string ToString()
        {
            return string.Format((string)Resources.StringResource.TryFindResource("DevicesToStringACM"),
                Data.Name,
                Data.Id,
                Data.TypeId,
                Data.State.IsCoupled,
                Data.State.IsOnline,
                Data.State.Firmware,
                Data.State.ProofStrength,
                Data.Details.AccessMode);
        }
    }
}
