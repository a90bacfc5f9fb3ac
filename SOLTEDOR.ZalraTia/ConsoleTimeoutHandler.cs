using SOLTEDOR.Communication;
using System;

namespace SOLTEDOR.ZalraTia
{
    /// <summary>
    /// Console implementation of ITimeoutHandler; it never stops a retry on its own, so retries end
    /// only when the caller reaches its own retry limit.
    /// </summary>
    public class ConsoleTimeoutHandler : ITimeoutHandler
    {
        /// <summary>
        /// Should be called after the communier received enough packets or has some error
        /// Could be used to stop and release your UI thread after the communier finished
        /// </summary>
        public void CompletedNotification()
        {
            //Do nothing. Console only reacts on key press from other thread / class
        }

        /// <summary>
        /// Called when the communier is bored and needs an answer from you
        /// </summary>
        /// <param name="retryNumber">Current number of retries</param>
        /// <param name="retryMax">Maximum retries this instance will attempt</param>
        /// <returns>True if this communier should try again, false to terminate the communication</returns>
        public bool RetryNotification(int retryNumber, int retryMax)
        {
            Console.Beep();
            // The previous color is saved so the red warning does not leak into later console
            // output.
            ConsoleColor c = Console.ForegroundColor;
            Console.ForegroundColor = ConsoleColor.Red;
            Console.WriteLine(String.Format("Error: Please wake up the device! ({0}/{1})", retryNumber, retryMax));
            Console.ForegroundColor = c;
            // Always returns true, so the user gets a beep and a red prompt on every retry instead
            // of the dialog being aborted.
            return true;
                        
        }
    }
}
