/*
 * Writes one log line per login attempt or logout, naming the host and user; failed logins are
 * logged at error level, and successful logins and logouts at info level.
 */
using System;
using Seal.Logging;

namespace DrareRio.LoggerHelper
{
    public class LoginLog
    {
        public static void Failed(string host, string user)
        {
            Logger.Error(String.Format("Login failed to {0} by {1}.", host, user));
        }

        public static void Success(string host, string user)
        {
            Logger.Info(String.Format("Login success to {0} by {1}.", host, user));
        }

        public static void Logout(string host, string user)
        {
            Logger.Info(String.Format("Logout success from {0} by {1}.", host, user));
        }
    }
}
