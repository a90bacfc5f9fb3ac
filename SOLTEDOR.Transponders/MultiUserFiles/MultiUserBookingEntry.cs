/*
 * Represents one eight-byte booking slot: a device type byte, four serial bytes and three token
 * bytes, written in that order by BuildByteData and read the same way by FillFromByteData. A
 * slot's state comes from its bytes: all 0x00 is free, all 0xFF is not usable, and any other
 * device type counts as used. The factory and Set methods write those marker patterns, and the
 * string method formats a used slot so a data file can report devices it drops.
 */
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Transponders.MultiUserFiles
{
    public class MultiUserBookingEntry : SoltedorBinaryBase
    {
        public byte  DeviceType { get; set; }
        public byte[] DeviceSerial { get; set; } = new byte[4];
        public byte[] TokenOfDevice { get; set; } = new byte[3];

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(DeviceType);
            writer.Write(DeviceSerial);
            writer.Write(TokenOfDevice);
            
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            DeviceType = reader.ReadByte();
            DeviceSerial = reader.ReadBytes(4);
            TokenOfDevice = reader.ReadBytes(3);
        }
        
        public bool IsFreeEntry()
        {
            return EntryContainsJustTheSameByte(0x00);
        }

        /// <summary>
        /// Checks DeviceType only, so type 0 with a nonzero serial is neither free nor used, and
        /// type 0xFF with other bytes is neither used nor not usable.
        /// </summary>
        public bool IsUsedEntry()
        {
            return DeviceType != 0 && DeviceType != 0xFF;
        }
        
        public bool IsNotUsableEntry()
        {
            return EntryContainsJustTheSameByte(0xff);
        }

        /// <summary>
        /// Expects at least four serial bytes and three token bytes; every one of the eight bytes
        /// must equal value.
        /// </summary>
        private bool EntryContainsJustTheSameByte(byte value)
        {
            if (DeviceType != value) return false;
            for (var i = 0; i < 4; i++)
            {
                if (DeviceSerial[i] != value) return false;
            }

            for (var i = 0; i < 3; i++)
            {
                if (TokenOfDevice[i] != value) return false;
            }

            return true;
        }

        #region create new entries

            public static MultiUserBookingEntry CreateNotUsableEntry()
            {
                var e = new MultiUserBookingEntry();
                e.SetToNotUsableEntry();
                return e;
            }

            public static MultiUserBookingEntry CreateFreeEntry()
            {
                var e = new MultiUserBookingEntry();
                e.SetToFreeEntry();
                return e;
            }

            public void SetToFreeEntry()
            {
                DeviceType = 0;
                DeviceSerial = new byte[] { 0, 0, 0, 0 };
                TokenOfDevice = new byte[] { 0, 0, 0  };

            }

            public void SetToNotUsableEntry()
            {
                DeviceType = 255;
                DeviceSerial = new byte[] { 255, 255, 255, 255 };
                TokenOfDevice = new byte[] { 255, 255, 255 };

            }

        #endregion

        #region #################### Migration from old System #######################

        public string CreateDeviceTypeAndSerialString()
        {
            return TypConvertierungen.ByteToHexString(DeviceType) + "." +
                TypConvertierungen.ByteArrayToHexString(DeviceSerial, false, '.');
        }

        #endregion
    }
}
