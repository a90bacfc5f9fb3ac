/*
 * Builds the routing delete request under command byte 0x6D. Its payload is the Art byte followed
 * by the TypUID address, and it defaults to Art AlleEintraege with a newly constructed address.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class RoutingDeleteRequest : SoltedorDialog
    {
        // write macro-command defined to 0x6D (109)
        public static byte DialogCommand = 0x6D;

        public RoutingDeleteArt Art { get; set; }
        public SoltedorAddress TypUID { get; set; }

        public RoutingDeleteRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Ausloeser | SoltedorDialogAccessRightFlags.Parameter | SoltedorDialogAccessRightFlags.Admin | SoltedorDialogAccessRightFlags.Wartung)
        {
            Art = RoutingDeleteArt.AlleEintraege;
            TypUID = new SoltedorAddress();
        }
        
        private RoutingDeleteRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Art travels as a single byte, so its enum values must lie within 0 to 255 to survive
            // the cast.
            writer.Write((byte)Art);
            writer.Write(TypUID);
        }
    }
}
