/*
 * Parses the 0x6F reply: a status byte followed by configuration entries, stored in a dictionary
 * keyed by a number derived from each entry's tag and subtag. GetValue looks a value up by the
 * same pair through ConfigurationEntry.CalculateKey, so lookups match the keys assigned while
 * parsing. BuildByteData writes the status byte and then the stored entries.
 */
using System.Collections.Generic;

using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class ConfigurationReadResponse : SoltedorDialog
    {
        #region Constants

        public static byte DialogCommand = 0x6F;

        #endregion Constants

        #region Properties

        /// <summary>
        /// Keys come from ConfigurationEntry.Key when parsing and from CalculateKey when looking
        /// up, so both must derive the same number from a given tag and subtag pair.
        /// </summary>
        private IDictionary<int, ConfigurationEntry> ConfigEntries = new Dictionary<int, ConfigurationEntry>();

        #endregion Properties

        #region Constructors

        public ConfigurationReadResponse()
            : base(DialogCommand, SoltedorDialogAccessRightFlags.Client0 | SoltedorDialogAccessRightFlags.Client1 | SoltedorDialogAccessRightFlags.Client6 | SoltedorDialogAccessRightFlags.Lmsi)
        { }

        #endregion ctor

        private ConfigurationReadResponse(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

        #region Methods

        public byte[] GetValue(ConfigurationTag tag, byte subTag)
        {
            int key = ConfigurationEntry.CalculateKey(tag, subTag);
            if (!ConfigEntries.ContainsKey(key))
            {
                // A missing pair throws ArgumentException naming the tag and subtag; there is no
                // null or default return.
                throw new System.ArgumentException(string.Format("Tag {0} and Subtag {1} not found.", tag, subTag));
            }
            return ConfigEntries[key].Value;
        }

        /// <summary>
        /// Every tag and subtag pair must be unique. A repeated pair aborts parsing with
        /// SOLTEDORDialogException, leaving the entries parsed so far in place.
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The status byte must be consumed before any entry is parsed, because entries follow
            // it directly.
            this.ReadStatusByte(reader);
            while (!reader.IsAtEnd())
            {
                ConfigurationEntry entry = new ConfigurationEntry();
                entry.FillFromByteData(reader);

                int key = entry.Key;

                if (this.ConfigEntries.ContainsKey(key))
                {
                    throw new SOLTEDORDialogException(string.Format("Tag {0} and SubTag {1} are already used.", entry.Tag, entry.SubTag));
                }

                this.ConfigEntries.Add(key, entry);
            }
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            this.WriteStatusByte(writer);
            foreach (ConfigurationEntry entry in ConfigEntries.Values)
            {
                writer.Write(entry);
            }
        }
        #endregion //Methods
    }
}
