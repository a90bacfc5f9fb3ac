// Stand-in for the network box (its HTTPS JSON API and its WSS event stream on port 443), which
// the GarmeBex client (009) and ImportExportOSS (018) talk to, and for the OSS web service beside
// it. It is not the box's software: one websocket-sharp HttpServer with a self-signed certificate
// and Basic authentication against the box's users, answering the client's routes from the state
// it keeps in memory (devices, tags, schedules, holidays, users, OSS doors and settings) and
// pushing the events that those requests cause. There is no radio: the devices are a fixed
// inventory made at start. The OSS web-service routes (/action, /configuration, /action-result)
// read and write the XML files of a folder.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using XmlException = System.Xml.XmlException;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WebSocketSharp.Server;

namespace SoltedorBoxServer
{
    /// <summary>
    /// Stands in for the box's HTTPS and WSS service, keeping all its state in memory. Every HTTP
    /// verb goes through Answer, which holds one lock, routes the request against the single JSON
    /// state tree, and turns BoxErrors and unreadable input into a status with a Result body.
    /// Changes that the box would report are added to the event list and broadcast to /api/events
    /// listeners, and a timer adds heartbeat messages.
    /// </summary>
    public class BoxServer : IDisposable
    {
        /// <summary>
        /// Format of every time this server writes, through Now, and of the "when" of events. T and
        /// Z are not format specifiers, so they are copied as literal characters, and ParseDate
        /// reads such a time back as UTC.
        /// </summary>
        const string DateFormat = "yyyy-MM-ddTHH:mm:ssZ";
        /// <summary>
        /// Password of the pfx that LoadCertificate both writes and reads; an existing pfx
        /// protected by another password fails to load.
        /// </summary>
        const string CertificatePassword = "soltedor";
        /// <summary>
        /// Values of the "code" field of events. SystemEvent is also used by the heartbeat and by
        /// every event made through AddSystemEvent.
        /// </summary>
        const int SystemEvent = 1, CoupleEvent = 10, UncoupleEvent = 11, ForgetEvent = 12, ReprogramEvent = 13,
            OnlineEvent = 14, OfflineEvent = 15, CommandEvent = 20;

        /// <summary>
        /// The names that POST api/device/{id}/command accepts; the name is taken from the first
        /// query key.
        /// </summary>
        static readonly string[] Commands = { "wakeup", "restart", "open", "normal", "permanently-close", "permanently-open", "rf-test", "ble-test" };
        /// <summary>
        /// Maps the three commands that change a device's access mode to the value stored in its
        /// state "access-mode"; every other command leaves that value as it is.
        /// </summary>
        static readonly Dictionary<string, string> AccessModes = new Dictionary<string, string>
        {
            ["normal"] = "normal", ["permanently-open"] = "open-permanently", ["permanently-close"] = "close-permanently"
        };
        /// <summary>
        /// Allowed "auth-mode" of a posted tag; the roles below are checked the same way, through
        /// CheckValue.
        /// </summary>
        static readonly string[] AuthModes = { "uid-only", "soltedor-header" };
        static readonly string[] Roles = { "normal", "open-permanently", "close-permanently" };
        /// <summary>
        /// Allowed "activation" of a posted day schedule, and below of a week schedule; a holiday
        /// gets no such check.
        /// </summary>
        static readonly string[] DayActivations = { "always-on", "always-off", "force-always-on", "per-timespan" };
        static readonly string[] WeekActivations = { "always-on", "always-off", "force-always-on", "per-day" };
        // Device settings by route name, and where they stand on the device; the last five are not
        // part of the device's own JSON.
        static readonly Dictionary<string, string> DeviceSettings = new Dictionary<string, string>
        {
            ["config"] = "configuration", ["custom-data"] = "custom-data", ["readers"] = "external-readers",
            ["packid"] = "packid", ["multi-user"] = "multi-user", ["inputconfig"] = "inputconfig", ["network-config"] = "network-config", ["tags"] = "tags"
        };
        // Settings of the box by route.
        static readonly Dictionary<string, string> BoxSettings = new Dictionary<string, string>
        {
            ["api/dombox/dstchanges"] = "dst", ["api/config/ntp"] = "ntp", ["api/config/network"] = "network", ["api/config/logs"] = "logs",
            ["api/config/https"] = "https", ["api/oss/config"] = "oss-config", ["api/dombox/special-cards"] = "special-cards"
        };
        // Numbered lists by the route of one entry.
        static readonly Dictionary<string, string> Lists = new Dictionary<string, string>
        {
            ["holiday"] = "holidays", ["day-schedule"] = "day-schedules", ["week-schedule"] = "week-schedules"
        };
        /// <summary>
        /// Used by Merge: objects in the body are merged key by key into the target, but an array
        /// in the body replaces the target's array whole. Posting "summer": [x] to the dst setting
        /// therefore leaves one entry rather than appending one.
        /// </summary>
        static readonly JsonMergeSettings Replace = new JsonMergeSettings { MergeArrayHandling = MergeArrayHandling.Replace };

        /// <summary>
        /// Answer holds this lock for the whole routing and logging of a request, and FindUser
        /// holds it for its lookup, so requests change _State, _Events and _Log one at a time.
        /// </summary>
        readonly object _Lock = new object();
        readonly HttpServer _Server;
        readonly System.Threading.Timer _Heartbeat;
        /// <summary>
        /// Folder of the OSS XML files; when it is null, every non-api path is answered 404.
        /// </summary>
        readonly string _OssFolder;
        /// <summary>
        /// Start time, for the uptime answered by info and by Status.
        /// </summary>
        readonly DateTime _Started = DateTime.UtcNow;
        /// <summary>
        /// Access log with one line per request, appended by Answer and answered base64-encoded by
        /// GET api/dombox/getlogs; it grows for the life of the server.
        /// </summary>
        readonly StringBuilder _Log = new StringBuilder();
        /// <summary>
        /// Every event since start, in order of their global id. They live outside _State, so a
        /// backup does not carry them and a restore does not clear them.
        /// </summary>
        readonly List<JObject> _Events = new List<JObject>();
        /// <summary>
        /// The whole box configuration as one JSON tree built by NewState. A restore replaces it
        /// whole, so its parts are looked up again on each request rather than kept.
        /// </summary>
        JObject _State;
        // Seconds that the box clock runs ahead of this machine's.
        double _ClockOffset;
        /// <summary>
        /// Login and remote address of the request being answered. Answer sets them inside the lock
        /// so that AddSystemEvent can put them into the event's data.
        /// </summary>
        string _User, _Host;

        /// <summary>The box's errors: answered with the status and a Result saying why.</summary>
        class BoxError : Exception
        {
            /// <summary>
            /// Answer sends the status as the HTTP status and the message as the error-reason of
            /// the Result body.
            /// </summary>
            internal BoxError(int status, string reason) : base(reason) { Status = status; }
            internal int Status { get; }
        }

