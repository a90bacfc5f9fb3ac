/*
 * Builds the request sent with command 0x62, whose payload is one Handling byte, then the TypUID
 * address bytes, then the CPUID array, in that order.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class AliveRequest : SoltedorDialog
    {
        public HandlingFlags Handling { get; set; }
        public SoltedorAddress TypUID { get; set; }
        public byte[] CPUID { get; set; }

        public AliveRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Terminal | SoltedorDialogAccessRightFlags.PortableReader_3|SoltedorDialogAccessRightFlags.DeviceThatSignsChallenges)
        {
            Handling = HandlingFlags.None;
            TypUID = new SoltedorAddress();
            // Twelve bytes is the same CPUID length AliveResponse reads, but BuildByteData writes
            // whatever array is set, so an array of another size changes the payload length.
            CPUID = new byte[12];
        }

        private AliveRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
             : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)Handling);
            writer.Write(TypUID.ToByteArray());
            writer.Write(CPUID);
        }

        public static byte DialogCommand = 0x62;
    }
}
