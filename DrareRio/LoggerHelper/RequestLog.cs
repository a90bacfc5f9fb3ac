/*
 * Writes a fixed info-level message through the Seal logger when a connection closes.
 */
namespace DrareRio.LoggerHelper
{
    public class RequestLog
    {
        public static void ConnectionClosed()
        {
            Seal.Logging.Logger.Info("Connection closed."); 
        }
    }
}
