/*
 * Reads two unsigned 16-bit values, Count and then CountMax. It overrides only FillFromByteData,
 * so here it is parsed but never built.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System;


namespace SOLTEDOR.Dialogs.Mifare
{
    public class PermissionCountDataset : SoltedorDataset
    {
        public UInt16 Count { get; set; }
        public UInt16 CountMax { get; set;}

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.Count = reader.ReadUInt16();
            this.CountMax = reader.ReadUInt16();

        }

    }
}
