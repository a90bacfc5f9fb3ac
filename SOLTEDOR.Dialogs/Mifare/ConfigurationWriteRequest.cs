/*
 * Builds and parses the payload of dialog command 0x6E, which carries a set of configuration
 * entries keyed by tag and sub-tag. Entries live in a dictionary keyed by each
 * ConfigurationEntry's Key, so a tag/sub-tag pair can be stored only once. Adding a duplicate
 * through either AddConfigEntry overload, or parsing one from a payload, throws. Serialization
 * writes the stored entries back to back with no count or length prefix, and parsing reads entries
 * until the reader is exhausted.
 */
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using System.Collections.Generic;
using System;

namespace SOLTEDOR.Dialogs.Mifare
{
    /// <summary>
    /// A dialog that is used to write configuration tags to a device.
    /// </summary>
    public class ConfigurationWriteRequest : SoltedorDialog
    {
        public ConfigurationWriteRequest() : base(DialogCommand, SoltedorDialogAccessRightFlags.Writable | SoltedorDialogAccessRightFlags.AccessibleOnOEMChannel | SoltedorDialogAccessRightFlags.AccessibleOnManuChannel | SoltedorDialogAccessRightFlags.AccessibleOnUnRegisteredChannel)
        { }

        private ConfigurationWriteRequest(byte command, SoltedorDialogAccessRightFlags accessRights) : base(command, accessRights)
        { }

        /// <summary>
        /// GetValue looks entries up with ConfigurationEntry.CalculateKey(tag, subTag), so that key
        /// must equal the entry's Key for the same pair, or stored entries cannot be found.
        /// </summary>
        private IDictionary<int, ConfigurationEntry> ConfigEntries = new Dictionary<int, ConfigurationEntry>();

        public static byte DialogCommand = 0x6E;

        public int EntryCount
        {
            get { return this.ConfigEntries.Count; }
        }

        public void AddConfigEntry(ConfigurationEntry entry)
        {
            // Dictionary.Add throws ArgumentException when the key is already present, so a second
            // entry for the same tag and sub-tag is rejected rather than replacing the first.
            ConfigEntries.Add(entry.Key, entry);
        }

        public byte[] GetValue(ConfigurationTag tag, byte subTag)
        {
            var index = ConfigurationEntry.CalculateKey(tag, subTag);
            // A missing pair raises ArgumentException naming the tag and sub-tag, instead of the
            // dictionary's KeyNotFoundException.
            if (!ConfigEntries.ContainsKey(index))
            {
                throw new ArgumentException(String.Format("Tag {0} and Subtag {1} not found.", tag, subTag));
            }

            return ConfigEntries[index].Value;
        }

        public void AddConfigEntry(ConfigurationTag tag, byte subTag, byte[] value)
        {
            var entry = new ConfigurationEntry()
            {
                Tag = tag,
                SubTag = subTag,
                Value = value
            };

            this.AddConfigEntry(entry);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Entries go out in the dictionary's enumeration order, not sorted by tag, and no
            // entry count precedes them, so the receiver can only split them by each entry's own
            // encoding.
            foreach (var entry in ConfigEntries.Values)
            {
                writer.Write(entry);
            }
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The payload has no count field, so the loop ends only when the reader reaches the
            // end of the data; an empty payload adds no entries.
            while (!reader.IsAtEnd())
            {
                var entry = new ConfigurationEntry();
                entry.FillFromByteData(reader);
                this.AddConfigEntry(entry);
            }
        }
    }
}
