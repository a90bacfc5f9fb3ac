/*
 * Contract for an access right with a validity window, a week model and logging.
 */
using System;

namespace SOLTEDOR.Transponders.Interfaces
{
    public interface IAccessRight
    {
        int GetWeekModel();
        DateTime FromDateTime();
        DateTime ToDateTime();
        void Log();
    }
}
