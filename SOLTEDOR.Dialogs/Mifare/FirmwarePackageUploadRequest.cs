/*
 * Carries one firmware package block under command 46; the public constructor sizes it at 140
 * bytes and sets Timeout to 60 in the base class's unit. Both parse paths take their length from
 * the current FirmwarePackage array, so that array must exist with the wanted size before parsing.
 */
using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class FirmwarePackageUploadRequest : SoltedorDialog
    {
        public static byte DialogCommand = 46;
        public byte[] FirmwarePackage { get; set; }

        public FirmwarePackageUploadRequest()
            : base(
                DialogCommand,
                SoltedorDialogAccessRightFlags.LocalCommunication | SoltedorDialogAccessRightFlags.BluetoothCommunication |
                SoltedorDialogAccessRightFlags.BasicEventMgmtRight)
        {
            Timeout = 60;
            FirmwarePackage = new byte[140];
        }

        private FirmwarePackageUploadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        #region Overrides of SoltedorDialog

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(FirmwarePackage);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            FirmwarePackage = reader.ReadBytes(FirmwarePackage.Length);
        }

        public override void FillFromByteData(byte[] bytes)
        {
            // Copies only the first FirmwarePackage.Length bytes into the existing array and
            // ignores extra input; Buffer.BlockCopy throws ArgumentException if bytes is shorter.
            Buffer.BlockCopy(bytes, 0, FirmwarePackage, 0, FirmwarePackage.Length);
        }

        #endregion
    }
}
