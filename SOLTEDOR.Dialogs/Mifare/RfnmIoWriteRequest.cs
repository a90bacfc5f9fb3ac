/*
 * Builds RFNM I/O write requests under command byte 0xe5 in three payload layouts. The base class
 * sends an RfnmIoDataset as it stands, and the 2.0 subclass appends three wake-time values after
 * that same payload. The 2.6 class stands apart, using the larger RfnmIoDataset_2_6, and can also
 * parse its own payload. CreateDialogForVersion chooses between the first two from a firmware
 * version.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RfnmIoWriteRequest : SoltedorDialog
    {
        // write macro-command defined to 0xe5
        public static byte DialogCommand = 0xe5;

        public RfnmIoDataset Daten { get; set; }

        public RfnmIoWriteRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Ausloeser | SoltedorDialogAccessRightFlags.Parameter | SoltedorDialogAccessRightFlags.Admin)
        {
            Daten = new RfnmIoDataset();
        }

        private RfnmIoWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            Daten.BuildByteData(writer);
        }

        /// <summary>
        /// Returns RfnmIoWriteRequest_2_0 when the version check against 2.0 passes, and the base
        /// class otherwise. It never returns RfnmIoWriteRequest_2_6, which does not derive from
        /// this class and must be created directly.
        /// </summary>
        public static RfnmIoWriteRequest CreateDialogForVersion(int major, int minor)
        {
            // since v2.0
            if (VersionHelper.IstMindestensVersion(major, minor, 2, 0))
                return new RfnmIoWriteRequest_2_0();
            // before v2.0
            return new RfnmIoWriteRequest();
        }
    }

    // RFNM 2.0
    public class RfnmIoWriteRequest_2_0 : RfnmIoWriteRequest
    {
        public RfnmIoWriteRequest_2_0()
            : base()
        {
            Daten.WakeTimeAutoAliveInMs = 0;
            Daten.WakeTimeWakeupCardInMs = 0;
            Daten.WakeTimeWORInMs = 0;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            base.BuildByteData(writer);
            // Appended after the base payload in this order, so the base layout stays unchanged as
            // a prefix.
            writer.Write(Daten.WakeTimeAutoAliveInMs);
            writer.Write(Daten.WakeTimeWakeupCardInMs);
            writer.Write(Daten.WakeTimeWORInMs);
        }
    }

    public class RfnmIoWriteRequest_2_6 : SoltedorDialog
    {
        // write macro-command defined to 0xe5
        public static byte DialogCommand = 0xe5;

        public RfnmIoDataset_2_6 Daten { get; set; }

        public RfnmIoWriteRequest_2_6()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Ausloeser | SoltedorDialogAccessRightFlags.Parameter | SoltedorDialogAccessRightFlags.Admin)
        {
            Daten = new RfnmIoDataset_2_6();
        }

        private RfnmIoWriteRequest_2_6(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            Daten.BuildByteData(writer);
        }
        /// <summary>
        /// Reads the payload with no leading status byte, mirroring BuildByteData.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            Daten.FillFromByteData(reader);
        }
    }
}
