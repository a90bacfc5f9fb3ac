/*
 * Communication exception that records the StatusCode carried by a response. Only the StatusCode
 * constructor sets the property. It passes no message, so Message falls back to the default text
 * of Exception. The other constructors leave StatusCode at the enum's default value.
 */
using System;
using System.Runtime.Serialization;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Communication.Exceptions
{
    [Serializable]
    public class SOLTEDORResponseStatusException : SOLTEDORCommunicationException
    {
        /// <summary>
        /// Gets or sets the status code.
        /// </summary>
        /// <value>
        /// The status code.
        /// </value>
        public StatusCode StatusCode { get; set; }

        public SOLTEDORResponseStatusException()
        {
        }

        public SOLTEDORResponseStatusException(StatusCode statusCode)
        {
            StatusCode = statusCode;
        }

        public SOLTEDORResponseStatusException(string message)
            : base(message)
        {
        }

        public SOLTEDORResponseStatusException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
        
        protected SOLTEDORResponseStatusException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
