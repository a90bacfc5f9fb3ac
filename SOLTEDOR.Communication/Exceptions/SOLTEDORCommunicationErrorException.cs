/*
 * Wraps an error code returned by the box during data exchange in a communication exception.
 * Generate is the usual entry point. It builds the message from the code's number and enum name,
 * and it stores the code in DatenpaketFehlercode so handlers can branch on it without parsing
 * text.
 */
using System;
using System.Runtime.Serialization;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Communication.Exceptions
{
    /// <summary>
    /// Error occured during Dataexchange with SOLTEDOR-Box.
    /// </summary>
    [Serializable]
    public class SOLTEDORCommunicationErrorException : SOLTEDORCommunicationException
    {
        /// <summary>
        /// Only the two-argument constructor and Generate set this; the other constructors leave it
        /// at the enum's default value.
        /// </summary>
        public DatenpaketFehlercode DatenpaketFehlercode { get; set; }

        public SOLTEDORCommunicationErrorException(DatenpaketFehlercode datenpaketFehlercode, String message)
            : base(message)
        {
            DatenpaketFehlercode = datenpaketFehlercode;
        }

        public SOLTEDORCommunicationErrorException()
        {
        }

        public SOLTEDORCommunicationErrorException(String message)
            : base(message)
        {

        }

        public SOLTEDORCommunicationErrorException(String message, Exception innerException)
            : base(message, innerException)
        {

        }
        
        protected SOLTEDORCommunicationErrorException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        /// <summary>
        /// Generates the specified fehlercode.
        /// </summary>
        /// <param name="fehlercode">The fehlercode.</param>
        public static SOLTEDORCommunicationErrorException Generate(DatenpaketFehlercode fehlercode)
        {
            // GetName returns null for a value with no named member, and Format then prints an
            // empty name, so the number in the message is the reliable part.
            string fehlerString = Enum.GetName(typeof(DatenpaketFehlercode), fehlercode);
            string message = String.Format("Es wurde Fehlercode {0} ({1}) zurückgegeben.", (int)fehlercode, fehlerString);
            return new SOLTEDORCommunicationErrorException(fehlercode, message);
        }
    }
}
