/*
 * Abstract base for requests that write data to a transponder. It allocates fixed-size buffers for
 * the application ID, UID, two keys and the payload, and BuildByteData writes every field in
 * declaration order. Derived requests set the command code and access rights and may resize
 * buffers or replace the layout.
 */
using System;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare.Transponder
{
    public abstract class TransponderWriteRequest : SoltedorDialog
    {
        protected TransponderWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        {
            // Each array goes to the writer whole, so these sizes shape the payload, and assigning
            // a shorter or longer array changes it.
            ApplicationID = new byte[3];
            TransponderUID = new byte[7];
            KeyForMifare = new byte[16];
            KeyForTagData = new byte[16];
            TransponderData = new byte[144];
        }

        public byte[] ApplicationID { get; set; }

        public byte FileNr { get; set; }

        public UInt16 Offset { get; set; }

        /// <summary>
        /// This value is set independently of TransponderData; with the default buffer, a
        /// DataLength of 16 still sends all 144 bytes.
        /// </summary>
        public byte DataLength { get; set; }

        public byte TransponderTyp { get; set; }

        public byte[] TransponderUID { get; set; }

        public TransponderDialogKeyUsings KeysToUse { get; set; }

        public byte KeyNrTransponder { get; set; }

        public byte[] KeyForMifare { get; set; }

        public byte[] KeyForTagData { get; set; }

        public byte[] TransponderData { get; set; }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(ApplicationID);
            writer.Write(FileNr);
            writer.Write(Offset);
            writer.Write(DataLength);
            writer.Write(TransponderTyp);
            writer.Write(TransponderUID);
            writer.Write((byte)KeysToUse);
            writer.Write(KeyNrTransponder);
            writer.Write(KeyForMifare);
            writer.Write(KeyForTagData);
            writer.Write(TransponderData);
        }
    }
}
