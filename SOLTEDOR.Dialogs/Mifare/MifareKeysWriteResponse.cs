/*
 * Reply to MifareKeysWriteRequest, matched to it by the 0xB6 command value, with all parsing left
 * to SoltedorMultiElementWriteResponse.
 */
using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
	public class MifareKeysWriteResponse : SoltedorMultiElementWriteResponse
	{
		#region Constructors

		public MifareKeysWriteResponse()
			: base(MifareKeysWriteRequest.DialogCommand, 0)
		{ }

		#endregion ctor

		private MifareKeysWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
			: base(command, accessRights)
		{ }
	}
}
