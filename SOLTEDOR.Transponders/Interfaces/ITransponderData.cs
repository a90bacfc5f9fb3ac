/*
 * Contract for one transponder file's payload: its identifier, its bytes and their hash, whether
 * it must be written, and logging.
 */
using SOLTEDOR.Enums.Transponder;

namespace SOLTEDOR.Transponders.Interfaces
{
    public interface ITransponderData
    {
        TransponderFileIdentifierObject GetFileIdentifier();
        byte[] GetData();
        byte[] GetDataHash();
        bool MustWriteToTransponder();
        void Log();
    }
}
