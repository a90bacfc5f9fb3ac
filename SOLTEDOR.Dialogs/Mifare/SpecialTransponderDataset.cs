/*
 * Describes one special transponder on the wire: the special transponder type byte, a transponder
 * type byte, a seven-byte UID and a mode byte, 10 bytes in all. Reading and writing use the same
 * order. This 10 matches the element length that SpecialTransponderReadResponse gives its base.
 */
using System;
using System.Collections.Generic;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class SpecialTransponderDataset : SoltedorDataset
    {
        public Enums.Firmware.SpecialTransponderType SpecialTransponderType { get; set; }
        public byte TransponderType { get; set; }
        private byte[] _UID;
        public byte[] UID
        {
            get
            {
                return _UID;
            }
            set
            {
                // Allocates the seven-byte buffer on the first assignment. Until then, the getter
                // returns null.
                if (_UID == null)
                {
                    _UID = new byte[7];
                }
                // Copies into the existing buffer. A source longer than seven bytes makes CopyTo
                // throw ArgumentException, and a shorter one leaves the remaining bytes from an
                // earlier value unchanged.
                value.CopyTo(_UID, 0);
            }
        }
        public byte Mode { get; set; }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            SpecialTransponderType = (Enums.Firmware.SpecialTransponderType)reader.ReadByte();
            TransponderType = reader.ReadByte();
            UID = reader.ReadBytes(7);
            Mode = reader.ReadByte();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)SpecialTransponderType);
            writer.Write(TransponderType);
            writer.Write(UID);
            writer.Write(Mode);
        }
    }
}
