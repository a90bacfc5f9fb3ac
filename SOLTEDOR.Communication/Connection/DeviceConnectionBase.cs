/*
 * Turns a dialog into an encrypted packet, sends it through an IDeviceSender with retries, and
 * decrypts the reply back into a dialog. The public SendDialog encrypts, passes the packet to the
 * private retry loop, then acts on the error code: success is decrypted, a timeout yields an empty
 * dialog, and any other code throws. Registered observers hear of each success or timeout, and the
 * optional TimeoutHandler is consulted before every retry.
 */
using System;
using System.Threading;
using SOLTEDOR.Communication.Encryption;
using SOLTEDOR.Communication.Exceptions;
using SOLTEDOR.Communication.NetworkLayer;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using NLog;

namespace SOLTEDOR.Communication.Connection
{
	public class DeviceConnectionBase : IDeviceConnection
	{
		private static readonly Logger logger = LogManager.GetCurrentClassLogger();

		protected IDeviceSender _Sender;

		private CommunicationObserverList Observer;

		/// <summary>
		/// Encryption handler for this connection</summary>
		public IDeviceEncryption Encryption { get; set; }

		public ITimeoutHandler TimeoutHandler { get; set; }

		public SoltedorDevice Device { get; set; }

		private DeviceConnectionBase()
		{
		}

		public DeviceConnectionBase(IDeviceEncryption encryption, IDeviceSender sender)
		{
			this.Encryption = encryption;

			_Sender = sender;

			Observer = new CommunicationObserverList();
		}

		#region Private methods

		/// <summary>
		/// Sends a SoltedorDialogpacket to the device and sends it.
		/// </summary>
		/// <param name="pack">Packet to send</param>
		/// <param name="retries">Amount of retries. If an communication error occurs.</param>
		/// <param name="waittimeInMs">Wait time between each retry</param>
		/// <returns>SoltedorResponse with packet received and/or error code</returns>
		private SoltedorResponse SendDialog(SoltedorPacket pack, int retries, int waittimeInMs, bool waitForResponse = true)
		{
			SoltedorResponse response = null;

			int i;

			// Attempt 0 sends at once, and each later attempt first asks TimeoutHandler and then
			// sleeps waittimeInMs. For example, retries 3 with persistent errors runs: send,
			// notify (2,3), sleep, send, notify (3,3), sleep, send. With retries 0 or less nothing
			// is sent and null is returned.
			for (i = 0; i < retries; i++)
			{
				if (i > 0)
				{
					if (TimeoutHandler != null && !TimeoutHandler.RetryNotification(i + 1, retries))
					{
						break;
					}

					Thread.Sleep(waittimeInMs);
				}

				response = _Sender.SendRequest(pack, waitForResponse);

				// Retrying stops on success, on timeout, or when no response is awaited, so a
				// timeout is never resent; only other error codes lead to another attempt.
				if (!waitForResponse || response.Fehlercode == default(DatenpaketFehlercode) || response.Fehlercode == DatenpaketFehlercode.ERROR_TIMEOUT)
				{
					break;
				}
			}

			// Runs even when the handler cancelled the remaining retries.
			if (TimeoutHandler != null)
			{
				TimeoutHandler.CompletedNotification();
			}

			return response;
		}

		#endregion

		#region IDisposable implementation

		/// <summary>
		/// Encryption is disposed and set to null, so a second Dispose skips it and SendDialog must
		/// not be called afterwards.
		/// </summary>
		public virtual void Dispose()
		{
			if (this.Encryption != null)
			{
				this.Encryption.Dispose();
				this.Encryption = null;
			}

			GC.SuppressFinalize(this);
		}

		#endregion

		#region IDeviceConnection implementation

		/// <summary>
		/// The observer list is this connection's own, and wrapper connections forward their
		/// registrations to it.
		/// </summary>
		public void RegisterObserver(ICommunicationObserver observer)
		{
			Observer.Add(observer);
		}

		public void UnregisterObserver(ICommunicationObserver observer)
		{
			Observer.Remove(observer);
		}

		public SoltedorDialog SendDialog(SoltedorDialog dialog, bool waitForResponse = true)
		{
			var comPacket = this.Encryption.EncryptPacket(dialog);

			var response = SendDialog(comPacket, dialog.Retries, dialog.WaitTimeInMs, waitForResponse);

			SoltedorDialog resultDialog = null;

			// A timeout counts as a completed send: observers are notified and an
			// EmptySoltedorDialog is returned instead of an exception.
			if (response.Fehlercode == default(DatenpaketFehlercode) || response.Fehlercode == DatenpaketFehlercode.ERROR_TIMEOUT)
			{
				if (response.Fehlercode == default(DatenpaketFehlercode))
				{
					resultDialog = this.Encryption.DecryptPacket(response.Packet);
				}
                else
                {
	                resultDialog = new SOLTEDOR.Dialogs.EmptySoltedorDialog();
                }

				Observer.OnDialogSendSuccessful(dialog, resultDialog, comPacket, response);
			}
			else
			{
				// Observers are not notified for these errors.
				throw SOLTEDORCommunicationErrorException.Generate(response.Fehlercode);
			}

			return resultDialog;
		}

		public void Disconnect()
		{
			_Sender.Disconnect();
		}

		#endregion
	}
}
