/*
 * Sends two one-off commands over a device connection. An alive trigger goes out without waiting
 * for a reply, and a logout's outcome is only logged. Neither method returns a result to the
 * caller.
 */
using NLog;

using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Communication.Exceptions;

namespace SOLTEDOR.Communication
{
	public static class DefaultRequests
	{
		private static readonly Logger logger = LogManager.GetCurrentClassLogger();

		/// <summary>
		/// Triggers the device to send an alive after the given time.
		/// This is a fire and forget command, thereby no answer is expected.
		/// </summary>
		/// <param name="connection">Device connection to send the alive trigger to.</param>
		public static void TriggerAlive(IDeviceConnection connection, PacketType type = PacketType.SWITCH_TO_MASTER)
		{
			var aliveTrigger = new AliveTriggerRequest
			{
				PacketType = type,
			};

			connection.SendDialog(aliveTrigger, false);
		}

		public static void SendLogout(IDeviceConnection connection, LogoutHandling handling = LogoutHandling.NORMAL)
		{
			var logout = new LogoutRequest
			{
				LogoutHandling = handling,
				Retries = 1,
				PacketType = PacketType.REQUEST_WITHOUT_KNOWN_ANSWER
			};

			// When the connection has no device or routing, this falls back to a
			// default-constructed address, which is used only in the log messages below.
			var deviceAddress = new SoltedorAddress();
			if (connection.Device != null
				&& connection.Device.Routing != null)
			{
				deviceAddress = connection.Device.Routing.Address;
			}

			try
			{
				// A reply with a status other than OK is only logged as a warning and does not
				// throw.
				var response = connection.SendDialog(logout, true) as LogoutResponse;
				if (response.Status == StatusCode.OK)
				{
					logger.Info("Master -> Device | Successfully sent logout to {0}.", deviceAddress);
				}
				else
				{
					logger.Warn("Master -> Device | Received error while sending logout to device {0} with status: {1}", deviceAddress, response.Status);
				}
			}
			catch (SOLTEDORCommunicationErrorException ex)
			{
				// Communication errors are logged and swallowed, so SendLogout returns normally
				// when the device does not answer. Other exceptions from SendDialog still reach
				// the caller.
				logger.Info("Master -> Device | No answer to logout command. Device {0} might be sleeping already. Device won't be waken up for logout.", deviceAddress, ex);
            }
		}
	}
}
