/*
 * Base for requests whose payload is a count byte followed by an offset byte. Count starts at 1
 * and Offset at 0, and reading is left to the inherited FillFromByteData.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
    public abstract class SoltedorCountOffsetRequest : SoltedorDialog
    {
        public byte Count
        {
            get;
            set;
        }

        public byte Offset
        {
            get;
            set;
        }

        protected SoltedorCountOffsetRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
            this.Count = 1;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Count);
            writer.Write(this.Offset);
        }
    }
}