        /// <summary>A listener on /api/events: it only receives what the box broadcasts.</summary>
        class EventSession : WebSocketBehavior { }

        /// <summary>
        /// Listens on port 443 of the given address over TLS, with Basic authentication against the
        /// users in the state. The order of the steps matters: the state is built after _Server,
        /// because NewState reads _Server.Address, and the timer is made after the state, because
        /// its interval comes from info.
        /// </summary>
        public BoxServer(IPAddress address, X509Certificate2 certificate, string user, string password, string ossFolder)
        {
            _OssFolder = ossFolder;
            // The third argument makes the server secure, so it answers HTTPS and WSS;
            // ReuseAddress lets the port be bound again right after an earlier run.
            _Server = new HttpServer(address, 443, true) { ReuseAddress = true };
            _State = NewState(user, password, certificate);
            _Server.SslConfiguration.ServerCertificate = certificate;
            // The client's WebSocket offers TLS 1.0 only; other clients take TLS 1.2.
            _Server.SslConfiguration.EnabledSslProtocols = SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12;
            _Server.AuthenticationSchemes = WebSocketSharp.Net.AuthenticationSchemes.Basic;
            _Server.Realm = "SoltedorBox";
            // A login that is unknown or inactive gives null, so its credentials are refused; for
            // any other login, websocket-sharp checks the stored password against the one sent.
            _Server.UserCredentialsFinder = identity => FindUser(identity.Name);
            // Discards websocket-sharp's own log; requests are logged in _Log instead.
            _Server.Log.Output = (data, file) => { };
            _Server.AddWebSocketService<EventSession>("/api/events");
            // All four verbs share Answer, which chooses the handler by method and path.
            _Server.OnGet += Answer;
            _Server.OnPost += Answer;
            _Server.OnPut += Answer;
            _Server.OnDelete += Answer;
            // heartbeat-interval is in seconds: 60 gives a first tick after 60000 ms and then one
            // every 60000 ms. A restored state with another interval does not change the running
            // timer.
            int interval = (int)_State["info"]["heartbeat-interval"] * 1000;
            _Heartbeat = new System.Threading.Timer(Heartbeat, null, interval, interval);
        }

        /// <summary>
        /// The timer already runs before Start, but Heartbeat sends nothing until the server is
        /// listening.
        /// </summary>
        public void Start() => _Server.Start();

        public void Dispose()
        {
            // The timer is stopped first, so no new heartbeat is started while the server shuts
            // down.
            _Heartbeat.Dispose();
            _Server.Stop();
        }

        /// <summary>
        /// The box tells its listeners every heartbeat interval that it is alive; the event is not
        /// kept with the others.
        /// </summary>
        void Heartbeat(object state)
        {
            // Ticks that come before Start or after Stop send nothing.
            if (!_Server.IsListening) return;
            // sequence and id 0 keep it apart from the numbered events; since it is not added to
            // _Events, GET api/events never answers it.
            var alive = new JObject { ["sequence"] = 0, ["id"] = 0, ["when"] = Now(), ["code"] = SystemEvent, ["what"] = "SoltedorBoxAlive" };
            // Sent as compact JSON to every open session, without taking _Lock.
            _Server.WebSocketServices["/api/events"].Sessions.BroadcastAsync(alive.ToString(Formatting.None), null);
        }

        /// <summary>
        /// Loads the server certificate, first making a self-signed one with openssl when the file
        /// is missing.
        /// </summary>
        public static X509Certificate2 LoadCertificate(string pfx)
        {
            // Only a missing pfx is created; an existing one is loaded as it is.
            if (!File.Exists(pfx))
            {
                // The PEM files sit beside the pfx (box.pfx gives box.key.pem and box.crt.pem) and
                // stay on disk.
                string key = Path.ChangeExtension(pfx, ".key.pem"), certificate = Path.ChangeExtension(pfx, ".crt.pem");
                // Creates a new 2048-bit RSA key without a passphrase (-nodes) and a certificate
                // for CN=localhost, signed by that key and valid for 3650 days.
                OpenSsl($"req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost -keyout \"{key}\" -out \"{certificate}\"");
                // Mono reads this older pfx encryption only, not OpenSSL 3's default.
                OpenSsl($"pkcs12 -export -in \"{certificate}\" -inkey \"{key}\" -out \"{pfx}\" -passout pass:{CertificatePassword} " +
                    "-certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1");
            }
            // Loads the pfx with the fixed password; a different password or a damaged file throws
            // CryptographicException.
            return new X509Certificate2(pfx, CertificatePassword);
        }

        static void OpenSsl(string arguments)
        {
            // Standard error is captured for the exception text; standard output is not redirected
            // and goes to this process's console.
            var start = new ProcessStartInfo("openssl", arguments) { UseShellExecute = false, RedirectStandardError = true };
            using (var process = Process.Start(start))
            {
                // Reading standard error to its end before WaitForExit keeps openssl from blocking
                // on a full pipe while this process waits for it to exit.
                string error = process.StandardError.ReadToEnd();
                process.WaitForExit();
                // A non-zero exit raises an exception with the command and openssl's message,
                // which stops certificate creation.
                if (process.ExitCode != 0) throw new InvalidOperationException("openssl " + arguments + ": " + error);
            }
        }

        WebSocketSharp.Net.NetworkCredential FindUser(string login)
        {
            lock (_Lock)
            {
                // Users are keyed by login; a missing login gives null.
                var user = _State["users"][login];
                return user != null && (bool)user["active"] ? new WebSocketSharp.Net.NetworkCredential(login, (string)user["password"]) : null;
            }
        }

