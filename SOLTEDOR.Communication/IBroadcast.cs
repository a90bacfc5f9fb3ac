/*
 * Waiting for a broadcast reply within a limit in seconds, plus start and finish notifications.
 */
namespace SOLTEDOR.Communication
{
	public interface IBroadcaster
	{
		BroadcastResponse WaitForBroadcast(int seconds);
	}

	public interface IBroadcastObserver
	{
		void WaitingForBroadcastsStarted();
		void WaitingForBroadcastsFinished();
	}
}
