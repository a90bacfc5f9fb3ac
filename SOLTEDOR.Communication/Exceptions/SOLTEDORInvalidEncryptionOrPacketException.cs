/*
 * Communication exception for data that cannot be decrypted or parsed as a valid packet, with no
 * fields of its own, so catching SOLTEDORCommunicationException also catches it. Each constructor
 * forwards to that base, keeping any inner exception from the failed step.
 */
using System;
using System.Runtime.Serialization;

namespace SOLTEDOR.Communication.Exceptions
{
    /// <summary>
    /// Fehlerhafte Verschlüsselung oder ungültiges Paket.
    /// </summary>
    [Serializable]
    public class SOLTEDORInvalidEncryptionOrPacketException : SOLTEDORCommunicationException
    {
        public SOLTEDORInvalidEncryptionOrPacketException()
        {
        }

        public SOLTEDORInvalidEncryptionOrPacketException(string message)
            : base(message)
        {
        }

        public SOLTEDORInvalidEncryptionOrPacketException(string message, Exception inner)
            : base(message, inner)
        {
        }
        
        protected SOLTEDORInvalidEncryptionOrPacketException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
