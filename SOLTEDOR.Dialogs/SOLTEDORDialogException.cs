/*
 * An exception type that adds no fields of its own; it offers the usual constructors for a message
 * and an inner exception, plus one for serialization.
 */
using System;

namespace SOLTEDOR.Dialogs
{
    [Serializable]
    public class SOLTEDORDialogException : Exception
    {

        public SOLTEDORDialogException()
        { }

        public SOLTEDORDialogException(string message)
            : base(message)
        { }

        public SOLTEDORDialogException(string message, Exception innerException)
            : base(message, innerException)
        { }

        /// <summary>
        /// Rebuilds the exception from serialized data. The base class restores the message and the
        /// inner exception.
        /// </summary>
        protected SOLTEDORDialogException(
            System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context)
            : base(info, context) { }
    }
}
