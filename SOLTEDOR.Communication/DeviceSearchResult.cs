using SOLTEDOR.Communication.Connection;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;

namespace SOLTEDOR.Communication
{
	public class DeviceSearchResult
	{
		public IDeviceConnection Connection { get; set; }
		public AliveResponse Alive { get; set; }
		public SoltedorAddress AliveDestinationAddress { get; set; }

		/// <summary>
		/// Checks if the master is the owner of the device by checking if the address
		/// that was used until the device came alive and the address it put in the destination
		/// address is the same.
		/// </summary>
		/// <returns><c>true</c>, if device coupled to system was ised, <c>false</c> otherwise.</returns>
		public bool IsDeviceCoupledToSystem(SoltedorAddress systemAddress)
		{
			if (AliveDestinationAddress.IsMasterBroadcastAddress())
			{
				return false;
			}

			// AliveDestinationAddress must be set before calling, or this throws.
			if(!systemAddress.Equals(AliveDestinationAddress))
			{
				return false;
			}

			return true;
		}
	}
}
