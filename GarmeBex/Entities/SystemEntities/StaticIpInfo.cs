/*
 * Newtonsoft.Json models of a system status report. SystemStatus groups the vitals, memory and
 * file-system sections, and SystemInfo holds host facts such as hostname, kernel, uptime and
 * process counts. Each JsonProperty attribute fixes the JSON key, so a C# property can be renamed
 * without changing which key it reads.
 */
namespace GarmeBex.Entities.SystemEntities
{
    /// <summary>
    /// Every property is a string, so numeric-looking fields such as Processes or LoadAvg stay as
    /// text and need parsing before any arithmetic.
    /// </summary>
    public class SystemInfo
    {
        [Newtonsoft.Json.JsonProperty("Hostname")]
        public string Hostname { get; set; }

        [Newtonsoft.Json.JsonProperty("IPAddr")]
        public string IPAddr { get; set; }

        [Newtonsoft.Json.JsonProperty("Kernel")]
        public string Kernel { get; set; }

        [Newtonsoft.Json.JsonProperty("Distro")]
        public string Distro { get; set; }

        [Newtonsoft.Json.JsonProperty("Uptime")]
        public string Uptime { get; set; }

        [Newtonsoft.Json.JsonProperty("Users")]
        public string Users { get; set; }

        [Newtonsoft.Json.JsonProperty("LoadAvg")]
        public string LoadAvg { get; set; }

        [Newtonsoft.Json.JsonProperty("SysLang")]
        public string SysLang { get; set; }

        [Newtonsoft.Json.JsonProperty("CodePage")]
        public string CodePage { get; set; }

        [Newtonsoft.Json.JsonProperty("Processes")]
        public string Processes { get; set; }

        [Newtonsoft.Json.JsonProperty("ProcessesRunning")]
        public string ProcessesRunning { get; set; }

        [Newtonsoft.Json.JsonProperty("ProcessesSleeping")]
        public string ProcessesSleeping { get; set; }
    }

    public class SystemStatus
    {
        /// <summary>
        /// The JSON key Vitals binds to the Info property, whose type is SystemInfoAttributes
        /// rather than SystemInfo.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("Vitals")]
        public SystemInfoAttributes Info { get; set; }

        [Newtonsoft.Json.JsonProperty("Memory")]
        public MemoryAttribute Memory { get; set; }

        [Newtonsoft.Json.JsonProperty("FileSystem")]
        public FileSystemInfo FileSystem { get; set; }
    }
}
