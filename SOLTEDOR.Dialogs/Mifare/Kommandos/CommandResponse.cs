/*
 * Abstract base for command replies. FillFromByteData reads the status byte, then a
 * special-function state byte, then an optional battery warning byte, and BuildByteData writes the
 * same fields back in that order.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Kommandos
{
    public abstract class CommandResponse : SoltedorDialog
    {
        public SpecialFunctionState SFState { get; set; }

        public byte BatteryWarningLevel { get; set; }

        protected CommandResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
            BatteryWarningLevel = 0;
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            SFState = (SpecialFunctionState)reader.ReadByte();
            // A reply may end after the state byte; BatteryWarningLevel then keeps its current
            // value, which is 0 from the protected constructor.
            if (!reader.IsAtEnd())
            {
                BatteryWarningLevel = reader.ReadByte();
            }
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write((byte)SFState);
            // Building always emits the battery byte, even though reading treats it as optional.
            writer.Write(BatteryWarningLevel);
        }
    }
}
