/**
 * Declares the ble connection disconnect failed exception class.
 */
using System;
using System.Runtime.Serialization;

namespace Soltedor.Communication.BluetoothDongle
{
    /// <summary>
    /// Marked serializable; with the protected (SerializationInfo, StreamingContext) constructor
    /// below, instances can be rebuilt after serialization, and since this class adds no fields,
    /// only the base type's state travels.
    /// </summary>
    [Serializable]
    public class BleConnectionDisconnectFailedException : SoltedorBluetoothDongleException
    {
        public BleConnectionDisconnectFailedException() { }
        public BleConnectionDisconnectFailedException(string message) : base(message) { }
        /// <summary>
        /// Passes the underlying cause on to the base constructor so the disconnect failure keeps
        /// it as InnerException.
        /// </summary>
        public BleConnectionDisconnectFailedException(string message, Exception innerException) : base(message, innerException) { }

        #region Ctor (Algemene Junk)
        // Ctor nodig voor serialisatie en deserialisatie.
        protected BleConnectionDisconnectFailedException(SerializationInfo info, StreamingContext context) : base(info, context) { }
        #endregion Ctor (Algemene Junk)
    }
}
