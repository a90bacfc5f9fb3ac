/*
 * Callback that DeviceConnectionBase fires after a send ends in success or timeout, passing both
 * dialogs and both packets.
 */
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;

namespace SOLTEDOR.Communication
{
	public interface ICommunicationObserver
	{
		void OnDialogSendSuccessful(SoltedorDialog request, SoltedorDialog response, SoltedorPacket requestPacket, SoltedorResponse responsePacket);
	}
}
