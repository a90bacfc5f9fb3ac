/*
 * Defines the shared wire layout for SPS header read and write data: a version byte, an activation
 * byte, a subclass-specific field, four 16-bit default values, four 16-bit timers, a length byte
 * and a 32-byte description. BuildByteData and FillFromByteData call the virtual Special hooks
 * between the activation byte and the value arrays. The base hooks throw, so the class works only
 * through a subclass that overrides both. Both directions must follow the same order for a dataset
 * to round-trip.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System;
using System.Linq;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// Dataset for SPS header reading and writing.
    /// </summary>
    public class SpsHeaderDataset : SoltedorDataset
    {
        /// <summary>
        /// The defaults provide four-element arrays and a 32-byte description, so a new dataset
        /// serializes to the expected layout without further setup.
        /// </summary>
        public SpsHeaderDataset()
        {
            SpsInterpreterVersion = 0;
            ActivateSps = 0;
            VarDefaultVal = new ushort[4];
            Timer = new ushort[4];
            SpsDescriptionLength = 32;
            SpsDescription = new byte[32];
        }
        public byte SpsInterpreterVersion { get; set; }

        public byte ActivateSps { get; set; }

        public ushort[] VarDefaultVal { get; set; }

        public ushort[] Timer { get; set; }

        public byte SpsDescriptionLength { get; set; }

        public byte[] SpsDescription { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(SpsInterpreterVersion);
            writer.Write(ActivateSps);
            BuildSpecialByteData(writer);
            // The arrays must keep four elements: writing emits every element present, while
            // FillFromByteData always reads exactly four of each.
            for (int i = 0; i < VarDefaultVal.Count(); i++)
            {
                writer.Write(VarDefaultVal[i]);
            }
            for (int i = 0; i < Timer.Count(); i++)
            {
                writer.Write(Timer[i]);
            }
            // SpsDescriptionLength is written as stored and is not compared with the actual length
            // of SpsDescription.
            writer.Write(SpsDescriptionLength);
            writer.Write(SpsDescription);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            SpsInterpreterVersion = reader.ReadByte();
            ActivateSps = reader.ReadByte();
            FillFromSpecialByteData(reader);
            VarDefaultVal = new ushort[4];
            VarDefaultVal[0] = reader.ReadUInt16();
            VarDefaultVal[1] = reader.ReadUInt16();
            VarDefaultVal[2] = reader.ReadUInt16();
            VarDefaultVal[3] = reader.ReadUInt16();
            Timer = new ushort[4];
            Timer[0] = reader.ReadUInt16();
            Timer[1] = reader.ReadUInt16();
            Timer[2] = reader.ReadUInt16();
            Timer[3] = reader.ReadUInt16();
            SpsDescriptionLength = reader.ReadByte();
            // Exactly 32 bytes are read, whatever value SpsDescriptionLength holds.
            SpsDescription = reader.ReadBytes(32);
        }

        /// <summary>
        /// This hook writes the field between ActivateSps and VarDefaultVal. Subclasses must
        /// override it and its reading counterpart, because these base versions throw
        /// NotImplementedException.
        /// </summary>
        public virtual void BuildSpecialByteData(SoltedorBinaryWriter writer)
        {
            throw new NotImplementedException("This method has to be implemented in the subclass.");
        }

        public virtual void FillFromSpecialByteData(SoltedorBinaryReader reader)
        {
            throw new NotImplementedException("This method has to be implemented in the subclass.");
        }
    }
}
