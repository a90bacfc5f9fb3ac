/*
 * Status and Index answer to the routing write request, command byte 0x6B. It can be parsed and
 * also built.
 */
using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingWriteResponse : SoltedorDialog
    {
        public byte Index { get; set; }

        public RoutingWriteResponse()
            : base(RoutingWriteRequest.DialogCommand, SoltedorDialogAccessRightFlags.NoAccessRights)
        {
        }

        private RoutingWriteResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            // On any status other than NoError the Index byte is not read, and Index keeps its
            // previous value, which is 0 on a new instance.
            if (Status != StatusCode.NoError)
                return;
            Index = reader.ReadByte();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write(Index);
        }
    }
}
