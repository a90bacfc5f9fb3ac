using System;

namespace FendeLor
{
    /// <summary>
    /// Event arguments carrying a debug message
    /// </summary>
    public class DebugMessageEventArgs : EventArgs
    {
        /// <summary>
        /// The message to transmit
        /// </summary>
        private String _message;
        
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="message">The message</param>
        public DebugMessageEventArgs(String message)
        {
            // The message is stored as given, including null or empty; no trimming or validation
            // is applied.
            _message = message;
        }

        /// <summary>
        /// Only the get part of the getter
        /// </summary>
        public String Message
        {
            get
            {
                return _message;
            }

            // Private so subscribers can read the message but not rewrite it for handlers called
            // after them.
            private set
            {
                _message = value;
            }
        }
    }
}
