/*
 * Holds the transponder-search and card-reading parameters of a configuration record and converts
 * them to and from bytes in one fixed field order. Both methods walk the same seventeen fields, so
 * any field that is added or moved must change in both places. On the read side the byte-array
 * fields have fixed sizes of 2, 2, 3 and 2 bytes, and the constructor mirrors these sizes so that
 * a fresh instance serializes to the same layout.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System;


namespace SOLTEDOR.Dialogs.Mifare
{
    public class MifareConfigDataset :SoltedorDataset
    {
        public byte[] TransponderSearchProgram { get; set; } //Programme, mit denen nach Transpondern gesucht wird
        public byte[] TransponderSearchRetries { get; set; } //Konfiguration von Versuchen und Steuerbits

        public byte TransponderDesfireExtra { get; set; }
        public byte TransponderClassicExtra { get; set; } //Zusätzliche Konfiguration //2Byte... nibbles

        public Int16 DesfireOffset { get; set; } // signed! ab wo werden Daten ausgewertet.
        public byte DesfireLength { get; set; }    //Anzahl der zu lesenden Datenbytes       
        public byte DesfireFileNo { get; set; }  // Nummer der Datei
        public byte DesfireKeyNo { get; set; }

        public byte DesfireExtra { get; set; }
        public byte[] DesfireAID { get; set; } //3Byte

        
        public Int16 ClassicOffset { get; set; } //signed!
        public byte ClassicLength { get; set; }
        public byte ClassicFixedSectorKeyClassicBlockFirstRead { get; set; }
        public byte ClassicBlocksToRead { get; set; }
        public byte ClassicFixedSector { get; set; }
        public byte ClassicExtra { get; set; }
        public byte[] ClassicAID { get; set; } //2Byte nibbles



        /// <summary>
        /// Pre-sizes the arrays so that BuildByteData on a new instance writes zero bytes of the
        /// sizes FillFromByteData expects, rather than leaving the arrays null.
        /// </summary>
        public MifareConfigDataset()
        {
            
            this.TransponderSearchProgram = new byte[2];
            this.TransponderSearchRetries = new byte[2];

            
            this.DesfireAID = new byte[3];
            this.ClassicAID = new byte[2];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Arrays are written as they are, with no length prefix or size check, so an array of
            // another length shifts every later field out of place for a reader of this layout.
            writer.Write(this.TransponderSearchProgram);
            writer.Write(this.TransponderSearchRetries);
            writer.Write(this.TransponderDesfireExtra);
            writer.Write(this.TransponderClassicExtra);
            // The Int16 fields go through the writer's Int16 overload, which matches the ReadInt16
            // calls in FillFromByteData.
            writer.Write(this.DesfireOffset);
            writer.Write(this.DesfireLength);
            writer.Write(this.DesfireFileNo);
            writer.Write(this.DesfireKeyNo);
            writer.Write(this.DesfireExtra);
            writer.Write(this.DesfireAID);
            writer.Write(this.ClassicOffset);
            writer.Write(this.ClassicLength);
            writer.Write(this.ClassicFixedSectorKeyClassicBlockFirstRead);
            writer.Write(this.ClassicBlocksToRead);
            writer.Write(this.ClassicFixedSector);
            writer.Write(this.ClassicExtra);
            writer.Write(this.ClassicAID);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Each read replaces the arrays created in the constructor with new arrays taken from
            // the stream.
            this.TransponderSearchProgram = reader.ReadBytes(2);
            this.TransponderSearchRetries = reader.ReadBytes(2);

            this.TransponderDesfireExtra = reader.ReadByte();
            this.TransponderClassicExtra = reader.ReadByte();

            this.DesfireOffset = reader.ReadInt16();
            this.DesfireLength = reader.ReadByte();
            this.DesfireFileNo = reader.ReadByte();
            this.DesfireKeyNo = reader.ReadByte();

            this.DesfireExtra = reader.ReadByte();
            this.DesfireAID = reader.ReadBytes(3);
            this.ClassicOffset = reader.ReadInt16();
            this.ClassicLength = reader.ReadByte();
            this.ClassicFixedSectorKeyClassicBlockFirstRead = reader.ReadByte();

            this.ClassicBlocksToRead = reader.ReadByte();
            this.ClassicFixedSector = reader.ReadByte();
            this.ClassicExtra = reader.ReadByte();
            this.ClassicAID = reader.ReadBytes(2);
        }
    }
}
