/*
 * Abstract base for requests whose payload begins with a single Parameter byte: BuildByteData
 * writes it and FillFromByteData reads it back, and derived classes give that byte its meaning.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public abstract class CommandRequest : SoltedorDialog
    {
        /// <summary>
        /// The only field serialized at this level; derived requests expose it through typed
        /// properties.
        /// </summary>
        public byte Parameter { get; set; }

        protected CommandRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(Parameter);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Parameter = reader.ReadByte();
        }
    }
}
