/*
 * Validates a host name once, then builds the configuration, action and action-result URLs from it
 * under one scheme and host. The scheme is https unless `noSsl` is true.
 */
using System;
using System.Globalization;

namespace ImportExportOSS.WebService
{
    class EndPoint
    {
        private string _scheme, _host;

        internal EndPoint(string host, bool noSsl = false)
        {
            if (host == null) { throw new ArgumentNullException("host"); }

            // `CheckHostName` accepts DNS names and IP literals. A full URL with a scheme or path
            // comes back Unknown and is rejected with `FormatException`.
            if (Uri.CheckHostName(host) == UriHostNameType.Unknown)
            {
                throw new FormatException(
                    string.Format(CultureInfo.CurrentCulture,
                      "{0} is not a valid host name", host));
            }

            _host = host;

            _scheme = noSsl ? "http" : "https";
        }

        internal string GetUrlToConfiguration()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/configuration", _scheme, _host);
        }

        internal string GetUrlToAction()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/action", _scheme, _host);
        }

        internal string GetUrlToActionResult()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/action-result", _scheme, _host);
        }
    }
}
