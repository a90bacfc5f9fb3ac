using System;

namespace FendeLor
{
    /// <summary>
    /// Event handler arguments
    /// </summary>
    public class JobExceptionThrownEventArgs : EventArgs
    {
        /// <summary>
        /// The job exception
        /// </summary>
        private Exception _jobException;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="e"></param>
        public JobExceptionThrownEventArgs(Exception e)
        {
            // The exception is stored as given; a null argument is kept as null, so handlers
            // reading JobException must allow for it.
            JobException = e;
        }

        /// <summary>
        /// Getter only accesses to _jobException
        /// </summary>
        public Exception JobException
        {
            get
            {
                return _jobException;
            }

            // The setter is private so the exception cannot be replaced after the arguments are
            // handed to subscribers.
            private set
            {
                _jobException = value;
            }
        }
    }
}
