/*
 * Groups several device connections behind one IDeviceConnection: dialogs go only to the first
 * added connection, while observer, disconnect and dispose calls fan out to all of them.
 */
using System;
using System.Collections.Generic;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Communication.Connection
{
	public class DeviceConnectionSwitcher : IDeviceConnection
	{
		public IList<IDeviceConnection> Connections = new List<IDeviceConnection>();

		public SoltedorDevice Device { get; set; }

		public void AddConnection(IDeviceConnection connection, SoltedorDialogAccessRightFlags connectionRights)
		{
			Connections.Add(connection);
		}

		/// <summary>
		/// Disposes every connection and empties the list, so the switcher owns the connections
		/// added to it.
		/// </summary>
		public void Dispose()
		{
			foreach (var deviceConnection in Connections)
			{
				deviceConnection.Dispose();
			}

			Connections.Clear();

			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Only connections already added receive the observer; later additions do not.
		/// </summary>
		public void RegisterObserver(ICommunicationObserver observer)
		{
			foreach (var deviceConnection in Connections)
			{
				deviceConnection.RegisterObserver(observer);
			}
		}

		/// <summary>
		/// Returns the first connection's reply; with no connections, null is returned.
		/// </summary>
		public SoltedorDialog SendDialog(SoltedorDialog dialog, bool waitForResponse = true)
		{
			foreach (var connection in Connections)
			{
				return connection.SendDialog(dialog, waitForResponse);
			}

			return null;
		}

		public void UnregisterObserver(ICommunicationObserver observer)
		{
			foreach (var deviceConnection in Connections)
			{
				deviceConnection.UnregisterObserver(observer);
			}
		}

		public void Disconnect()
		{
			foreach (var connection in Connections)
			{
				connection.Disconnect();
			}
		}
	}
}
