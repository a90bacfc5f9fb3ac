using System;
using System.Diagnostics;

namespace SOLTEDOR.HelpFunctions.Tools
{
    /// <summary>
    ///     Can be used in a using block to print elapsed time when a code block finished.
    /// </summary>
    public class CodeStopwatch : IDisposable
    {
        #region Public/Protected Field(s)

        protected string Name;
        protected Stopwatch Watch;

        protected bool DebugOutput;

        #endregion Public/Protected Field(s)

        #region Constructor(s)

        /// <summary>
        ///     Create and start a new stopwatch.
        /// </summary>
        /// <param name="name">The name of the code part to benchmark.</param>
        /// <param name="debug">TRUE: Print messages to the debug output.</param>
        public CodeStopwatch(string name, bool debug = true)
        {
            Name = name;
            DebugOutput = debug;

            Watch = new Stopwatch();
            Watch.Start();
        }

        #endregion Constructor(s)

        #region Public Methods

        /// <summary>
        ///     An Interval event can be used to print an elapsed time.
        /// </summary>
        /// <param name="intervalName">The name of the interval event.</param>
        public void PrintInterval(string intervalName)
        {
            // Elapsed is measured from construction, not from the previous interval, and the watch
            // keeps running.
            var finishMessage = string.Format("CodeStopwatch | {0} interval {1} at Time: {2}", Name, intervalName, Watch.Elapsed);
            PrintMessage(finishMessage);
        }

        /// <summary>
        ///     Finish the current measuring and print the time.
        /// </summary>
        public void Finish()
        {
            // Stopping first fixes Elapsed, so the printed time is final and a repeated Finish
            // prints the same value.
            Watch.Stop();
            var finishMessage = string.Format("CodeStopwatch | {0} finished. Time: {1}", Name, Watch.Elapsed);
            PrintMessage(finishMessage);
        }

        /// <summary>
        ///     Standard Dispose method that calls <see cref="Dispose(bool)"/> and framework specific GC methods.
        ///     Can be ignored if no using block is used.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        ///     Standard Dispose method. Automatically calls the Finish methode to stop the
        ///     time measuring and print the elapsed time.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // With false, nothing is stopped or printed.
            if (!disposing)
                return;

            Finish();
            // After disposal any further call to PrintInterval, Finish or Dispose fails on the
            // null watch, so the instance must not be used again.
            Watch = null;
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        ///     Print the specified message to the debug output.
        ///     Can be overridden by derived classes.
        /// </summary>
        /// <param name="message">The message to print.</param>
        protected virtual void PrintMessage(string message)
        {
            // When debug is false the base class prints nothing. Debug.WriteLine only produces
            // output in builds where DEBUG is defined.
            if (DebugOutput)
                System.Diagnostics.Debug.WriteLine(message);
        }

        #endregion Private Methods
    }
}
