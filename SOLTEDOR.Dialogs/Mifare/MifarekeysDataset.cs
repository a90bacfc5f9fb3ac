/*
 * One key record of 25 bytes: a system ID byte followed by a 24-byte key.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;


namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifarekeysDataset : SoltedorDataset
    {
        public byte SystemID { get; set; }
        /// <summary>
        /// Key has no default value. Set it to exactly 24 bytes before BuildByteData, because it is
        /// written as it is while reads always take 24 bytes.
        /// </summary>
        public byte[] Key { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.SystemID = reader.ReadByte();
            this.Key = reader.ReadBytes(24);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.SystemID);
            writer.Write(this.Key);
        }
    }
}
