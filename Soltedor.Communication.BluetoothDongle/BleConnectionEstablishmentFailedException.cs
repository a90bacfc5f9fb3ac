/* 
 * The BleConnectionEstablishmentFailedException class.
 */

using System;
using System.Runtime.Serialization;
using System.Security;

namespace Soltedor.Communication.BluetoothDongle
{
    /// <summary>
    /// Serializable like the disconnect exception, but here the protected deserialization
    /// constructor also carries SecuritySafeCritical and hands everything to the base type, because
    /// this class adds no state.
    /// </summary>
    [Serializable]
    public class BleConnectionEstablishmentFailedException : SoltedorBluetoothDongleException
    {
        public BleConnectionEstablishmentFailedException(string str) : base(str) { }

        public BleConnectionEstablishmentFailedException() { }
        /// <summary>
        /// Forwards both message and cause to the base, so the error that stopped establishment
        /// stays reachable as InnerException.
        /// </summary>
        public BleConnectionEstablishmentFailedException(string message, Exception innerException) : base(message, innerException) { }

        #region Ctor (Algemene Junk)
        // Ctor nodig voor serialisatie en deserialisatie.
        [SecuritySafeCritical]
        protected BleConnectionEstablishmentFailedException(SerializationInfo info, StreamingContext context) : base(info, context) { }
        #endregion Ctor (Algemene Junk)
    }
}
