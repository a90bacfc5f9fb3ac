using System;
using System.Runtime.InteropServices;

namespace FendeLor
{
    /// <summary>
    /// The ConsoleHooks class enables you to define a specific handler
    /// that will be called when the user closes the console while your process
    /// is running, as well as when the user logs off or the system shuts down.
    /// This gives your code an opportunity to perform clean up before the process
    /// is terminated.
    /// </summary>
    /// <example>
    /// <code lang="C#">
    /// class MainClass
    /// {
    ///     static ConsoleHooks.HandlerRoutine ctrl_handler = new ConsoleHooks.HandlerRoutine(OnProcessExit);
    ///     public static void Main(string[] args)
    ///     {
    ///         ConsoleHooks.SetConsoleCtrlHandler(ctrl_handler, true);
    ///         
    ///         while (true);
    ///     }
    ///
    ///    static bool OnProcessExit (ConsoleHooks.CtrlTypes CtrlType)
    ///     {
    ///         switch(CtrlType)
    ///         {
    ///             case ConsoleHooks.CtrlTypes.CTRL_C_EVENT:
    ///                 Console.WriteLine("User pressed CTRL+C.");
    ///                 break;
    ///             case ConsoleHooks.CtrlTypes.CTRL_BREAK_EVENT:
    ///                 Console.WriteLine("User pressed CTRL+BREAK.");
    ///                 break;
    ///             case ConsoleHooks.CtrlTypes.CTRL_CLOSE_EVENT:
    ///                 Console.WriteLine("User has closed the console window.");
    ///                 break;
    ///             case ConsoleHooks.CtrlTypes.CTRL_LOGOFF_EVENT:
    ///                 Console.WriteLine("User has logged off.");
    ///                 break;
    ///             case ConsoleHooks.CtrlTypes.CTRL_SHUTDOWN_EVENT:
    ///                 Console.WriteLine("User initiated system shutdown.");
    ///                 break;
    ///         }
    ///         Thread.Sleep(5000);
    ///         return false;
    ///     }
    /// }
    /// </code>
    /// </example>
    public class ConsoleHooks
    {
        ///<summary>Argument type that your handler will receive</summary>
        public enum CtrlTypes
        {
            /// <summary>
            /// These values must match the control codes the OS passes to the handler: 0, 1 and 2,
            /// then logoff 5 and shutdown 6. Values 3 and 4 are unused.
            /// </summary>
            CTRL_C_EVENT = 0,
            CTRL_BREAK_EVENT,
            CTRL_CLOSE_EVENT,
            CTRL_LOGOFF_EVENT = 5,
            CTRL_SHUTDOWN_EVENT
        }

        /// <summary>
        /// Your event handler function must follow this signature
        /// </summary>
        /// <param name="CtrlType">The event thrown by the system</param>
        /// <returns>True if you have completed your cleanup. False will give control to the next handler in the process or for windows to take it until the timeout period runs out (5 seconds).</returns>
        public delegate bool HandlerRoutine(CtrlTypes CtrlType);

        /// <summary>
        /// Registers your function to be called on Console events.
        /// This function insert your custom handler at the front of the list.
        /// </summary>
        /// <param name="Handler">Delegate to your handler function</param>
        /// <param name="Add">true to add the handler, false to remove the handler</param>
        /// <returns>True if the handler was run</returns>
        [DllImport("Kernel32")]
        public static extern bool SetConsoleCtrlHandler(HandlerRoutine Handler, bool Add);
    }
}
