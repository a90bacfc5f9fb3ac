using SOLTEDOR.Dialogs;

namespace SOLTEDOR.Communication.Keys
{
    /// <summary>
    /// One row of the key table. Either PrivateKey or SharedKey may be null.
    /// </summary>
    public class DeviceKeyLine
    {
        /// <summary>
        /// Device addresses to/from we range the key.
        /// </summary>
        public SoltedorAddress DeviceAddress { get; set; }
        /// <summary>
        /// Source address of request.
        /// </summary>
        public SoltedorAddress SourceAddress { get; set; }
        /// <summary>
        /// Shared secret which won't be changed when another deviceAddress is sent.
        /// </summary>
        public CryptoKey SharedKey { get; set; }
        /// <summary>
        /// Private key will be changed when another deviceAddress.
        /// </summary>
        public CryptoKey PrivateKey { get; set; }
    }
}
