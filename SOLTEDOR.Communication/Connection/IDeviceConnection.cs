/*
 * Contract shared by the base connection and its wrappers: send a dialog, manage observers,
 * disconnect and dispose.
 */
using System;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Communication.Connection
{
	public interface IDeviceConnection : IDisposable
	{
		SoltedorDevice Device { get; set; }

		SoltedorDialog SendDialog(SoltedorDialog dialog, bool waitForResponse = true);

		void RegisterObserver(ICommunicationObserver observer);

		void UnregisterObserver(ICommunicationObserver observer);

		void Disconnect();
	}
}
