/*
 * Formats an RFNM device as text. ToString fills the "DevicesToStringRFNM" resource template with
 * name, ids, coupled and online flags, firmware, proof strength and access mode.
 */
namespace DrareRio.Entities
{
    public class RfnmEntity : DeviceEntity
    {
        public override string ToString()
        {
            return string.Format((string)Resources.StringResource.TryFindResource("DevicesToStringRFNM"),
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
