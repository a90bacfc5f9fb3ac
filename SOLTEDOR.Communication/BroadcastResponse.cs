/*
 * Parses a raw broadcast frame into a destination address, a source address and an alive payload.
 * FillFromByteData overwrites all three properties from one byte array.
 */
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Mifare;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Communication
{
	public class BroadcastResponse
	{
		public SoltedorAddress SourceAddress { get; set; }
		public SoltedorAddress DestinationAddress { get; set; }
		public AliveResponse AliveResponse { get; set; }

		public BroadcastResponse()
		{
			AliveResponse = new AliveResponse();
		}

		public void FillFromByteData(byte[] data)
		{
			DestinationAddress = SoltedorAddress.FromByteArray(ArrayHelper.SliceArrayFromTo(data, 0, 4));
			SourceAddress = SoltedorAddress.FromByteArray(ArrayHelper.SliceArrayFromTo(data, 5, 9));

			var dataWithoutAddress = new byte[62];
			// This copies 61 bytes from offset 10 into the buffer starting at index 1, so index 0
			// stays zero. Data shorter than 71 bytes makes BlockCopy throw.
			System.Buffer.BlockCopy(data, 10, dataWithoutAddress, 1, 61);
			AliveResponse.FillFromByteData(dataWithoutAddress);
		}
	}
}
