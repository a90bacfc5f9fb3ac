/** Exceptions */
using System;
using System.Runtime.Serialization;
using System.Security;

namespace Soltedor.Communication.BluetoothDongle
{
    /// <summary>
    /// Ble connection initialization failed exception.
    /// </summary>
    [Serializable]
    public class BleConnectionInitializationFailedException : SoltedorBluetoothDongleException
    {
        /// <summary>
        /// Bluetooth connection initialization failed exception.
        /// </summary>
        /// <param name="message"> Message. </param>
        public BleConnectionInitializationFailedException(string message) : base(message)
        { }

        /// <summary>
        /// Keeps the causing exception together with the message by handing both to the base
        /// constructor.
        /// </summary>
        public BleConnectionInitializationFailedException(string message, Exception innerException) : base(message, innerException)
        { }

        /// <summary>
        /// No message is supplied here, so any message text comes from the base class constructors.
        /// </summary>
        public BleConnectionInitializationFailedException()
        { }

        #region Ctor (Algemene Junk)
        // Ctor nodig voor serialisatie en deserialisatie.
        [SecuritySafeCritical]
        protected BleConnectionInitializationFailedException(SerializationInfo info, StreamingContext context) : base(info, context) { }
        #endregion Ctor (Algemene Junk)
    }
}
