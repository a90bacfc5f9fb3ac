/*
 * Static entry points that pass host and user to LogConnexionToDomBox with a fixed outcome word:
 * "ERROR" for Failed, "SUCCESS" for Success and "LOGOUT" for Logout.
 */
namespace DrareRio.LoggerHelper
{
    public partial class LoginLog
    {
        #region Public methods
        public static void Failed(string host, string user)
        {
            LogConnexionToDomBox(host, user, "ERROR");
        }
        public static void Success(string host, string user)
        {
            LogConnexionToDomBox(host, user, "SUCCESS");
        }
        public static void Logout(string host, string user)
        {
            LogConnexionToDomBox(host, user, "LOGOUT");
        }
        #endregion
    }
}
