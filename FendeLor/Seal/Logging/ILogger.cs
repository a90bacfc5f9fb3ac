/*
 * Declares four logging levels, each taking a message alone or a message with an exception, so
 * callers can log without depending on a concrete logger.
 */
using System;

namespace Seal.Logging
{
    public interface ILogger
    {
        void AsError(string i_strMessage);
        void AsError(string i_strMessage, Exception i_eException);

        void AsWarning(string i_strMessage);
        void AsWarning(string i_strMessage, Exception i_eException);

        void AsInfo(string i_strMessage);
        void AsInfo(string i_strMessage, Exception i_eException);

        void AsDebug(string i_strMessage);
        void AsDebug(string i_strMessage, Exception i_eException);
    }
}
