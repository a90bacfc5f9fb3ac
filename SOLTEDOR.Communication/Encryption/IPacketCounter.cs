/*
 * Exposes download and upload packet counters, each readable as current or next value.
 */
namespace SOLTEDOR.Communication.Encryption
{
	public interface IPacketCounter
	{
		int GetCurrentCounterDownload();

		int GetNextCounterDownload();

		int GetCurrentCounterUpload();

		int GetNextCounterUpload();
	}
}
