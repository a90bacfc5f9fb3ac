using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Reply to <see cref="EpromReadRequest"/>: a status byte, then the EEPROM bytes up to the end of the payload.
    /// </summary>
    public class EpromReadResponse : SoltedorDialog
    {
        public byte[] EpromData { get; set; } = new byte[0];

        public EpromReadResponse()
            : base(EpromReadRequest.DialogCommand, SoltedorDialogAccessRightFlags.None)
        {
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            ReadStatusByte(reader);
            EpromData = reader.ReadBytes((int)(reader.BaseStream.Length - reader.BaseStream.Position));
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            WriteStatusByte(writer);
            writer.Write(EpromData);
        }
    }
}
