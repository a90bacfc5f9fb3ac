/*
 * Open-door request with command code 167: the inherited Parameter byte carries the engagement
 * time, 5 seconds by default, and an optional PermissionDataset may follow it. BuildByteData
 * appends the dataset only when one is set, and FillFromByteData reads one only when bytes remain.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public class OpenDoorCommandRequest : CommandRequest
    {
        public static byte DialogCommand = 167;

        public byte EngagementTimeInSeconds
        {
            get { return Parameter; }
            set { Parameter = value; }
        }

        public PermissionDataset Berechtigung { get; set; }

        public OpenDoorCommandRequest()
            : base(DialogCommand, (SoltedorDialogAccessRightFlags)707)
        {
            EngagementTimeInSeconds = 5;
            Berechtigung = null;
        }

        private OpenDoorCommandRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            base.BuildByteData(writer);
            if (Berechtigung != null)
            {
                writer.Write(Berechtigung);
            }
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            base.FillFromByteData(reader);
            // With no bytes left after the parameter, Berechtigung is left unchanged rather than
            // reset to null.
            if (!reader.IsAtEnd())
            {
                Berechtigung = reader.ReadObject(new PermissionDataset()) as PermissionDataset;
            }
        }
    }
}
