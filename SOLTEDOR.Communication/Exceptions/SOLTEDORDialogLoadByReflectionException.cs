/*
 * Dialog exception without fields of its own. Every constructor forwards the message, inner
 * exception or serialization data to SOLTEDORDialogException, so an underlying reflection error
 * can be kept as the inner exception. Handlers of the dialog base type also catch it.
 */
using System;
using System.Runtime.Serialization;
using SOLTEDOR.Dialogs;

namespace SOLTEDOR.Communication.Exceptions
{
    [Serializable]
    public class SOLTEDORDialogLoadByReflectionException : SOLTEDORDialogException
    {
        public SOLTEDORDialogLoadByReflectionException()
        {
        }

        public SOLTEDORDialogLoadByReflectionException(string message) : base(message)
        {
        }

        public SOLTEDORDialogLoadByReflectionException(string message, Exception innerException) : base(message, innerException)
        {
        }
        
        protected SOLTEDORDialogLoadByReflectionException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
