/*
 * Device authorisation entry of 3 bytes: a 2-byte device system ID, then a week-schedule system
 * ID. The device ID passes through CreateInvertByteArray on both read and write, so the on-card
 * byte order is the reverse of the in-memory one and a write followed by a read restores it.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.Helper;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects
{
    public class SOLTEDORObjectDeviceAuthorisation : SoltedorBinaryBase
    {
        private byte[] Byte00_to_Byte01_Device_SystemID;
        private byte Byte02_Week_Shedule_SystemID;

        public SOLTEDORObjectDeviceAuthorisation()
        {
            this.Device_SystemID = new byte[2];
            this.Week_Shedule_SystemID = 0;
        }

        public SOLTEDORObjectDeviceAuthorisation(int device_SystemID, byte week_Shedule_SystemID)
        {
            // The helper's result must be exactly 2 bytes long, or the Device_SystemID setter
            // throws.
            this.Device_SystemID = TransponderHelpers.Create2ByteByteArrayFromInt(device_SystemID);
            this.Week_Shedule_SystemID = week_Shedule_SystemID;
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.Device_SystemID = TransponderHelpers.CreateInvertByteArray(reader.ReadBytes(2));
            this.Week_Shedule_SystemID = reader.ReadByte();
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(TransponderHelpers.CreateInvertByteArray(this.Device_SystemID));
            writer.Write(this.Week_Shedule_SystemID);
        }




        public byte[] Device_SystemID
        {
            get
            {
                return Byte00_to_Byte01_Device_SystemID;
            }

            set
            {
                // A null value throws NullReferenceException at this check. Any length other than
                // 2 throws ArgumentOutOfRangeException, which keeps the entry at 3 bytes.
                if (value.Length != 2)
                    throw new ArgumentOutOfRangeException("value", "Device_SystemID length must by 2 not " + value.Length.ToString());
                Byte00_to_Byte01_Device_SystemID = value;
            }
        }

        public byte Week_Shedule_SystemID
        {
            get
            {
                return Byte02_Week_Shedule_SystemID;
            }

            set
            {
                Byte02_Week_Shedule_SystemID = value;
            }
        }
    }
}
