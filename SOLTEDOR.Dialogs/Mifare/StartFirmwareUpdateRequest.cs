/*
 * Request under command 0x2F whose only payload is the firmware update start mode as one byte. Its
 * access flags include AlwaysAllowResponse besides user status and any packet server source. It
 * can be parsed from a reader or straight from a byte array.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class StartFirmwareUpdateRequest : SoltedorDialog
    {
        public static byte DialogCommand = 0x2F;

        public Enums.Firmware.StartFirmwareUpdateMode StartUpdate { get; set; }

        public StartFirmwareUpdateRequest()
            : base(DialogCommand, Enums.Firmware.SoltedorDialogAccessRightFlags.AlwaysAllowResponse
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.MaxStatusUser
                         | Enums.Firmware.SoltedorDialogAccessRightFlags.SourceAnyPaketserver)
        {
            // Replaces the inherited Timeout with 72. The private constructor does not do this, so
            // it keeps whatever the base sets.
            this.Timeout = 72;
        }

        private StartFirmwareUpdateRequest(byte command, Enums.Firmware.SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)this.StartUpdate);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.StartUpdate = (Enums.Firmware.StartFirmwareUpdateMode)reader.ReadByte();
        }
        /// <summary>
        /// Reads only the first byte of the array. An empty array throws IndexOutOfRangeException,
        /// and any further bytes are ignored.
        /// </summary>
        public override void FillFromByteData(byte[] bytes)
        {
            this.StartUpdate = (Enums.Firmware.StartFirmwareUpdateMode)bytes[0];
        }
    }
}
