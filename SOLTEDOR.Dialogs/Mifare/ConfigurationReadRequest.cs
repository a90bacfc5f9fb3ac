/*
 * Builds the request for dialog command 0x6F, which asks for configuration values by tag and
 * subtag. Callers add entries, and BuildByteData writes them back to back in the order they were
 * added.
 */
using System.Collections.Generic;

using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class ConfigurationReadRequest : SoltedorDialog
    {
        #region Constants

        /// <summary>
        /// ConfigurationReadResponse carries the same command value, which is how a reply is paired
        /// with this request.
        /// </summary>
        public static byte DialogCommand = 0x6F;

        #endregion Constants

        #region Properties

        public int EntryCount { get { return this.ConfigEntries.Count; } }

        private ICollection<ConfigurationEntry> ConfigEntries = new List<ConfigurationEntry>();

        #endregion Properties

        #region Constructors

        public ConfigurationReadRequest()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Client0 | SoltedorDialogAccessRightFlags.Client1 | SoltedorDialogAccessRightFlags.Client6 | SoltedorDialogAccessRightFlags.Lmsi)
        { }

        #endregion ctor

        private ConfigurationReadRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

        #region Methods

        public void AddConfigEntry(ConfigurationEntry entry)
        {
            this.ConfigEntries.Add(entry);
        }

        public void AddConfigEntry(ConfigurationTag tag, byte subTag)
        {
            // A read request only names the entry, so Value is left null, and the entry's own
            // serialization decides what is written for it.
            this.AddConfigEntry(new ConfigurationEntry { Tag = tag, SubTag = subTag, Value = null });
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            foreach (ConfigurationEntry entry in ConfigEntries)
            {
                writer.Write(entry);
            }
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Entries are parsed back to back until the reader is exhausted, and each entry's
            // FillFromByteData decides how many bytes it consumes.
            while (!reader.IsAtEnd())
            {
                ConfigurationEntry entry = new ConfigurationEntry();
                entry.FillFromByteData(reader);
            }
        }
        #endregion //Methods
    }
}
