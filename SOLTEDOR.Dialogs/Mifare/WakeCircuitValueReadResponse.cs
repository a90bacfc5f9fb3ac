/*
 * Parses the reply to command 0x43 in up to three stages, depending on how much data remains.
 * After the status byte it always reads three 16-bit values (new, old, difference) into their own
 * properties and the first three slots of WakeCircuitValues. If more data follows, it fills slots
 * 3 to 31 and then reads 32 touch values. If data still remains, it moves the stream to offset 1
 * and reads 150 raw bytes into WakeCircuitByteValues.
 */
using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A response dialog for the <see cref="WakeCircuitValueReadRequest"/> dialog.
    /// </summary>
    public class WakeCircuitValueReadResponse : SoltedorDialog
    {
        public WakeCircuitValueReadResponse() : base(WakeCircuitValueReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.Readable) { }
        public Int32 WakeCircuitNew { get; set; }
        public Int32 WakeCircuitOld { get; set; }
        public Int32 WakeCircuitDiff { get; set; }

        public Int32[] WakeCircuitValues { get; set; }
        public byte[] WakeCircuitByteValues { get; set; }
        public Int32[] TouchValues { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.ReadStatusByte(reader);

            // The array always has 32 slots. On a short payload, slots 3 to 31 stay 0 and
            // TouchValues stays null.
            WakeCircuitValues = new Int32[32];

            // Each ReadUInt16 result is widened into an Int32, so these values range from 0 to
            // 65535 and are never negative.
            WakeCircuitNew = reader.ReadUInt16();
            WakeCircuitValues[0] = WakeCircuitNew;
            WakeCircuitOld = reader.ReadUInt16();
            WakeCircuitValues[1] = WakeCircuitOld;
            WakeCircuitDiff = reader.ReadUInt16();
            WakeCircuitValues[2] = WakeCircuitDiff;
            if (!reader.IsAtEnd())
            {
                for (int i = 3; i < 32; i++)
                {
                    WakeCircuitValues[i] = reader.ReadUInt16();
                }

                TouchValues = new Int32[32];

                for (int i = 0; i < 32; i++)
                {
                    TouchValues[i] = reader.ReadUInt16();
                }

                if (!reader.IsAtEnd())
                {
                    // This sets the underlying stream to absolute offset 1, so the 150 bytes are
                    // read from there rather than from the current position after the touch
                    // values.
                    reader.BaseStream.Position = 1;
                    WakeCircuitByteValues = reader.ReadBytes(150);
                }
            }
        }
    }
}
