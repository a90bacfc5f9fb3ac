/*
 * Declares Newtonsoft.Json classes for a system-information payload whose values sit under
 * "@attributes" keys. Each wrapper class therefore holds one nested object, and the real values
 * live one level deeper. FileSystemInfo holds the mounts, each a MountedElement wrapping a
 * PartitionInfo, while MemoryAttribute wraps MemoryInfo. Sizes, percentages and counts all stay
 * strings, with no parsing or unit handling here.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace GarmeBex.Entities.SystemEntities
{
    /// <summary>
    /// Binds to the JSON array under "Mount" and stays null when the key is absent.
    /// </summary>
    public class FileSystemInfo
    {
        [JsonProperty("Mount")]
        public IEnumerable<MountedElement> Mount { get; set; }
    }

    public class MemoryAttribute
    {
        [JsonProperty("@attributes")]
        public MemoryInfo Memory { get; set; }
    }

    public class MemoryInfo
    {
        [JsonProperty("Free")]
        public string Free { get; set; }

        [JsonProperty("Used")]
        public string Used { get; set; }

        [JsonProperty("Total")]
        public string Total { get; set; }

        [JsonProperty("Percent")]
        public string Percent { get; set; }
    }

    public class MountedElement
    {
        [JsonProperty("@attributes")]
        public PartitionInfo PartitionInfo { get; set; }
    }

    /// <summary>
    /// Every member is a string, so numeric values such as Free, Total or Inodes must be parsed by
    /// the caller.
    /// </summary>
    public class PartitionInfo
    {
        [JsonProperty("MountPointID")]
        public string MountPointID { get; set; }

        [JsonProperty("FSType")]
        public string FSType { get; set; }

        [JsonProperty("Name")]
        public string Name { get; set; }

        [JsonProperty("Free")]
        public string Free { get; set; }

        [JsonProperty("Used")]
        public string Used { get; set; }

        [JsonProperty("Total")]
        public string Total { get; set; }

        [JsonProperty("Percent")]
        public string Percent { get; set; }

        [JsonProperty("MountOptions")]
        public string MountOptions { get; set; }

        [JsonProperty("Inodes")]
        public string Inodes { get; set; }

        [JsonProperty("MountPoint")]
        public string MountPoint { get; set; }
    }

    public class SystemInfoAttributes
    {
        [JsonProperty("@attributes")]
        public SystemInfo Info { get; set; }
    }
}
