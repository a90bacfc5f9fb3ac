/*
 * Logs connection closure as a GET on /api/general_info, with a null second argument and an empty
 * list.
 */
using System.Collections.Generic;

namespace DrareRio.LoggerHelper
{
    public partial class RequestLog
    {
        #region Public methods
        public static void ConnectionClosed() => LogGET("/api/general_info", null, new List<string>());
        #endregion
    }
}
