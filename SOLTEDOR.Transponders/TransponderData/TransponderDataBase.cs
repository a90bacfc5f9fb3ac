/*
 * Holds one transponder file in memory: its file identifier and its raw bytes, returned unchanged
 * through the ITransponderData getters. Every instance starts with MustWriteToTransponder
 * returning true, and nothing in this class changes that.
 */
using SOLTEDOR.Enums.Transponder;
using SOLTEDOR.Transponders.Interfaces;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Transponders.TransponderData
{
    public class TransponderDataBase : ITransponderData
    {
        private TransponderFileIdentifierObject fileNumber;
        private byte[] data;
        private byte[] dataHash;
        private bool mustWriteToTransponder;

        public TransponderDataBase(TransponderFileIdentifierObject fileNumber, byte[] fileBytes)
        {
            this.fileNumber = fileNumber;
            // The array is stored by reference, so later changes the caller makes to fileBytes
            // show through GetData.
            this.data = fileBytes;
            this.mustWriteToTransponder = true;
            this.dataHash = new byte[4];
        }

        public bool MustWriteToTransponder()
        {
            return this.mustWriteToTransponder;
        }

        public byte[] GetDataHash()
        {
            return this.dataHash;
        }

        public byte[] GetData()
        {
            return this.data;
        }

        public TransponderFileIdentifierObject GetFileIdentifier()
        {
            return this.fileNumber;
        }

        public void Log()
        {
        }
    }
}
