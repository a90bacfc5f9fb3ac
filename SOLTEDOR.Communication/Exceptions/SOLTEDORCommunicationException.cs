/*
 * Base for the error-code, packet and response-status exceptions, so one catch covers box
 * data-exchange failures. It adds no state, and each constructor only forwards to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace SOLTEDOR.Communication.Exceptions
{
    [Serializable]
    public class SOLTEDORCommunicationException : Exception
    {
        public SOLTEDORCommunicationException()
        {
        }

        public SOLTEDORCommunicationException(String message)
            : base(message)
        {
        }

        public SOLTEDORCommunicationException(String message, Exception innerException)
            : base(message, innerException)
        {
        }
        
        protected SOLTEDORCommunicationException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
