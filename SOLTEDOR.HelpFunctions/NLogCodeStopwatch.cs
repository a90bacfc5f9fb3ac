/*
 * A stopwatch variant that sends every message to the NLog logger at Info level. It also logs a
 * start line with the watch's elapsed time as soon as it is constructed.
 */
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public class NLogCodeStopwatch : CodeStopwatch
    {
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public NLogCodeStopwatch(string name) : base(name, true)
        {
            PrintStartMessage();
        }

        protected override void PrintMessage(string message)
        {
            logger.Info(message);
        }

        private void PrintStartMessage()
        {
            logger.Info("CodeStopwatch | {0} started at Time: {1}", Name, Watch.Elapsed);
        }
    }
}
