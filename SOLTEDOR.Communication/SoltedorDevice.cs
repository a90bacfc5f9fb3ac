namespace SOLTEDOR.Communication
{
    using System;

    using SOLTEDOR.Enums.Firmware;

    /// <summary>
    /// SOLTEDOR device routing object to which to route dialogs. Contains a device description associated with its route, shared secret, packet counter and packet type.
    /// </summary>
    [Serializable]
    public class SoltedorDevice
    {
        /// <summary>
        /// The SOLTEDOR device routing.
        /// </summary>
        public SoltedorRouting Routing { get; set; }

        /// <summary>
        /// The device CPU id.
        /// </summary>
        public byte[] DeviceCpuId { get; set; }

        /// <summary>
        /// The device version.
        /// </summary>
        public VersionMajorMinor Version {get; set;}

        public Boolean IsCoupled
        {
            // Coupled only when both encryption and reliable packets are on, for example Crypto=1,
            // Nonce=1 and Signature=1.
            get { return this.Routing.PacketType == (PacketType.EncryptedData | PacketType.ReliablePacket); }
        }

    }
}
