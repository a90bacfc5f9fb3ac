using System;
using System.Runtime.Serialization;
using SOLTEDOR.Dialogs;

namespace SOLTEDOR.Communication.Exceptions
{
    /// <summary>
    /// Internal type, so callers outside this assembly see it through SOLTEDORDialogException or a
    /// wider base type.
    /// </summary>
    [Serializable]
    internal class SOLTEDORDialogNotDefinedException : SOLTEDORDialogException
    {
        /// <summary>
        /// Gets or sets the key.
        /// </summary>
        /// <value>
        /// The key.
        /// </value>
        public int Key { get; set; }

        /// <summary>
        /// Gets or sets the command.
        /// </summary>
        /// <value>
        /// The command.
        /// </value>
        public byte Command { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is response.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is response; otherwise, <c>false</c>.
        /// </value>
        public bool IsResponse { get; set; }

        /// <summary>
        /// Leaves Command, Key and IsResponse at 0 and false, which reads the same as command 0x00
        /// as a request.
        /// </summary>
        public SOLTEDORDialogNotDefinedException()
            : base()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SOLTEDORDialogNotDefinedException" /> class.
        /// </summary>
        public SOLTEDORDialogNotDefinedException(string message)
            : base(message)
        {

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SOLTEDORDialogNotDefinedException" /> class.
        /// </summary>
        /// <param name="command">The command.</param>
        /// <param name="isResponse">if set to <c>true</c> [is response]; otherwise, <c>false</c>.</param>
        /// <param name="key">The key.</param>
        public SOLTEDORDialogNotDefinedException(byte command, bool isResponse, int key)
            : base(string.Format("The SOLTEDORDialog for Command: 0x{0:X2}, IsResponse: {1}, resulting in Key: 0x{2:X} is not specified. Please define it in Soltedor.Communication.dll", command, isResponse, key))
        {
            // The message pads Command to two hex digits and Key not at all: command 0x05 and key
            // 0x1A5 give "0x05" and "0x1A5".
            Command = command;
            IsResponse = isResponse;
            Key = key;
        }

        public SOLTEDORDialogNotDefinedException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
        
        /// <summary>
        /// The three properties are not serialized, so after deserialization only the message text
        /// still holds them.
        /// </summary>
        protected SOLTEDORDialogNotDefinedException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
