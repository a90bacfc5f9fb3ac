/*
 * Retry hook: a false result from RetryNotification stops retries, and CompletedNotification
 * follows each send loop.
 */
namespace SOLTEDOR.Communication
{
	public interface ITimeoutHandler
	{
		void CompletedNotification();

		bool RetryNotification(int retryNumber, int retryMax);
	}
}
