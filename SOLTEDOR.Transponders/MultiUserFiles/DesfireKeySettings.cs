/*
 * Maps two DESFire key-settings bytes onto named bit fields, with one BitVector32 per byte. Static
 * sections fix the layout once: in byte 1, four one-bit flags take bits 0–3 and
 * AuthenticationLevel takes bits 4–7; in byte 2, PossibleNumberOfApplicationKeys takes bits 0–3,
 * then NotUsed, FileIdSize and TypeOfEncryption follow. A raw byte read from a card can be loaded
 * and its fields inspected, or fields can be set and the byte read back.
 */
using System.Collections.Specialized;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Transponders.MultiUserFiles
{
    public class DesfireKeySettings
    {
        /// <summary>
        /// Each vector carries one byte in its low bits; the Set methods replace the whole vector,
        /// so every field of that byte changes at once.
        /// </summary>
        private BitVector32 KeySettings1 = new BitVector32(0);
        private BitVector32 KeySettings2 = new BitVector32(0);

        /// <summary>
        /// Maximum 1 makes a one-bit section; each chained section starts right after the previous
        /// one, so this flag is bit 0 and the next ones are bits 1, 2 and 3.
        /// </summary>
        static readonly BitVector32.Section ApplicationMasterKeyChangeableSection = BitVector32.CreateSection(short.Parse("1"));
        static readonly BitVector32.Section ApplicationMasterKeyNeededForReadingFilesSection = BitVector32.CreateSection(short.Parse("1"), ApplicationMasterKeyChangeableSection);
        static readonly BitVector32.Section ApplicationMasterKeyNeededForCreatingFilesSection = BitVector32.CreateSection(short.Parse("1"), ApplicationMasterKeyNeededForReadingFilesSection);
        static readonly BitVector32.Section ApplicationMasterKeyChangeableBit3Section = BitVector32.CreateSection(short.Parse("1"), ApplicationMasterKeyNeededForCreatingFilesSection);
        /// <summary>
        /// Maximum 15 needs four bits, so this covers bits 4–7; AuthenticationLevel 3 with only bit
        /// 0 set gives byte 0x31.
        /// </summary>
        static readonly BitVector32.Section AuthenticationLevelSection = BitVector32.CreateSection(short.Parse("15"), ApplicationMasterKeyChangeableBit3Section);
        // Second byte 
        static readonly BitVector32.Section PossibleNumberOfApplicationKeysSection = BitVector32.CreateSection(short.Parse("15"));
        static readonly BitVector32.Section NotUsedSection = BitVector32.CreateSection(short.Parse("1"), PossibleNumberOfApplicationKeysSection);
        static readonly BitVector32.Section FileIdSizeSection = BitVector32.CreateSection(short.Parse("1"), NotUsedSection);
        /// <summary>
        /// Maximum 4 needs three bits, and the section starts at bit 6; TypeOfEncryption 2 with
        /// three application keys gives 0x83.
        /// </summary>
        static readonly BitVector32.Section TypeOfEncryptionSection = BitVector32.CreateSection(short.Parse("4"), FileIdSizeSection);

        public bool ApplicationMasterKeyChangeable
        {
            // Reads true only when the bit is 1; the setter writes 1 or 0.
            get { return KeySettings1[ApplicationMasterKeyChangeableSection] == 1; }
            set { KeySettings1[ApplicationMasterKeyChangeableSection] = value ? 1 : 0; }
        }

        public bool ApplicationMasterKeyNeededForReadingFiles
        {
            get { return KeySettings1[ApplicationMasterKeyNeededForReadingFilesSection] == 1; }
            set { KeySettings1[ApplicationMasterKeyNeededForReadingFilesSection] = value ? 1 : 0; }
        }

        public bool ApplicationMasterKeyNeededForCreatingFiles
        {
            get { return KeySettings1[ApplicationMasterKeyNeededForCreatingFilesSection] == 1; }
            set { KeySettings1[ApplicationMasterKeyNeededForCreatingFilesSection] = value ? 1 : 0; }
        }

        public bool ApplicationMasterKeyConfigChangeable
        {
            get { return KeySettings1[ApplicationMasterKeyChangeableBit3Section] == 1; }
            set { KeySettings1[ApplicationMasterKeyChangeableBit3Section] = value ? 1 : 0; }
        }

        public byte AuthenticationLevel
        {
            get { return (byte)KeySettings1[AuthenticationLevelSection]; }
            set { KeySettings1[AuthenticationLevelSection] = value; }
        }

        public byte GetKeySettingsByte1()
        {
            // The cast to byte keeps the low eight bits of the vector.
            return (byte)KeySettings1.Data;
        }
        public void SetKeySettingsByte1(byte keySettings)
        {
            KeySettings1 = new BitVector32(keySettings);
        }

        public byte PossibleNumberOfApplicationKeys
        {
            get { return (byte)KeySettings2[PossibleNumberOfApplicationKeysSection]; }
            set { KeySettings2[PossibleNumberOfApplicationKeysSection] = value; }
        }

        public bool NotUsed
        {
            get { return KeySettings2[NotUsedSection] == 1; }
            set { KeySettings2[NotUsedSection] = value ? 1 : 0; }
        }

        public byte FileIdSize
        {
            get { return (byte)KeySettings2[FileIdSizeSection]; }
            set { KeySettings2[FileIdSizeSection] = value; }
        }

        public byte TypeOfEncryption
        {
            get { return (byte)KeySettings2[TypeOfEncryptionSection]; }
            set { KeySettings2[TypeOfEncryptionSection] = value; }
        }

        public byte GetKeySettingsByte2()
        {
            return (byte)KeySettings2.Data;
        }
        public void SetKeySettingsByte2(byte keySettings)
        {
            KeySettings2 = new BitVector32(keySettings);
        }
    }
}
