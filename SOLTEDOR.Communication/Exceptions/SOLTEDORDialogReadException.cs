/*
 * Dialog exception for read failures that stores nothing beyond message and inner exception. The
 * constructors forward to SOLTEDORDialogException, and the protected one lets serialization
 * rebuild an instance.
 */
using System;
using System.Runtime.Serialization;
using SOLTEDOR.Dialogs;

namespace SOLTEDOR.Communication.Exceptions
{
    [Serializable]
    public class SOLTEDORDialogReadException : SOLTEDORDialogException
    {
        public SOLTEDORDialogReadException()
        {
        }

        public SOLTEDORDialogReadException(string message) : base(message)
        {
        }

        public SOLTEDORDialogReadException(string message, Exception innerException) : base(message, innerException)
        {
        }
        
        protected SOLTEDORDialogReadException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
