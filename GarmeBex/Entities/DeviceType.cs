/*
 * Nine device-type identifier strings.
 */
namespace GarmeBex.Entities
{
    /// <summary>
    /// Kinds of device
    /// </summary>
    public static class DeviceType
    {
        public const string Acm = "ACM";
        public const string Rfnm = "RFNetManager";
        public const string Cylinder = "ENIQCylinder";
        public const string Guardian = "ENIQGuardian";
        /// <summary>
        /// PROV2's value carries no V2 suffix, unlike RfnmV2 and AcmV2.
        /// </summary>
        public const string PROV2 = "ENIQPro";
        public const string Guard = "ENIQGuard";
        public const string Loq = "ENIQLoq";
        public const string RfnmV2 = "RFNetManagerV2";
        /// <summary>
        /// The version suffix is cased differently here, with a lowercase v, whereas RfnmV2 uses an
        /// uppercase V.
        /// </summary>
        public const string AcmV2 = "ACMv2";
    }
}