        /// <summary>
        /// Handles every request: parses the query, routes it, logs it, and writes the answer with
        /// its status, one connection per request.
        /// </summary>
        void Answer(object sender, HttpRequestEventArgs e)
        {
            // The body is read before the lock is taken, so a slow upload does not hold up other
            // requests.
            string body = new StreamReader(e.Request.InputStream, Encoding.UTF8).ReadToEnd();
            int status = 200;
            object reply;
            lock (_Lock)
            {
                // Null when the request carried no identity.
                _User = e.User?.Identity?.Name;
                _Host = e.Request.RemoteEndPoint?.Address.ToString();
                try
                {
                    // Turns the query into a dictionary: "?status=new&with-state" gives {status:
                    // new, with-state: ""}, and "?open" gives {open: ""}. Keys and values are
                    // unescaped; a key given twice makes ToDictionary throw ArgumentException,
                    // which is answered 400.
                    var query = e.Request.Url.Query.TrimStart('?').Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries)
                        .Select(pair => pair.Split(new[] { '=' }, 2)).ToDictionary(pair => Uri.UnescapeDataString(pair[0]), pair => pair.Length > 1 ? Uri.UnescapeDataString(pair[1]) : "");
                    // The path loses its outer slashes, so "/api/devices/" is routed as
                    // "api/devices".
                    reply = Route(e.Request.HttpMethod, e.Request.Url.AbsolutePath.Trim('/'), query, body);
                }
                catch (BoxError error)
                {
                    status = error.Status;
                    reply = Result(false, error.Message);
                }
                catch (Exception error) when (error is JsonException || error is FormatException || error is InvalidCastException
                    || error is XmlException || error is CryptographicException || error is ArgumentException)
                {
                    status = 400;
                    reply = Result(false, error.Message);
                }
                // One line per request, errors included: time on the box clock, login@address,
                // method, raw URL and status.
                _Log.AppendFormat(CultureInfo.InvariantCulture, "{0} {1}@{2} {3} {4} {5}\n", Now(), _User, _Host, e.Request.HttpMethod, e.Request.RawUrl, status);
            }
            // Routes answer either a JToken, sent as compact JSON, or a string, which the OSS
            // routes use for XML.
            string text = reply is JToken json ? json.ToString(Formatting.None) : (string)reply;
            e.Response.StatusCode = status;
            // Each request gets its own connection: a client that reuses one which the server has
            // let go sends its request a second time.
            e.Response.KeepAlive = false;
            // An answer starting with "<" is labelled XML; every other answer, including the empty
            // string of an OSS PUT, is labelled JSON.
            e.Response.ContentType = text.StartsWith("<") ? "application/xml" : "application/json";
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            e.Response.ContentLength64 = bytes.Length;
            e.Response.OutputStream.Write(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Routes a request by method and slash-trimmed path. It answers a JToken or an XML string
        /// and reports failure by throwing BoxError.
        /// </summary>
        object Route(string method, string path, Dictionary<string, string> query, string body)
        {
            string[] p = path.Split('/');
            // Any path whose first segment is not "api" goes to the OSS web service; the empty
            // root path does too.
            if (p[0] != "api") return OssRoute(method, path, body);
            // Fixed routes are matched first on method and path together. Only when none matches
            // are the patterned routes below tried, in the order written.
            switch (method + " " + path)
            {
                case "GET api/dombox/info":
                    // Works on a copy, so that datetime and uptime never end up in the stored info
                    // or in a backup.
                    var info = (JObject)_State["info"].DeepClone();
                    info["datetime"] = Now();
                    // Uptime is given in whole seconds since construction, as a string.
                    info["uptime"] = ((long)(DateTime.UtcNow - _Started).TotalSeconds).ToString(CultureInfo.InvariantCulture);
                    return info;
                case "POST api/dombox/config/backup":
                    // The answer repeats the password beside the bundle.
                    return Backup((string)Body(body)["pass"]);
                case "POST api/dombox/config/restore":
                    var backup = Body(body);
                    // The bundle is base64 of the salt followed by the AES text, and the decrypted
                    // JSON replaces the whole state, devices and users included. Bad base64 gives
                    // FormatException and text that is not JSON gives a JsonException, both
                    // answered 400. Events and the clock offset are kept.
                    _State = JObject.Parse(Encoding.UTF8.GetString(Crypt((string)backup["pass"], Convert.FromBase64String((string)backup["soltedor-bundle"]), false)));
                    AddSystemEvent("configuration restored");
                    return Result(true, null);
                case "GET api/dombox/getlogs":
                    return new JObject { ["pelreren-log-base64"] = Convert.ToBase64String(Encoding.UTF8.GetBytes(_Log.ToString())) };
                case "GET api/config/datetime":
                    return new JObject { ["datetime"] = Now() };
                case "POST api/config/datetime":
                    // The box clock is kept as an offset: posting a time one hour ahead of this
                    // machine stores 3600, and Now adds that to every later time. A date that
                    // cannot be parsed is answered 400.
                    _ClockOffset = (ParseDate(Body(body)["datetime"]) - DateTime.UtcNow).TotalSeconds;
                    AddSystemEvent("clock set");
                    return Result(true, null);
                case "POST api/config/ntp":
                    // The body is merged into the stored ntp setting, so a flag left out of the
                    // body keeps its earlier value for the check below.
                    var ntp = Merge((JObject)_State["ntp"], body);
                    // This machine's clock stands for the time servers.
                    if ((bool?)ntp["ntp-client"] == true && (bool?)ntp["force-ntp-sync"] == true) _ClockOffset = 0;
                    return Result(true, null);
                case "POST api/config/https":
                    var https = Body(body);
                    // The certificate is built only to check the text: PEM that the class cannot
                    // read throws CryptographicException, answered 400, before the state is
                    // touched. The listening certificate stays the one given at construction.
                    new X509Certificate2(Encoding.ASCII.GetBytes((string)https["certificate"] ?? ""));
                    // The body replaces the setting whole, unlike the merging POST of other
                    // settings.
                    _State["https"] = https;
                    return Result(true, null);
                case "GET api/status":
                    // Status reads /proc/meminfo, so this route needs a system that provides that
                    // file.
                    return Status();
                case "GET api/components-version":
                    // Two entries: the server assembly version kept in info, and the runtime's
                    // version.
                    return new JArray(new JObject { ["component"] = "SoltedorBoxServer", ["version"] = (string)_State["info"]["software-version"] },
                        new JObject { ["component"] = "runtime", ["version"] = Environment.Version.ToString() });
                case "POST api/config/instantiate":
                    return Instantiate(Body(body));
                case "GET api/devices":
                    // The optional status filter compares with the device's state status, as in
                    // ?status=new; DeviceView then strips fields according to the query.
                    return new JArray(Devices.Where(d => !query.ContainsKey("status") || (string)d["state"]["status"] == query["status"])
                        .Select(d => DeviceView(d, query)));
                case "POST api/devices/forget":
                    // Without force, the coupled devices stay.
                    foreach (var device in Devices.Where(d => query.ContainsKey("force") || (string)d["state"]["status"] == "new").ToList()) Forget(device, query);
                    return Result(true, null);
                case "POST api/devices/replace-rfnm":
                    return ReplaceRfnm(Body(body));
                case "GET api/events":
                    return Events(null, query);
                case "GET api/dombox/users":
                    // Lists every user, with the password removed.
                    return new JArray(((JObject)_State["users"]).Properties().Select(u => UserView((JObject)u.Value)));
                case "POST api/dombox/templates":
                    _State["templates"] = Body(body);
                    return Result(true, null);
                case "GET api/oss/doors":
                    // Each door is answered together with the device whose configuration links to
                    // it.
                    return new JArray(((JObject)_State["oss-doors"]).Properties().Select(d => OssDoorView((JObject)d.Value)));
                case "DELETE api/oss/doors":
                    // Drops all doors at once; device configurations that name them stay
                    // unchanged.
                    _State["oss-doors"] = new JObject();
                    return Result(true, null);
                case "POST api/control/reboot":
                    // Only an event is made; nothing restarts. serviceReboot true gives "service
                    // restarted", anything else "rebooted".
                    AddSystemEvent((bool?)Body(body)["serviceReboot"] == true ? "service restarted" : "rebooted");
                    return Result(true, null);
            }
            // Box settings use Setting with _State as owner: GET answers the setting, POST merges
            // into it, and DELETE removes it from the state.
            if (BoxSettings.TryGetValue(path, out string setting))
            {
                return Setting(method, _State, setting, body);
            }
            // GET api/holidays, api/day-schedules or api/week-schedules answers the whole array,
            // including its empty slots.
            if (p.Length == 2 && Lists.ContainsValue(p[1]) && method == "GET")
            {
                return _State[p[1]];
            }
            // api/holiday/{n} and the matching schedule routes address one slot; n must parse as
            // an integer, or the request is answered 400.
            if (p.Length == 3 && Lists.TryGetValue(p[1], out string list))
            {
                // Only a posted day or week schedule has its activation checked, and a missing
                // activation passes.
                if (method == "POST") CheckValue(Body(body)["activation"], p[1] == "day-schedule" ? DayActivations : p[1] == "week-schedule" ? WeekActivations : null);
                // A negative n makes the array indexer throw ArgumentOutOfRangeException, which
                // the ArgumentException catch answers 400.
                return Slot(method, (JArray)_State[list], int.Parse(p[2], CultureInfo.InvariantCulture), body);
            }
            if (p.Length == 4 && p[1] == "dombox" && p[2] == "user")
            {
                // Routes api/dombox/user/{login}.
                return User(method, p[3], body);
            }
            if (p.Length == 4 && p[1] == "oss" && p[2] == "doors")
            {
                var doors = (JObject)_State["oss-doors"];
                // POST stores the body as the door, replacing any earlier door under that key.
                if (method == "POST") doors[p[3]] = Body(body);
                else if (doors[p[3]] == null) throw new BoxError(404, "no door " + p[3]);
                else if (method == "GET") return OssDoorView((JObject)doors[p[3]]);
                else if (method == "DELETE") doors.Remove(p[3]);
                return Result(true, null);
            }
            // Routes everything under api/device/{id}; this test runs after the fixed, settings,
            // list, user and door routes.
            if (p.Length >= 3 && p[1] == "device")
            {
                return DeviceRoute(method, p, query, body);
            }
            throw new BoxError(404, "no route " + method + " /" + path);
        }

        /// <summary>
        /// Handles api/device/{id} and its sub-routes, where p[2] is the id and p[3] the action or
        /// setting name.
        /// </summary>
        object DeviceRoute(string method, string[] p, Dictionary<string, string> query, string body)
        {
            // An unknown id is answered 404 on every device route.
            var device = (JObject)_State["devices"][p[2]] ?? throw new BoxError(404, "no device " + p[2]);
            var state = (JObject)device["state"];
            string id = p[2], status = (string)state["status"];
            // Handles api/device/{id} itself.
            if (p.Length == 3 && method == "GET") return DeviceView(device, query);
            // The switch keys on the method and the fourth segment only. So POST
            // api/device/{id}/tag/{n} also goes through the "POST tag" case, which checks the body
            // and then breaks out to the tag setting below.
            switch (method + " " + p[3])
            {
                case "POST couple":
                    // Only a new device can be coupled. The body is merged into its configuration,
                    // which is how its oss-config is set.
                    if (status != "new") throw new BoxError(400, "device " + id + " is coupled already");
                    Merge((JObject)device["configuration"], body);
                    state["status"] = "synced";
                    AddEvent(id, CoupleEvent, "coupled");
                    return Result(true, null);
                case "POST uncouple":
                    if (status == "new") throw new BoxError(400, "device " + id + " is not coupled");
                    state["status"] = "new";
                    // Uncoupling also drops all of the device's tags.
                    device["tags"] = new JObject();
                    AddEvent(id, UncoupleEvent, "uncoupled");
                    return Result(true, null);
                case "POST forget":
                    Forget(device, query);
                    return Result(true, null);
                case "POST reprogram":
                    if (status == "new") throw new BoxError(400, "device " + id + " is not coupled");
                    AddEvent(id, ReprogramEvent, "reprogrammed");
                    return Result(true, null);
                case "POST command":
                    // The command is the first query key: POST …/command?open gives "open".
                    // Without a query it is "", which fails CheckValue with 400.
                    string command = query.Keys.FirstOrDefault() ?? "";
                    CheckValue(command, Commands);
                    // This check comes after the name check, so an unknown command sent to an
                    // offline device is rejected for its name.
                    if ((string)device["operating-mode"] != "online") throw new BoxError(400, "device " + id + " is offline");
                    if (AccessModes.TryGetValue(command, out string accessMode)) state["access-mode"] = accessMode;
                    // rf-test adds rf-event-data with the parent id and the device's stored
                    // quality percentage.
                    AddEvent(id, CommandEvent, command, command == "rf-test"
                        ? new JObject { ["rf-event-data"] = new JObject { ["device"] = device["parent-id"], ["value"] = device["details"]["ble-quality-percentage"] } } : null);
                    return Result(true, null);
                case "POST set-online":
                    string rfnm = (string)Body(body)["rfnmid"];
                    // The new parent must be a device whose product starts with RFNetManager; a
                    // missing rfnmid or an unknown id also fails this check.
                    if (!IsRfnm(rfnm)) throw new BoxError(400, rfnm + " is no RF net manager");
                    device["operating-mode"] = "online";
                    device["parent-id"] = rfnm;
                    AddEvent(id, OnlineEvent, "online");
                    return Result(true, null);
                case "POST set-offline":
                    device["operating-mode"] = "offline";
                    // Offline devices have an empty parent-id, which ReplaceRfnm compares against.
                    device["parent-id"] = "";
                    AddEvent(id, OfflineEvent, "offline");
                    return Result(true, null);
                case "GET parents":
                    // Lists every RF net manager in the inventory with that manager's own signal
                    // figures, whatever device is asked about.
                    return new JArray(Devices.Where(d => IsRfnm((string)d["id"])).Select(d => new JObject
                    {
                        ["device-id"] = d["id"], ["signal-RSSI"] = d["details"]["ble-quality"], ["quality"] = d["details"]["ble-quality-percentage"]
                    }));
                case "GET events":
                    return Events(id, query);
                case "GET bulk-tags":
                    // Answers the tags object, keyed by slot number, as stored.
                    return device["tags"];
                case "GET tags":
                    var tags = (JObject)device["tags"];
                    // Tag names are slot numbers, and the array runs to the highest one with gaps
                    // filled by empty objects. Tags "0" and "3" give four entries {t0, {}, {},
                    // t3}, and no tags give []. A name that is not a number throws
                    // FormatException, answered 400.
                    int count = tags.Properties().Select(t => int.Parse(t.Name, CultureInfo.InvariantCulture) + 1).DefaultIfEmpty(0).Max();
                    return new JArray(Enumerable.Range(0, count).Select(i => tags[i.ToString(CultureInfo.InvariantCulture)] ?? new JObject()));
                case "POST tag":
                    var tag = Body(body);
                    // A missing or null auth-mode or role passes; any other value must be in the
                    // list.
                    CheckValue(tag["auth-mode"], AuthModes);
                    CheckValue(tag["role"], Roles);
                    break;
            }
            // For api/device/{id}/tag/{n}, the tags object is the owner and n the name, so a POST
            // merges into an existing tag.
            if (p[3] == "tag" && p.Length == 5)
            {
                return Setting(method, (JObject)device["tags"], p[4], body);
            }
            // Other four-segment routes map the route name to the device's key, such as config to
            // configuration or readers to external-readers.
            if (p.Length == 4 && DeviceSettings.TryGetValue(p[3], out string setting))
            {
                return Setting(method, device, setting, body);
            }
            throw new BoxError(404, "no route " + method + " /" + string.Join("/", p));
        }

        /// <summary>GET answers the setting, POST merges the body into it, DELETE drops it.</summary>
        object Setting(string method, JObject owner, string name, string body)
        {
            // The owner is _State for box settings, a device for device settings, or a device's
            // tags object for one tag.
            switch (method)
            {
                case "GET":
                    // A setting that is not there is answered 404.
                    return owner[name] ?? throw new BoxError(404, name + " is not set");
                case "POST":
                    // Only an existing object is merged into; a missing setting, or one that is
                    // not an object, is replaced by the body.
                    if (owner[name] is JObject setting) Merge(setting, body);
                    else owner[name] = Body(body);
                    return Result(true, null);
                case "DELETE":
                    if (owner[name] == null) throw new BoxError(404, name + " is not set");
                    // tags is reset to an empty object rather than removed, because the tag routes
                    // and GET tags cast device["tags"] to an object.
                    if (name == "tags") owner[name] = new JObject();
                    else owner.Remove(name);
                    return Result(true, null);
            }
            // Every other verb, PUT included, is answered 405.
            throw new BoxError(405, method + " is not answered here");
        }

        /// <summary>A numbered entry of a list: a deleted one stays as an empty entry, so that the others keep their numbers.</summary>
        static object Slot(string method, JArray list, int index, string body)
        {
            if (method == "POST")
            {
                while (list.Count <= index) list.Add(new JObject());
                list[index] = Body(body);
                return Result(true, null);
            }
            // An empty object counts as no entry. So a slot that was deleted, padded, or posted as
            // {} is answered 404 by GET and DELETE.
            if (index >= list.Count || !((JObject)list[index]).HasValues) throw new BoxError(404, "no entry " + index);
            if (method == "GET") return list[index];
            list[index] = new JObject();
            return Result(true, null);
        }

        /// <summary>
        /// Creates a user on POST to an unknown login; for a known login it answers on GET, merges
        /// on POST and removes on DELETE.
        /// </summary>
        object User(string method, string login, string body)
        {
            var users = (JObject)_State["users"];
            var user = (JObject)users[login];
            if (method == "POST" && user == null)
            {
                user = Body(body);
                // The password is required only when the user is created.
                if (string.IsNullOrEmpty((string)user["password"])) throw new BoxError(400, "a new user needs a password");
                // Values left out of the request are false.
                users[login] = Merge(new JObject { ["login"] = login, ["active"] = false, ["permissions"] = new JObject() }, body);
                // Creation returns before the system event, so only changes to existing users and
                // their deletion are reported.
                return Result(true, null);
            }
            if (user == null) throw new BoxError(404, "no user " + login);
            if (method == "GET") return UserView(user);
            if (method == "POST") Merge(user, body);
            else if (method == "DELETE") users.Remove(login);
            AddSystemEvent("user " + login + " changed");
            return Result(true, null);
        }

        /// <summary>
        /// Removes a device from the inventory after recording a forget event for it.
        /// </summary>
        void Forget(JObject device, Dictionary<string, string> query)
        {
            string id = (string)device["id"];
            // Without force only a new device may be forgotten; the bulk route selects only such
            // devices then, so its loop never throws here.
            if ((string)device["state"]["status"] != "new" && !query.ContainsKey("force")) throw new BoxError(400, "device " + id + " is coupled: forget it with force");
            // The event comes before the removal, because AddEvent reads and updates this device's
            // counters in the state; once the device is removed, that lookup would fail.
            AddEvent(id, ForgetEvent, "forgotten");
            ((JObject)_State["devices"]).Remove(id);
        }

        /// <summary>
        /// Moves children from one RF net manager to another by rewriting their parent-id.
        /// </summary>
        object ReplaceRfnm(JObject details)
        {
            string old = (string)details["old-rfnm"], substitute = (string)details["substitute-rfnm"];
            if (!IsRfnm(old) || !IsRfnm(substitute)) throw new BoxError(400, "both must be RF net managers");
            // A missing or empty list moves every child of the old manager; otherwise only the
            // listed ids that are its children move.
            var children = details["children-to-transfer"]?.Values<string>().ToList() ?? new List<string>();
            foreach (var device in Devices.Where(d => (string)d["parent-id"] == old && (children.Count == 0 || children.Contains((string)d["id"]))))
            {
                device["parent-id"] = substitute;
            }
            AddSystemEvent("RF net manager " + old + " replaced by " + substitute);
            return Result(true, null);
        }

        /// <summary>
        /// Filters the kept events for one device, or for all when device is null, by the query's
        /// sequence, id, date range and count.
        /// </summary>
        object Events(string device, Dictionary<string, string> query)
        {
            // A missing or empty number parameter counts as 0, so it filters nothing.
            long Number(string name) => query.TryGetValue(name, out string value) && value != "" ? long.Parse(value, CultureInfo.InvariantCulture) : 0;
            // A missing, empty or "0" date leaves that end of the range open; other dates are read
            // as UTC unless they carry an offset.
            DateTime Date(string name, DateTime fallback) => query.TryGetValue(name, out string value) && value != "" && value != "0"
                ? DateTime.Parse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal) : fallback;
            DateTime from = Date("fromdate", DateTime.MinValue), to = Date("todate", DateTime.MaxValue);
            long count = Number("count");
            // Keeps an event when its per-device sequence is at or above ?sequence, its global id
            // at or above ?from, and its time within the dates, both ends included. System events
            // have sequence 0, so any ?sequence above 0 leaves them out.
            var events = _Events.Where(ev => (device == null || (string)ev["device"] == device)
                && (long)ev["sequence"] >= Number("sequence") && (long)ev["id"] >= Number("from")
                && ParseDate(ev["when"]) >= from && ParseDate(ev["when"]) <= to);
            // count > 0 keeps the first count events in id order, that is the oldest; 0 keeps them
            // all.
            return new JArray(count > 0 ? events.Take((int)count) : events);
        }

