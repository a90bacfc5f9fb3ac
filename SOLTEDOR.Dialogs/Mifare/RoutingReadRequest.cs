/*
 * Builds the routing read request under command byte 0x6C. Its one-byte payload holds the Index of
 * the entry to read, 1 by default, and FillFromByteData parses it back from that same single byte.
 */
using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingReadRequest : SoltedorDialog
    {
        // write macro-command defined to 0x6c
        public static byte DialogCommand = 0x6C;

        public byte Index { get; set; }

        public RoutingReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Ausloeser | SoltedorDialogAccessRightFlags.Parameter | SoltedorDialogAccessRightFlags.Admin | SoltedorDialogAccessRightFlags.Wartung)
        {
            Index = 1;
        }
        
                    private RoutingReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Index is a byte, so only entries 0 to 255 can be addressed.
            writer.Write(Index);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Index = reader.ReadByte();
        }
    }
}
