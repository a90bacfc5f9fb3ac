using System;

using SOLTEDOR.Dialogs;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Communication.NetworkLayer;


namespace SOLTEDOR.Communication
{
	/// <summary>
	/// Waits for one broadcast per call and turns it into a connection, handling both coupled and
	/// uncoupled devices.
	/// </summary>
	public class SoltedorDeviceSearcher
	{
		/// <summary>
		/// Used to connect and send generic broadcast packets to.
		/// The returned connection might not be functional as the type of the device is not known.
		/// </summary>
		private IBroadcaster Broadcaster { get; set; }
		private DeviceConnectionFactory ConnectionFactory { get; set; }
		private IDeviceSender Sender { get; set; }

		public SoltedorDeviceSearcher(IBroadcaster broadcaster, IDeviceSender sender, DeviceConnectionFactory connectionFactory)
		{
			Sender = sender;
			ConnectionFactory = connectionFactory;
			Broadcaster = broadcaster;
		}

		public DeviceSearchResult SearchDevice(SoltedorAddress sourceAddress, int timeout, Func<BroadcastResponse, bool> deviceFilter = null)
		{
			// Returns null when no broadcast arrives within the timeout or when the filter rejects
			// the broadcast.
			var broadcastResponse = Broadcaster.WaitForBroadcast(timeout);
			if(broadcastResponse == null)
			{
				return null;
			}

			bool deviceFound = true;
			if (deviceFilter != null)
			{
				deviceFound = deviceFilter(broadcastResponse);
			}
			if (!deviceFound)
			{
				return null;
			}

			// If the device is not yet coupled to the system
			// Set the source address to the broadcast address
			// The device will be moved to the given address afterwards
			if (broadcastResponse.AliveResponse.Crypto == 0
				&& sourceAddress.AddressType == broadcastResponse.DestinationAddress.AddressType
				&& broadcastResponse.DestinationAddress.IsBroadcastAddress())
			{
				// From here on the device is addressed through its broadcast destination rather
				// than the caller's address.
				sourceAddress = broadcastResponse.DestinationAddress;
			}

			var aliveResponse = broadcastResponse.AliveResponse;
			// The address types still differ, so an alive request over a provisional connection
			// syncs the address and replaces the broadcast alive data.
			if (broadcastResponse.DestinationAddress.AddressType != sourceAddress.AddressType)
			{
				var initialConnection = ConnectionFactory.CreateConnection(sourceAddress, broadcastResponse.AliveResponse, Sender);

				// HACK: We control 3 devices where the TypUID is pre-programmed with zehntel addresses
				// Means: AliveRequest is necessary to sync address between device->master
				var aliveRequest = new AliveRequest()
				{
					Handling = HandlingFlags.DEACTIVATE_SLEEP_MODE,
					TypUID = broadcastResponse.SourceAddress,
					PacketType = PacketType.SEND_WITHOUT_RESPONSE,
					Timeout = 30,
				};

				// A reply that is not an AliveResponse leaves aliveResponse null, and the
				// connection below is built with it.
				aliveResponse = initialConnection.SendDialog(aliveRequest, true) as AliveResponse;
			}

			var connection = ConnectionFactory.CreateConnection(sourceAddress, aliveResponse, Sender);


			// Sends an acknowledged request; a null reply leaves the device version unchanged.
			RequestFirmwareVersionAndSetInDevice(connection);

			return new DeviceSearchResult()
			{
				Connection = connection,
				Alive = aliveResponse,
				AliveDestinationAddress = broadcastResponse.DestinationAddress
			};
		}

		public DeviceSearchResult SearchAnyDevice(int timeout, Func<BroadcastResponse, bool> deviceFilter = null)
		{
			var broadcastResponse = Broadcaster.WaitForBroadcast(timeout);
			if(broadcastResponse == null)
			{
				return null;
			}

			bool deviceFound = true;
			if (deviceFilter != null)
			{
				deviceFound = deviceFilter(broadcastResponse);
			}
			if (!deviceFound)
			{
				return null;
			}

			var destinationAddress = broadcastResponse.DestinationAddress;
			var aliveResponse = broadcastResponse.AliveResponse;

			// No firmware request is sent here; the version is fixed to 2.7 instead.
			var matrixConnection = ConnectionFactory.CreateConnection(destinationAddress, aliveResponse, Sender);
			matrixConnection.Device.Version = new VersionMajorMinor(2, 7);

			return new DeviceSearchResult()
			{
				Connection = matrixConnection,
				Alive = aliveResponse,
				AliveDestinationAddress = broadcastResponse.DestinationAddress
			};
		}

		public DeviceSearchResult SearchUncoupledDevice(SoltedorAddress address, int timeout)
		{
			// Only broadcasts sent to this exact destination are accepted as uncoupled devices.
			var BROADCAST_ADDRESS = (SoltedorAddress)"01.FFFFFFFF";

			return SearchDevice(address, timeout, (BroadcastResponse b) =>
				{
					return object.Equals(b.DestinationAddress, BROADCAST_ADDRESS);
				});
		}

		public DeviceSearchResult SearchCoupledDevice(SoltedorAddress sourceAddress, int timeout)
		{
			return SearchDevice(sourceAddress, timeout, (BroadcastResponse b) =>
				{
					// A device counts as coupled when it announced itself to the given source
					// address.
					return object.Equals(b.DestinationAddress, sourceAddress);
				});
		}

		public DeviceSearchResult SearchCoupledDevice(SoltedorAddress sourceAddress, SoltedorAddress deviceAddress, int timeout)
		{
			return SearchDevice(sourceAddress, timeout, (BroadcastResponse b) =>
				{
					// Also requires the announcing device's own address to match, so only one
					// specific device is accepted.
					return b.DestinationAddress.Equals(sourceAddress) && b.SourceAddress.Equals(deviceAddress);
				});
		}


		/// <summary>
		/// Requests the firmware version and applies it to the connection.
		/// Note that this request requires acknowledged communication, else it fails
		/// </summary>
		/// <param name="connection">Connection of the device.</param>
		private static void RequestFirmwareVersionAndSetInDevice(IDeviceConnection connection)
		{
			// The reply is awaited even though the packet type is SEND_WITHOUT_RESPONSE.
			var versionRequest = new FirmwareVersionReadRequest { PacketType = PacketType.SEND_WITHOUT_RESPONSE };
			var firmwareVersionResponse = connection.SendDialog(versionRequest, true) as FirmwareVersionReadResponse;

			if (firmwareVersionResponse != null)
			{
				connection.Device.Version = new VersionMajorMinor(
					firmwareVersionResponse.Data.MainVersion,
					firmwareVersionResponse.Data.SubVersion);
			}
		}
	}
}