        void AddSystemEvent(string message)
        {
            // The box's own id from info goes into the data's device field, while the event's own
            // device field stays null. host and user are those of the request being answered.
            AddEvent(null, SystemEvent, "system", new JObject
            {
                ["system-event-data"] = new JObject { ["device"] = _State["info"]["id"], ["host"] = _Host, ["user"] = _User, ["message"] = message }
            });
        }

        /// <summary>Keeps the event, numbered per device, and pushes it to every listener.</summary>
        void AddEvent(string device, int code, string what, JObject data = null)
        {
            // Per-device numbering: a device's first event gets 1 and sets event-first to 1, and
            // later events count on from event-last. Events without a device keep sequence 0.
            long sequence = 0;
            if (device != null)
            {
                var state = _State["devices"][device]["state"];
                sequence = (long)state["event-last"] + 1;
                state["event-last"] = sequence;
                if ((long)state["event-first"] == 0) state["event-first"] = sequence;
            }
            // The global id is the number of kept events plus one, so ids run 1, 2, 3 across all
            // devices. _Events is never trimmed, so ids stay unique.
            var ev = new JObject { ["device"] = device, ["sequence"] = sequence, ["id"] = _Events.Count + 1, ["when"] = Now(), ["code"] = code, ["what"] = what };
            // Extra data is merged in as top-level keys beside device, sequence, id, when, code
            // and what.
            if (data != null) ev.Merge(data);
            _Events.Add(ev);
            // Broadcast after the event is kept, while the caller still holds the lock.
            _Server.WebSocketServices["/api/events"].Sessions.BroadcastAsync(ev.ToString(Formatting.None), null);
        }

