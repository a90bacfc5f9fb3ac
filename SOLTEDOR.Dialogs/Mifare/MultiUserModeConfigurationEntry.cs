/*
 * Holds a multi-user-mode configuration record: a packed 32-bit word followed by four single
 * bytes. The packed word is kept in a BitVector32 and exposed through three properties, each of
 * which reads or writes one section of it.
 */
using System.Collections.Specialized;

using SOLTEDOR.Enums.Firmware;

using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class MultiUserModeConfigurationEntry : SoltedorBinaryBase
    {
        /// <summary>
        /// Sections run upward from bit 0: ClassicStartSector in bits 0–3, InitValForCounter in
        /// bits 4–7 and AutoInstallMultiUserFiles in bit 8. For example, 3, 5 and true give 3 +
        /// 5·16 + 256 = 339 (0x153).
        /// </summary>
        private static readonly BitVector32.Section ClassicStartSectorSection = BitVector32.CreateSection(0x0F);
        private static readonly BitVector32.Section InitValForCounterSection = BitVector32.CreateSection(0x0F, ClassicStartSectorSection);
        private static readonly BitVector32.Section AutoInstallMultiUserFilesSection = BitVector32.CreateSection(0x1, InitValForCounterSection);

        private BitVector32 TransponderMifareConfig = new BitVector32();

        public AuthModes AuthMode { get; set; } = AuthModes.Desfire;

        public byte ClassicStartSector
        {
            get
            {
                return (byte)TransponderMifareConfig[ClassicStartSectorSection];
            }
            set
            {
                // BitVector32 masks an assigned value to the width of the section, so a value
                // above 15 keeps only its low four bits; for example, 18 stores 2.
                TransponderMifareConfig[ClassicStartSectorSection] = value;
            }
        }

        public byte InitValForCounter
        {
            get
            {
                return (byte)TransponderMifareConfig[InitValForCounterSection];
            }

            set
            {
                TransponderMifareConfig[InitValForCounterSection] = value;
            }
        }

        public bool AutoInstallMultiUserFiles
        {
            get
            {
                return TransponderMifareConfig[AutoInstallMultiUserFilesSection] == 1;
            }

            set
            {
                TransponderMifareConfig[AutoInstallMultiUserFilesSection] = value ? 1 : 0;
            }
        }

        public byte MultiUserModeWeekplan { get; set; }

        public byte TimeoutReopening { get; set; }

        public byte BlinkTimeInSeconds { get; set; }


        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TransponderMifareConfig.Data);
            writer.Write((byte)AuthMode);
            writer.Write(MultiUserModeWeekplan);
            writer.Write(TimeoutReopening);
            writer.Write(BlinkTimeInSeconds);

        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The whole 32-bit word is kept, so bits above bit 8 that no property exposes survive
            // a read followed by a write.
            int TransponderMifareConfigData = (int)reader.ReadUInt32();
            TransponderMifareConfig = new BitVector32(TransponderMifareConfigData);

            AuthMode = (AuthModes)reader.ReadByte();
            MultiUserModeWeekplan = reader.ReadByte();
            TimeoutReopening = reader.ReadByte();
            BlinkTimeInSeconds = reader.ReadByte();
        }
    };    
}
