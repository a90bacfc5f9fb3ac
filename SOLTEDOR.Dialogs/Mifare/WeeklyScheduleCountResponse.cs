/*
 * Parses the reply to command 0x8F as a status byte followed by one count byte, so the reported
 * count ranges from 0 to 255. Any further bytes are left unread.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A response dialog for the <see cref="WeeklyScheduleCountRequest"/> dialog.
    /// </summary>
    public class WeeklyScheduleCountResponse : SoltedorDialog
    {
        public WeeklyScheduleCountResponse() : base(WeeklyScheduleCountRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        { }

        private WeeklyScheduleCountResponse(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        { }

        public byte Count { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);
            Count = reader.ReadByte();
        }
    }

}