        /// <summary>The box's configuration, encrypted with the given password.</summary>
        object Backup(string password)
        {
            // Serializes the whole state, user passwords and instantiation keys included, as
            // compact JSON before encrypting it.
            byte[] bundle = Crypt(password, Encoding.UTF8.GetBytes(_State.ToString(Formatting.None)), true);
            AddSystemEvent("configuration saved");
            return new JObject { ["pass"] = password, ["soltedor-bundle"] = Convert.ToBase64String(bundle) };
        }

        /// <summary>AES with a key from the password; the bundle starts with the salt.</summary>
        static byte[] Crypt(string password, byte[] data, bool encrypt)
        {
            // A null or empty password is answered 400, whether encrypting or decrypting.
            if (string.IsNullOrEmpty(password)) throw new BoxError(400, "a password is needed");
            // Encrypting takes the 16 bytes of a new GUID as salt; decrypting reads the salt back
            // from the first 16 bytes of the bundle.
            byte[] salt = encrypt ? Guid.NewGuid().ToByteArray() : data.Take(16).ToArray();
            // Derives the key material from the password and salt with PBKDF2 over 10000
            // iterations. The first 32 bytes become the AES-256 key and the next 16 the IV, so the
            // same password and salt rebuild both for decryption.
            using (var derive = new Rfc2898DeriveBytes(password, salt, 10000))
            using (var aes = Aes.Create())
            {
                aes.Key = derive.GetBytes(32);
                aes.IV = derive.GetBytes(16);
                try
                {
                    using (var transform = encrypt ? aes.CreateEncryptor() : aes.CreateDecryptor())
                    {
                        byte[] result = encrypt ? data : data.Skip(16).ToArray();
                        result = transform.TransformFinalBlock(result, 0, result.Length);
                        // The encrypted bundle is the 16-byte salt followed by the ciphertext;
                        // decrypting answers the plain bytes.
                        return encrypt ? salt.Concat(result).ToArray() : result;
                    }
                }
                catch (CryptographicException)
                {
                    // A padding error from a wrong password or damaged data is answered 400. A
                    // bundle that decrypts but is not JSON fails later, in JObject.Parse.
                    throw new BoxError(400, "wrong password or broken bundle");
                }
            }
        }

