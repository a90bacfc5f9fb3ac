/*
 * Declares an exception type that adds no members of its own and passes each constructor's
 * arguments straight to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace Soltedor.Communication.BluetoothDongle
{
    [Serializable]
    public class SoltedorBluetoothDongleException : Exception
    {
        public SoltedorBluetoothDongleException() { }
        public SoltedorBluetoothDongleException(string message) : base(message) { }
        public SoltedorBluetoothDongleException(string message, Exception innerException) : base(message, innerException) { }
        /// <summary>
        /// Rebuilds the exception from serialized data; it works together with the Serializable
        /// attribute above.
        /// </summary>
        protected SoltedorBluetoothDongleException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }
}
