/*
 * Transport that sends one packet, optionally awaits the response, and can disconnect.
 */
using SOLTEDOR.Dialogs.Packet;

namespace SOLTEDOR.Communication.NetworkLayer
{
	public interface IDeviceSender
	{
		SoltedorResponse SendRequest(SoltedorPacket packet, bool waitForResponse = true);

		void Disconnect();
	}
}
