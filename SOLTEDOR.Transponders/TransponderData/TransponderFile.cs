/*
 * Adds the write key for the file to the base transponder data; the key array is stored by
 * reference and returned as is.
 */
using SOLTEDOR.Enums.Transponder;

namespace SOLTEDOR.Transponders.TransponderData
{
    public class TransponderFile : TransponderDataBase
    {
        private byte[] fileWrietKey;

        public TransponderFile(TransponderFileIdentifierObject FileNumber, byte[] FileWriteKey, byte[] FileBytes) : base(FileNumber, FileBytes)
        {
            this.fileWrietKey = FileWriteKey;
        }

        public byte[] GetFileWriteKey()
        {
            return fileWrietKey;
        }
    }
}
