using SOLTEDOR.Communication.Encryption;
using SOLTEDOR.Communication.Keys;
using SOLTEDOR.Communication.NetworkLayer;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;

namespace SOLTEDOR.Communication.Connection
{
	/// <summary>
	/// Creates a connection to a Device in the SOLTEDOR Network.
	/// </summary>
	public class DeviceConnectionFactory
	{
		private IKeyProvider KeyProvider;

		public DeviceConnectionFactory(IKeyProvider keyProvider)
		{
			KeyProvider = keyProvider;
		}

		public IDeviceConnection CreateConnection(IDeviceEncryption encryption, IDeviceSender sender)
		{
			return new DeviceConnectionBase(encryption, sender);
		}

		/// <summary>
		/// Create a connection to a physical Device in the network
		/// </summary>
		/// <param name="sourceAddress">The address of the PC.</param>
		/// <param name="alive">The Alive Information presented by the Device.</param>
		/// <param name="sender">The Network Connection to the Device.</param>
		/// <returns>A device connection ready for communication.</returns>
		public IDeviceConnection CreateConnection(SoltedorAddress sourceAddress, AliveResponse alive, IDeviceSender sender)
		{
			var deviceRouting = CreateRoutingFromAlive(sourceAddress, alive);

			var device = new SoltedorDevice()
			{
				Routing = deviceRouting,
				Version = (VersionMajorMinor)"2.6"
			};

			// Encryption is set up after the routing, because it reads the device's routing keys
			// and counters.
			var deviceEncryption = CreateEncryption(sourceAddress, device);

			var connection = CreateConnection(deviceEncryption, sender);
			connection.Device = device;
			return connection;
		}

		public static SoltedorCommunicationEncryption CreateEncryption(SoltedorAddress sourceAddress, SoltedorDevice device)
		{
			var e = new SoltedorCommunicationEncryption();

			e.InitEncryption(sourceAddress, device);

			return e;
		}

		/// <summary>
		/// The packet counters start from the download and upload counts in the announcement, so
		/// the next packets continue where the device left off.
		/// </summary>
		public SoltedorRouting CreateRoutingFromAlive(SoltedorAddress sourceAddress, AliveResponse alive)
		{
			var routing = new SoltedorRouting();

			var sharedKey = KeyProvider.GetSharedKey(sourceAddress, alive.TypUID, alive.PublicKey);

			routing.Address = alive.TypUID;
			routing.Counter = new SimpleInMemoryPaketCounter(alive.DownloadCount, alive.UploadCount);
			routing.PublicKey = (CryptoKey)alive.PublicKey;
			routing.SharedKey = sharedKey;
			routing.Crypto = alive.Crypto;
			routing.Nonce = alive.Nonce;
			routing.Signature = alive.Signatur;

			return routing;
		}
	}
}
