/*
 * Sends command 0x43 with one byte selecting the measurement sub-function, which defaults to
 * OriginalMeasurement. WakeCircuitValueReadResponse parses the reply on the same command byte.
 */
using SOLTEDOR.Enums;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog to read the wake circuit values of a device.
    /// </summary>
    public class WakeCircuitValueReadRequest : SoltedorDialog
    {
        public WakeCircuitValueReadRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Readable) 
        {
            SubFunction = WakeCircuitMeasureFunction.OriginalMeasurement;
        }
       
        public static byte DialogCommand = 0x43;

        public WakeCircuitMeasureFunction SubFunction { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)SubFunction);
        }
    }
}
