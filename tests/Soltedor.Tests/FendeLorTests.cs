/*
 * Exercises the FendeLor and Seal helpers against local files and loopback sockets. The config
 * manager is driven through save, load, a command-line override, a missing file and reload on
 * change. The async job queue, ParamContainer, Helpers.VisitObject and TcpConversation are checked
 * directly. Logging runs in a separate AppDomain that executes EntryPoint. The sample classes give
 * these facts the shapes they inspect, and each run uses fresh file names so runs share no files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using FendeLor;
using Seal.Logging;
using Seal.Tools;
using Xunit;

namespace Soltedor.Tests
{
    /// <summary>
    /// Holds defaulted properties and a public field, so VisitObject is shown both kinds of member.
    /// "default" is the name expected when no file is loaded.
    /// </summary>
    public class SampleConfig
    {
        public string Name { get; set; } = "default";
        public int Port { get; set; } = 1;
        public int Counter;
    }

    /// <summary>
    /// An indexer, seen as "Item", and a property with no getter: members VisitObject has to report
    /// without reading.
    /// </summary>
    public class IndexedSample
    {
        public int this[int i] => i;
        public string Secret { set { } }
    }

    /// <summary>
    /// Closes the generic manager over SampleConfig.
    /// </summary>
    public class SampleConfigManager : ConfigManagerBase<SampleConfig>
    {
    }

    public static class EntryPoint
    {
        public static int Main(string[] args)
        {
            // Logs only when called as "log" with the log config path, and returns 0 then. Any
            // other arguments return 1, which fails the logging fact.
            if (args.Length == 2 && args[0] == "log")
            {
                ILogger logger = Logger.InstanceNew(args[1]);
                logger.AsInfo("door opened");
                logger.AsError("door jammed", new InvalidOperationException("motor"));
                return 0;
            }
            return 1;
        }
    }

    public class FendeLorTests
    {
        /// <summary>
        /// A GUID per call keeps runs and facts from sharing files in the working directory.
        /// </summary>
        static string TempFile(string suffix)
        {
            // A relative name: ConfigManagerBase takes any argument starting with '/' for an option.
            return "fendelor-" + Guid.NewGuid().ToString("N") + suffix;
        }

        [Fact]
        public void ConfigManager_SavesLoadsAndRaisesChangeEvent()
        {
            string file = TempFile("-config.xml");
            var writer = new SampleConfigManager();
            writer.Config.Name = "door-1";
            writer.Config.Port = 4711;
            Assert.True(writer.Save(file));

            var reader = new SampleConfigManager();
            Assert.True(reader.Load(file));
            Assert.Equal("door-1", reader.Config.Name);
            Assert.Equal(4711, reader.Config.Port);
            // ConfigFilePath keeps the path exactly as it was passed.
            Assert.Equal(file, reader.ConfigFilePath);

            // A command-line option overrides the value read from the file.
            var options = new SampleConfigManager();
            // The file comes first and the option after it; the option's 99 replaces 4711 from the
            // file.
            Assert.True(options.Process(new[] { file, "-port:99" }));
            Assert.Equal(99, options.Config.Port);

            var changed = new ManualResetEventSlim();
            SampleConfig seen = null;
            // The handler is added before AutoReload is turned on, and seen is written before the
            // event is set, so it is current after the wait.
            reader.ConfigFileHasChanged += (s, e) => { seen = e.ConfigData; changed.Set(); };
            reader.AutoReload = true;
            writer.Config.Name = "door-2";
            Assert.True(writer.Save(file));
            // Change detection is given 30 s.
            Assert.True(changed.Wait(TimeSpan.FromSeconds(30)));
            Assert.Equal("door-2", seen.Name);
        }

        [Fact]
        public void ConfigManager_MissingFileCreatesDefault()
        {
            string file = TempFile("-config.xml");
            var manager = new SampleConfigManager();
            // The missing file is not loaded; a default file is written in its place by name.
            Assert.False(manager.Load(file));
            Assert.Equal("default", manager.Config.Name);
        }

        [Fact]
        public void AsyncJobQueue_RunsJobsInOrderAndReportsExceptions()
        {
            var done = new List<int>();
            var failures = new List<Exception>();
            var finished = new ManualResetEventSlim();
            // Disposing the queue comes after finished, which is enqueued last, so every earlier
            // job has run.
            using (var queue = new AsyncJobQueue())
            {
                queue.JobExceptionThrown += (s, e) => failures.Add(e.JobException);
                queue.EnqueueItem(() => { Thread.Sleep(50); done.Add(1); }, "first");
                // The throwing job is reported through JobExceptionThrown and the queue moves on
                // to the next job.
                queue.EnqueueItem(() => { throw new InvalidOperationException("bad job"); });
                queue.EnqueueItem(() => done.Add(2), "second");
                queue.EnqueueItem(finished.Set);
                Assert.True(finished.Wait(TimeSpan.FromSeconds(10)));
            }
            // 1 before 2 despite the first job's 50 ms sleep shows the jobs run one after another.
            Assert.Equal(new[] { 1, 2 }, done);
            Assert.Single(failures);
            Assert.Equal("bad job", failures[0].Message);
        }

        [Fact]
        public void ParamContainer_ParsesPairs()
        {
            // Keys are matched without regard to case, spaces and quotes are stripped, and
            // "broken" without '=' yields no key.
            var p = new ParamContainer(" Host = 'box' ,port=443\nname=\"a\"\nbroken,port=1");
            Assert.True(p.Exists("HOST"));
            Assert.Equal("box", p.GetValue<string>("host"));
            Assert.Equal(443, p.GetValue<int>("Port"));
            Assert.Equal(0, p.GetValueOrDefault<int>("missing"));
            // "a" does not convert to int, so the default 0 comes back.
            Assert.Equal(0, p.GetValueOrDefault<int>("name"));
            Assert.Throws<ArgumentException>(() => p.GetValue<int>("missing"));
            // Keys come back lower-cased in the order read, with the repeated port kept.
            Assert.Equal(new List<string> { "host", "port", "name", "port" }, p.GetKeys());
        }

        [Fact]
        public void Helpers_VisitObjectGivesMemberTypes()
        {
            var seen = new Dictionary<string, Type>();
            Helpers.VisitObject(new SampleConfig(), (name, type, value) => { seen[name] = type; return true; });
            Assert.Equal(typeof(string), seen["Name"]);
            Assert.Equal(typeof(int), seen["Counter"]);
            // An indexer and a write-only property are visited without being read.
            Helpers.VisitObject(new IndexedSample(), (name, type, value) => { seen[name] = type; return true; });
            Assert.Equal(typeof(string), seen["Secret"]);
            Assert.Equal(typeof(int), seen["Item"]);
        }

        [Fact]
        public void Logger_WritesLogFile()
        {
            // A full path, because the log4net config naming it is read inside the other domain.
            string log = Path.GetFullPath(TempFile(".log"));
            string config = TempFile("-log-config.xml");
            File.WriteAllText(config,
                "<log4net><appender name=\"file\" type=\"log4net.Appender.FileAppender\">" +
                "<file value=\"" + log + "\" /><appendToFile value=\"true\" />" +
                "<layout type=\"log4net.Layout.PatternLayout\"><conversionPattern value=\"%level %message%newline\" /></layout>" +
                "</appender><root><level value=\"ALL\" /><appender-ref ref=\"file\" /></root></log4net>");
            LoggerConfigurator.LogConfigFilePath = config;
            Assert.Equal(config, LoggerConfigurator.GetLogConfigurationFilePath());

            // Seal.Logging names its logger after the entry assembly, which a test host lacks: the
            // logging runs in a domain that executes this assembly's entry point.
            var domain = AppDomain.CreateDomain("logging");
            // ExecuteAssembly returns Main's value, so 0 means the logging branch ran.
            Assert.Equal(0, domain.ExecuteAssembly(typeof(EntryPoint).Assembly.Location, new[] { "log", config }));
            AppDomain.Unload(domain);

            string text = File.ReadAllText(log);
            Assert.Contains("INFO door opened", text);
            Assert.Contains("ERROR door jammed", text);
            // The exception's message is written with the error line.
            Assert.Contains("motor", text);
        }

        [Fact]
        public void TcpConversation_WaitsForMatchingReply()
        {
            // Port 0 lets the system pick a free port, which is read back next.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            // The reply goes out in two writes 100 ms apart, so the client must join the pieces.
            // The last sleep keeps the connection open until the client has matched.
            var server = Task.Run(() =>
            {
                using (var client = listener.AcceptTcpClient())
                {
                    var stream = client.GetStream();
                    var buffer = new byte[100];
                    int n = stream.Read(buffer, 0, buffer.Length);
                    string request = Encoding.ASCII.GetString(buffer, 0, n);
                    byte[] part1 = Encoding.ASCII.GetBytes("STATUS ");
                    stream.Write(part1, 0, part1.Length);
                    Thread.Sleep(100);
                    byte[] part2 = Encoding.ASCII.GetBytes(request.Trim() + " OK\n");
                    stream.Write(part2, 0, part2.Length);
                    Thread.Sleep(200);
                }
            });
            var conversation = new TcpConversation("127.0.0.1", port);
            // The joined reply is "STATUS " plus the trimmed request plus " OK\n", which the regex
            // ends on.
            Assert.Equal("STATUS PING OK\n", conversation.WaitForResponse("PING\n", new Regex("OK\n$"), 5000));
            server.Wait();
            listener.Stop();
        }

        [Fact]
        public void TcpConversation_PeerCloseEndsTheWait()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            var server = Task.Run(() =>
            {
                using (var client = listener.AcceptTcpClient())
                {
                    // Sends a reply that never matches and closes at once.
                    var data = Encoding.ASCII.GetBytes("NO");
                    client.GetStream().Write(data, 0, data.Length);
                }
            });
            var watch = System.Diagnostics.Stopwatch.StartNew();
            Assert.Null(new TcpConversation("127.0.0.1", port).WaitForResponse("PING", new Regex("OK"), 5000));
            // Well under the 5000 ms timeout, so the peer's close, not the timeout, ended the
            // wait.
            Assert.True(watch.ElapsedMilliseconds < 4000, "the wait went on after the peer closed");
            server.Wait();
            listener.Stop();
        }
    }
}
