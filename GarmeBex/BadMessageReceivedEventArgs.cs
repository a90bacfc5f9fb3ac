using System;

namespace GarmeBex
{
    public class BadMessageReceivedEventArgs : EventArgs
    {
        /// <summary>
        /// Internal, so only this assembly creates these; message is stored as given, null
        /// included.
        /// </summary>
        internal BadMessageReceivedEventArgs(string message)
        {
            Message = message;
        }
        public string Message
        {
            // Private setter keeps Message fixed after construction.
            get; private set;
        }
    }
}
