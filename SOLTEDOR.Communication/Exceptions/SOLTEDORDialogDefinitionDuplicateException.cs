/*
 * Dialog-level exception without extra state. Each constructor hands its message, inner exception
 * or serialization data straight to SOLTEDORDialogException, so any handler for that type also
 * catches duplicate definitions. The protected constructor lets serialization rebuild an instance.
 */
using System;
using System.Runtime.Serialization;
using SOLTEDOR.Dialogs;

namespace SOLTEDOR.Communication.Exceptions
{
    /// <summary>
    /// Kennzeichnet; dass für einen Dialog mehr als eine Definition existiert.
    /// </summary>
    [Serializable]
    public class SOLTEDORDialogDefinitionDuplicateException : SOLTEDORDialogException
    {
        public SOLTEDORDialogDefinitionDuplicateException()
        {
        }

        public SOLTEDORDialogDefinitionDuplicateException(string message)
            : base(message)
        {
        }

        public SOLTEDORDialogDefinitionDuplicateException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
        
        protected SOLTEDORDialogDefinitionDuplicateException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
