/*
 * Builds the absolute URLs of a box's HTTP API and of its WebSocket event stream from one host
 * name and one SSL choice, both fixed at construction. Each URL method formats scheme, host and
 * path with the invariant culture, so integer ids such as tpId or holidayId are written without
 * culture-specific formatting. Fixed paths are formatted in one step. Methods with optional query
 * parameters build a base Uri and append each parameter through UriExtensions.AddParameter in a
 * fixed order. Caller-supplied ids and options are inserted into the path as given, with no
 * escaping.
 */
using System;
using System.Globalization;

namespace GarmeBex.Net
{
    /// <summary>
    /// Being a struct, a default EndPoint skips the constructor and holds null in all three fields,
    /// which string.Format writes as empty text.
    /// </summary>
    internal struct EndPoint
    {
        private string _Scheme;
        private string _WebSocketScheme;
        private string _Host;

        /// <summary>
        /// Validates the host before storing anything. Null throws ArgumentNullException. Any
        /// string that Uri.CheckHostName classifies as Unknown, such as an empty string or one
        /// containing a space, throws FormatException with a message in the current culture. DNS
        /// names and IPv4 or IPv6 literals pass.
        /// </summary>
        internal EndPoint(bool noSsl, string host)
        {
            if (host == null)
            {
                throw new ArgumentNullException("host");
            }
            else if (Uri.CheckHostName(host) == UriHostNameType.Unknown)
            {
                throw new FormatException(
                          string.Format(CultureInfo.CurrentCulture, "{0} is not a valid host name", host));
            }

            _Host = host;
            // Both schemes come from the same flag, so the pair is always http with ws or https
            // with wss; only GetUrlToEvents reads the WebSocket scheme.
            _Scheme = noSsl ? "http" : "https";
            _WebSocketScheme = noSsl ? "ws" : "wss";
        }

        internal string Scheme
        {
            get { return _Scheme; }
        }

        internal string WebSocketScheme
        {
            get { return _WebSocketScheme; }
        }

        internal string Host
        {
            get { return _Host; }
        }

        internal string GetUrlToTagPermission(string deviceId, int tpId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/tag/{3}", Scheme, Host, deviceId, tpId);
        }

        internal string GetUrlToSoltedorBoxInfo()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/info", Scheme, Host);
        }