        /// <summary>
        /// Stores a serial number and a fresh set of generated keys, and answers the keys.
        /// </summary>
        object Instantiate(JObject config)
        {
            string serial = (string)config["serial-number"];
            // Both serial-number and object-number must be non-empty, but only the serial is kept,
            // in info.
            if (string.IsNullOrEmpty(serial) || string.IsNullOrEmpty((string)config["object-number"])) throw new BoxError(400, "serial-number and object-number are needed");
            _State["info"]["serial-number"] = serial;
            // Makes three new 1024-bit RSA key pairs: one for the root SSH key, and one each for
            // the master and slave system keys.
            using (RSA ssh = new RSACryptoServiceProvider(1024), master = new RSACryptoServiceProvider(1024), slave = new RSACryptoServiceProvider(1024))
            {
                string sshBlob = Convert.ToBase64String(((RSACryptoServiceProvider)ssh).ExportCspBlob(true));
                // RandomHex gives uppercase hex with two characters per byte, so 8 bytes give 16
                // characters. The ppk entry is the CSP blob cut into 64-character lines: a
                // 130-character blob gives (130 + 63) / 64 = 3 lines of 64, 64 and 2. The master
                // and slave ids are the serial with -M and -S appended.
                var keys = new JObject
                {
                    ["success"] = true,
                    ["pelreren-root-passwd"] = RandomHex(8),
                    ["pelreren-root-ssh-key"] = ssh.ToXmlString(true),
                    ["pelreren-root-ssh-key-pub"] = ssh.ToXmlString(false),
                    ["pelreren-root-ssh-ppk"] = new JArray(Enumerable.Range(0, (sshBlob.Length + 63) / 64).Select(i => sshBlob.Substring(i * 64, Math.Min(64, sshBlob.Length - i * 64)))),
                    ["pelreren-system-master-pub"] = master.ToXmlString(false),
                    ["pelreren-system-slave-pub"] = slave.ToXmlString(false),
                    ["pelreren-system-cfg-master"] = RandomHex(16),
                    ["pelreren-system-cfg-slave"] = RandomHex(16),
                    ["pelreren-system-getKeys-MasterDeviceId"] = serial + "-M",
                    ["pelreren-system-getKeys-MasterPrivateKey"] = master.ToXmlString(true),
                    ["pelreren-system-getKeys-SlaveDeviceId"] = serial + "-S",
                    ["pelreren-system-getKeys-SlavePrivateKey"] = slave.ToXmlString(true),
                };
                // The keys, private ones included, are kept in the state and therefore go into
                // backups as well.
                _State["keys"] = keys;
                AddSystemEvent("instantiated as " + serial);
                return keys;
            }
        }

