/*
 * Base for transponder files that end in a 2-byte CRC16. BuildByteData has the subclass write its
 * fields into a memory buffer and copies that buffer to the real writer. It then computes the CRC
 * over the same bytes, writes it after them and stores it in CRC16. FillFromByteData only reads
 * the two trailing bytes, so subclasses read their own fields first and call it last.
 */
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System;
using System.IO;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    public abstract class TransponderFileWithChecksum : SoltedorBinaryBase
    {
        private byte[] crc16;

        /// <summary>
        /// Build Byte Data without CRC
        /// </summary>
        /// <param name="writer"></param>
        public abstract void BuildByteDataWithoutCrc(SoltedorBinaryWriter writer);

        public byte[] CRC16
        {
            get
            {
                return crc16;
            }

            set
            {
                if (value.Length != 2)
                    throw new ArgumentOutOfRangeException("value", "CRC16 length must be 2 not " + value.Length.ToString());
                crc16 = value;
            }
        }

        protected TransponderFileWithChecksum()
        {
            this.CRC16 = new byte[2];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            //Build Bytebuild without crc
            byte[] fileWithoutCrc = null;
            MemoryStream stream = new MemoryStream();
            using (SoltedorBinaryWriter writerInternal = new SoltedorBinaryWriter(stream))
            {
                this.BuildByteDataWithoutCrc(writerInternal);
                // Flushing before ToArray ensures every byte the subclass wrote is in the buffer
                // that is both written out and checksummed.
                writerInternal.Flush();
                fileWithoutCrc = stream.ToArray();
                stream = null;
            }

            //Write data
            writer.Write(fileWithoutCrc);

            //Calculate and Write checksum
            this.CRC16 = CRC16_32.CRC16_ComputeChecksumBytes(fileWithoutCrc);
            writer.Write(this.CRC16);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.CRC16 = reader.ReadBytes(2);
        }
    }
}