        internal string GetUrlToSoltedorBoxBackup()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/config/backup", Scheme, Host);
        }

        internal string GetUrlToSoltedorBoxLogs()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/getlogs", Scheme, Host);
        }

        internal string GetUrlToSoltedorBoxRestore()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/config/restore", Scheme, Host);
        }

        internal string GetUrlToSoltedorBoxDatetime()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/config/datetime", Scheme, Host);
        }

        internal string GetUrlToSoltedorBoxNTP()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/config/ntp", Scheme, Host);
        }

        internal string GetUrlToSoltedorBoxNetwork()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/config/network", Scheme, Host);
        }

        internal string GetUrlToDeviceNetwork (string Id)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/network-config", Scheme, Host, Id);
        }

        internal string GetUrlToReplaceRfnm()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/devices/replace-rfnm", Scheme, Host);
        }

        internal string GetUrlToSoltedorBoxDST()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/dstchanges", Scheme, Host);
        }

        /// <summary>
        /// With force, the query is the bare flag "?force" with no value; without it there is no
        /// query at all.
        /// </summary>
        internal string GetUrlToForgetDevices(bool force = false)
        {
            if (force)
            {
                return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/devices/forget?force", Scheme, Host);
            }
            else
            {
                return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/devices/forget", Scheme, Host);
            }
        }

        internal string GetUrlToTags (string deviceId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/tags", Scheme, Host, deviceId);
        }

        internal string GetUrlToSpecialCard ()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/special-cards", Scheme, Host);
        }

        internal string GetUrlToDevices(string status, bool withState, bool withDetails)
        {
            // The Uri constructor throws UriFormatException if the formatted text is not a valid
            // absolute URI, so the parameter methods fail where the plain formatting methods would
            // just return the text.
            Uri uri = new Uri(string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/devices", Scheme, Host));
            if (!string.IsNullOrEmpty(status))
            {
                uri = uri.AddParameter("status", status);
            }
            if (withState)
            {
                uri = uri.AddParameter("with-state", "state");
            }
            if (withDetails)
            {
                uri = uri.AddParameter("with-details", "details");
            }
            return uri.ToString();
        }
        /// <summary>
        /// Same scheme as GetUrlToDevices but for one device and without a status filter:
        /// with-state comes before with-details, and with neither flag the plain device URL is
        /// returned.
        /// </summary>
        internal string GetUrlToDevice(string deviceId, bool withState, bool withDetails)
        {
            Uri uri = new Uri(string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}", Scheme, Host, deviceId));
            if (withState)
            {
                uri = uri.AddParameter("with-state", "state");
            }
            if (withDetails)
            {
                uri = uri.AddParameter("with-details", "details");
            }
            return uri.ToString();
        }

        /// <summary>
        /// option becomes a fourth path segment, e.g. "device/D1/reset". When force is set,
        /// AddParameter writes an empty-valued "force=" and the Replace turns it into the bare
        /// flag, giving ".../device/D1/reset?force". The Replace runs over the whole URL, not only
        /// the query.
        /// </summary>
        internal string GetUrlToDeviceWithOption(string deviceId, string option, bool force = false)
        {
            Uri uri = new Uri(string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/{3}", Scheme, Host, deviceId, option));
            if (force)
            {
                uri = uri.AddParameter("force", string.Empty);
            }
            return uri.ToString().Replace("force=", "force");
        }


        internal string GetUrlToDeviceToPackId(string deviceId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/packid", Scheme, Host, deviceId);
        }

        internal string GetUrlToDeviceToMultiUser(string deviceId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/multi-user", Scheme, Host, deviceId);
        }

        internal string GetUrlToDeviceCustomData(string deviceId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/custom-data", Scheme, Host, deviceId);
        }

        /// <summary>
        /// command is appended after "?" verbatim, so the caller passes the complete query text; no
        /// encoding is applied here.
        /// </summary>
        internal string GetUrlToDeviceCommand(string deviceId, string command)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/command?{3}", Scheme, Host, deviceId, command);
        }

        internal string GetUrlToDeviceReprogramming(string deviceId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/reprogram", Scheme, Host, deviceId);
        }


        /// <summary>
        /// Each of sequence, from and count is added only when non-empty, in that order, all as
        /// text. With all three empty, the result is the bare /api/events URL over http or https.
        /// </summary>
        internal string GetUrlToDomboxEvents(string sequence, string from, string count)
        {
            Uri uri = new Uri(string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/events", Scheme, Host));
            if (!string.IsNullOrEmpty(sequence))
            {
                uri = uri.AddParameter("sequence", sequence);
            }
            if (!string.IsNullOrEmpty(from))
            {
                uri = uri.AddParameter("from", from);
            }
            if (!string.IsNullOrEmpty(count))
            {
                uri = uri.AddParameter("count", count);
            }
            return uri.ToString();
        }

        /// <summary>
        /// Like GetUrlToDomboxEvents but for one device, with fromdate and todate appended last; no
        /// date formatting is done here, so the text is whatever the caller supplies.
        /// </summary>
        internal string GetUrlToDeviceEvents(string deviceId, string sequence, string from, string count, string fromdate, string todate)
        {
            Uri uri = new Uri(string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/events", Scheme, Host, deviceId));
            if (!string.IsNullOrEmpty(sequence))
            {
                uri = uri.AddParameter("sequence", sequence);
            }
            if (!string.IsNullOrEmpty(from))
            {
                uri = uri.AddParameter("from", from);
            }
            if (!string.IsNullOrEmpty(count))
            {
                uri = uri.AddParameter("count", count);
            }
            if (!string.IsNullOrEmpty(fromdate))
            {
                uri = uri.AddParameter("fromdate", fromdate);
            }
            if (!string.IsNullOrEmpty(todate))
            {
                uri = uri.AddParameter("todate", todate);
            }
            return uri.ToString();
        }

        internal string GetUrlToSwitchOnline(string deviceId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/set-online", Scheme, Host, deviceId);
        }

        internal string GetUrlToSwitchOffline(string deviceId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/set-offline", Scheme, Host, deviceId);
        }

        internal string GetUrlToHolidays()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/holidays", Scheme, Host);
        }

        /// <summary>
        /// holidayId is an int written through the invariant culture, as are the day and week
        /// schedule ids below.
        /// </summary>
        internal string GetUrlToHoliday(int holidayId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/holiday/{2}", Scheme, Host, holidayId);
        }

        internal string GetUrlToDaySchedules()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/day-schedules", Scheme, Host);
        }

        internal string GetUrlToDaySchedule(int dayscheduleId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/day-schedule/{2}", Scheme, Host, dayscheduleId);
        }

        internal string GetUrlToWeekSchedules()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/week-schedules", Scheme, Host);
        }

        internal string GetUrlToWeekSchedule(int weekscheduleId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/week-schedule/{2}", Scheme, Host, weekscheduleId);
        }

        internal string GetUrlToUsers()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/users", Scheme, Host);
        }

        internal string GetUrlToUser(string userId)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/user/{2}", Scheme, Host, userId);
        }


        internal string GetUrlToEvents()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/events", WebSocketScheme, Host);
        }

        internal string GetUrlToTemplate()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/dombox/templates", Scheme, Host);
        }

        internal string GetUrlToOSSConfiguration()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/oss/config", Scheme, Host);
        }

        internal string GetUrlToOSSDoors()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/oss/doors", Scheme, Host);
        }

        internal string GetUrlToOSSDoor(string id)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/oss/doors/{2}", Scheme, Host, id);
        }

        internal string GetUrlToExternalReaders(string id)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/readers", Scheme, Host, id);
        }

        internal string GetUrlToParentsForDevice(string id)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/parents", Scheme, Host, id);
        }

        internal string GetUrlToSystemStatus()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/status", Scheme, Host);
        }
        internal string GetUrlToSystemComponentsVersion()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/components-version", Scheme, Host);
        }

        internal string GetUrlToSoltedorBoxLogConfiguration()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/config/logs", Scheme, Host);
        }

        internal string GetUrlToInstantiate()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/config/instantiate", Scheme, Host);
        }

        internal string GetUrlToHttps()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/config/https", Scheme, Host);
        }

        internal string GetUrlToInputConfig(string id)
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}://{1}/api/device/{2}/inputconfig", Scheme, Host, id);
        }
    }
}