        JObject Status()
        {
            // Each meminfo line "Name:   value kB" becomes Name mapped to the value times 1024 in
            // bytes: "MemTotal: 8000 kB" gives 8192000.
            var memory = File.ReadAllLines("/proc/meminfo").Select(line => line.Split(':'))
                .ToDictionary(pair => pair[0], pair => long.Parse(pair[1].Trim().Split(' ')[0], CultureInfo.InvariantCulture) * 1024);
            // MemAvailable is reported as the free memory.
            long total = memory["MemTotal"], free = memory["MemAvailable"];
            var root = new DriveInfo("/");
            // Percent is integer arithmetic: a total of 1000 with 250 available gives 75. Math.Max
            // stops a zero total from dividing by zero, which gives 0.
            JObject Sizes(long all, long available) => new JObject
            {
                ["Total"] = all.ToString(CultureInfo.InvariantCulture), ["Free"] = available.ToString(CultureInfo.InvariantCulture),
                ["Used"] = (all - available).ToString(CultureInfo.InvariantCulture), ["Percent"] = (100 * (all - available) / Math.Max(all, 1)).ToString(CultureInfo.InvariantCulture)
            };
            // Reports the root file system's sizes, name, mount point and format.
            var mount = Sizes(root.TotalSize, root.AvailableFreeSpace);
            mount["Name"] = root.Name;
            mount["MountPoint"] = root.RootDirectory.FullName;
            mount["FSType"] = root.DriveFormat;
            return new JObject
            {
                ["Vitals"] = new JObject
                {
                    ["@attributes"] = new JObject
                    {
                        ["Hostname"] = Environment.MachineName, ["IPAddr"] = _Server.Address.ToString(), ["Kernel"] = Environment.OSVersion.VersionString,
                        ["Uptime"] = ((long)(DateTime.UtcNow - _Started).TotalSeconds).ToString(CultureInfo.InvariantCulture),
                        ["Processes"] = Process.GetProcesses().Length.ToString(CultureInfo.InvariantCulture)
                    }
                },
                ["Memory"] = new JObject { ["@attributes"] = Sizes(total, free) },
                ["FileSystem"] = new JObject { ["Mount"] = new JArray(new JObject { ["@attributes"] = mount }) }
            };
        }

        /// <summary>
        /// The OSS web service: GET /action answers the pending actions of action.xml, PUT
        /// /action-result keeps the results and drops the processed actions from it, GET and PUT
        /// /configuration read and write configuration.xml.
        /// </summary>
        object OssRoute(string method, string path, string body)
        {
            // Handles the OSS XML routes, which read and write files in the OSS folder.
            if (_OssFolder == null) throw new BoxError(404, "no OSS web service here");
            string actions = Path.Combine(_OssFolder, "action.xml"), configuration = Path.Combine(_OssFolder, "configuration.xml");
            switch (method + " " + path)
            {
                case "GET action":
                    // Without action.xml there are no pending actions, so an empty Actions element
                    // is answered.
                    return File.Exists(actions) ? File.ReadAllText(actions) : "<Actions />";
                case "GET configuration":
                    // The configuration is answered only after it has been written by a PUT.
                    return File.Exists(configuration) ? File.ReadAllText(configuration) : throw new BoxError(404, "no configuration yet");
                case "PUT configuration":
                    // The body is parsed and written back formatted. XML that fails to parse
                    // throws XmlException, answered 400, and the file stays unchanged.
                    File.WriteAllText(configuration, XDocument.Parse(body).ToString());
                    // The empty answer is sent as an empty body labelled JSON.
                    return "";
                case "PUT action-result":
                    var results = XDocument.Parse(body);
                    // Each PUT overwrites action-result.xml, so only the latest results are kept.
                    File.WriteAllText(Path.Combine(_OssFolder, "action-result.xml"), results.ToString());
                    // An action counts as processed when its Result has a Processed element whose
                    // text is exactly "true".
                    var processed = results.Root.Elements("Result").Where(r => (string)r.Element("Processed") == "true").Select(r => (string)r.Element("ActionId")).ToList();
                    if (File.Exists(actions))
                    {
                        var pending = XDocument.Load(actions);
                        // Removes every child of action.xml's root whose ActionId is in the list;
                        // the rest stay pending for the next GET action.
                        pending.Root.Elements().Where(a => processed.Contains((string)a.Element("ActionId"))).Remove();
                        pending.Save(actions);
                    }
                    return "";
            }
            throw new BoxError(404, "no route " + method + " /" + path);
        }

        /// <summary>
        /// A live view over the devices object, so a caller that removes devices while looping must
        /// copy it first, as the bulk forget route does.
        /// </summary>
        IEnumerable<JObject> Devices => ((JObject)_State["devices"]).Properties().Select(d => (JObject)d.Value);

        /// <summary>
        /// A null id is looked up as "", and an unknown id gives false.
        /// </summary>
        bool IsRfnm(string id) => ((string)_State["devices"][id ?? ""]?["product"])?.StartsWith("RFNetManager") == true;

        static JObject DeviceView(JObject device, Dictionary<string, string> query)
        {
            var view = (JObject)device.DeepClone();
            // These keys are left out of every device answer; tags and the four device settings
            // are read through their own routes.
            foreach (var hidden in new[] { "tags", "packid", "multi-user", "inputconfig", "network-config" }) view.Remove(hidden);
            // Only the presence of the key counts: ?with-state alone adds the state, whatever
            // value it has.
            if (!query.ContainsKey("with-state")) view.Remove("state");
            if (!query.ContainsKey("with-details")) view.Remove("details");
            return view;
        }

        static JObject UserView(JObject user)
        {
            // Works on a copy, so removing the password does not touch the stored user.
            var view = (JObject)user.DeepClone();
            view.Remove("password");
            return view;
        }

        /// <summary>A door with the device whose OSS config names it.</summary>
        JObject OssDoorView(JObject door)
        {
            var view = (JObject)door.DeepClone();
            // Links a door by the device configuration's oss-config, which must equal
            // site-id.door-id: site 2 and door 7 match "2.7". The first matching device wins; with
            // none, DeviceId and BodyNumber are null.
            var device = Devices.FirstOrDefault(d => (string)d["configuration"]["oss-config"] == (string)door["site-id"] + "." + (string)door["door-id"]);
            view["DeviceId"] = device?["id"];
            view["BodyNumber"] = device?["details"]["production-data"]["body-number"];
            return view;
        }

        static JObject Merge(JObject target, string body)
        {
            target.Merge(Body(body), Replace);
            return target;
        }

        /// <summary>
        /// An empty body counts as {}. A body that is not a JSON object throws a
        /// JsonReaderException, answered 400.
        /// </summary>
        static JObject Body(string body) => JObject.Parse(string.IsNullOrEmpty(body) ? "{}" : body);

        static void CheckValue(JToken value, string[] allowed)
        {
            // A missing or JSON-null value passes, and any value passes when allowed is null;
            // otherwise the value's string form must match a listed one exactly.
            if (allowed != null && value != null && value.Type != JTokenType.Null && !allowed.Contains((string)value)) throw new BoxError(400, "'" + value + "' is not one of " + string.Join(", ", allowed));
        }

        /// <summary>
        /// error-reason is added only when a reason is given.
        /// </summary>
        static JObject Result(bool success, string reason) => reason == null
            ? new JObject { ["success"] = success } : new JObject { ["success"] = success, ["error-reason"] = reason };

