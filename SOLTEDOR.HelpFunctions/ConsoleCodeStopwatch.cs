using NLog;
using System;

namespace SOLTEDOR.HelpFunctions.Tools
{
    /// <summary>
    ///     Can be used in a using block to print elapsed time when a code block finished.
    /// </summary>
    public class ConsoleCodeStopwatch : CodeStopwatch
    {
        #region Private Field(s)

        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        #endregion Private Field(s)

        #region Constructor(s)

        /// <summary>
        ///     Create and start a new stopwatch.
        /// </summary>
        /// <param name="name">The name of the code part to benchmark.</param>
        public ConsoleCodeStopwatch(string name)
            : base(name)
        {
        }

        #endregion Constructor(s)

        #region Private Methods

        /// <summary>
        ///     Print the specified message to the console.
        /// </summary>
        /// <param name="message">The message to write to the console.</param>
        protected override void PrintMessage(string message)
        {
            // This ignores the DebugOutput flag and always writes, so interval and finish messages
            // reach the console in any build.
            Console.WriteLine(message);
        }

        #endregion Private Methods
    }
}