        /// <summary>
        /// Box time is this machine's UTC plus the offset set by POST api/config/datetime, in
        /// DateFormat.
        /// </summary>
        string Now() => DateTime.UtcNow.AddSeconds(_ClockOffset).ToString(DateFormat, CultureInfo.InvariantCulture);

        /// <summary>
        /// A trailing Z or offset in the text gives a UTC result.
        /// </summary>
        static DateTime ParseDate(JToken value) => DateTime.Parse((string)value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);

        /// <summary>
        /// Draws the bytes from the cryptographic generator; BitConverter writes "AB-CD" and the
        /// dashes are removed, leaving two uppercase hex characters per byte.
        /// </summary>
        static string RandomHex(int bytes)
        {
            var data = new byte[bytes];
            using (var random = RandomNumberGenerator.Create()) random.GetBytes(data);
            return BitConverter.ToString(data).Replace("-", "");
        }

        /// <summary>
        /// Builds the state at start: the fixed device inventory, the one user given at
        /// construction, and default settings, lists and keys.
        /// </summary>
        JObject NewState(string user, string password, X509Certificate2 certificate)
        {
            var devices = new JObject();
            // Adds one device: an RF net manager, or a device with a parent, is online, and the
            // rest are offline with an empty parent-id. Managers are mains powered and the rest
            // battery powered, and event counters start at 0.
            void Add(string id, string product, string status, string parent)
            {
                bool rfnm = product.StartsWith("RFNetManager");
                devices[id] = new JObject
                {
                    ["id"] = id, ["operating-mode"] = parent != null || rfnm ? "online" : "offline", ["parent-id"] = parent ?? "",
                    ["product"] = product, ["product-type"] = product, ["product-power"] = rfnm ? "mains" : "battery",
                    ["stored-battery-level"] = "100", ["stored-last-activity"] = Now(),
                    ["state"] = new JObject
                    {
                        ["status"] = status, ["last-activity"] = Now(), ["event-first"] = 0, ["event-last"] = 0, ["access-mode"] = "normal",
                        ["battery-level"] = "100", ["rtc-ok"] = "true", ["input-state"] = "0", ["output-state"] = "0", ["emergency-exit-counter"] = "0"
                    },
                    ["details"] = new JObject
                    {
                        ["network-addr"] = "", ["network-subnetmask"] = "", ["network-gateway"] = "", ["disable-dhcp"] = false, ["network-port"] = "",
                        ["write-acks-in-cptr"] = 0, ["write-cmds-out-cptr"] = 0, ["pending-updates"] = 0,
                        ["firmware-data"] = new JObject { ["firmware-version"] = "1.0" },
                        ["production-data"] = new JObject { ["body-number"] = "B-" + id, ["device-type"] = product },
                        ["ble-quality"] = "-60", ["ble-quality-percentage"] = "80"
                    },
                    ["custom-data"] = new JObject { ["tps-name"] = "", ["mute-buzzer"] = false },
                    ["configuration"] = new JObject
                    {
                        ["open-delay"] = 5, ["permanent-opening-week"] = 0, ["permanent-closing-week"] = 0, ["oss-config"] = "",
                        ["temporary-release-week"] = 0, ["temporary-release-delay"] = 20, ["rfnm-id"] = parent ?? ""
                    },
                    ["external-readers"] = new JObject(),
                    ["inputconfig"] = new JObject(),
                    ["tags"] = new JObject()
                };
            }
            // Creates two RF net managers, three synced devices under them, and two new devices
            // without a parent, which are the ones that can be coupled.
            Add("0A0000000001", "RFNetManagerV2", "synced", null);
            Add("0A0000000002", "RFNetManager", "synced", null);
            Add("0C0000000001", "ENIQPro", "synced", "0A0000000001");
            Add("0C0000000002", "ENIQCylinder", "synced", "0A0000000001");
            Add("0C0000000003", "ENIQGuard", "new", null);
            Add("0C0000000004", "ENIQLoq", "new", null);
            Add("0C0000000005", "ENIQPro", "synced", "0A0000000002");
            // The info id is random on each start, and serial-number stays empty until
            // instantiation. The constructor's login is the only user, active and with all five
            // permissions. The https setting holds the construction certificate as PEM, and the
            // OSS keys are random on each start.
            return new JObject
            {
                ["info"] = new JObject
                {
                    ["id"] = RandomHex(6), ["serial-number"] = "", ["api-version"] = "14",
                    ["software-version"] = typeof(BoxServer).Assembly.GetName().Version.ToString(), ["system-version"] = Environment.OSVersion.VersionString,
                    ["NeedChangePassword"] = "false", ["heartbeat-interval"] = 60, ["ethernet-address"] = "00:00:00:00:00:00",
                    ["offline-message-inbox-count"] = 0, ["offline-message-outbox-count"] = 0, ["offline-message-outbox-counter"] = 0,
                    ["offline-message-outbox-being-filled"] = false, ["upgrading"] = false, ["is-virtual"] = true
                },
                ["users"] = new JObject
                {
                    [user] = new JObject
                    {
                        ["login"] = user, ["password"] = password, ["active"] = true,
                        ["permissions"] = new JObject { ["write"] = true, ["config"] = true, ["events"] = true, ["commands"] = true, ["offline"] = true }
                    }
                },
                ["devices"] = devices,
                ["dst"] = new JObject { ["local-offset"] = "0", ["summer-delta"] = "0", ["summer"] = new JArray(), ["winter"] = new JArray() },
                ["ntp"] = new JObject { ["force-ntp-sync"] = false, ["ntp-client"] = false, ["ntp-server-1"] = "", ["ntp-server-2"] = "", ["ntp-server-3"] = "" },
                ["network"] = new JObject { ["address"] = _Server.Address.ToString(), ["mode"] = "static", ["netmask"] = "255.0.0.0", ["hostname"] = "soltedorbox", ["inet"] = "eth0" },
                ["logs"] = new JObject { ["logs"] = 1, ["php"] = 1, ["syslogs"] = 1 },
                ["https"] = new JObject { ["certificate"] = "-----BEGIN CERTIFICATE-----\n" + Convert.ToBase64String(certificate.RawData, Base64FormattingOptions.InsertLineBreaks) + "\n-----END CERTIFICATE-----\n" },
                ["oss-config"] = new JObject
                {
                    ["desfire"] = new JObject { ["aid"] = "F51BC0", ["key"] = RandomHex(16) },
                    ["classic"] = new JObject { ["start-block"] = "4", ["key"] = RandomHex(6), ["key-type"] = "A" }
                },
                ["oss-doors"] = new JObject(),
                ["special-cards"] = new JObject(),
                ["templates"] = new JObject(),
                ["holidays"] = new JArray(),
                ["day-schedules"] = new JArray(),
                ["week-schedules"] = new JArray()
            };
        }
    }
}
