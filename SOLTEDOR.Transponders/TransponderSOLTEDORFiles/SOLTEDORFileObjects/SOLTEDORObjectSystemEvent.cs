/*
 * System event record of 8 bytes: a type byte, an info byte, a 4-byte date/time and a 2-byte
 * device system ID, read and written in the same order. Unlike the event record, it carries no
 * transponder and no counter. It has no constructor, so the array properties hold null until
 * FillFromByteData or the setters assign them; one of these must run before BuildByteData.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects
{
    public class SOLTEDORObjectSystemEvent : SoltedorBinaryBase
    {
        private byte Byte00_SystemEventTypeIdentifiert;
        private byte Byte01_SystemEventInfo;
        private byte[] Byte02_to_Byte05_DateTime;
        private byte[] Byte06_to_Byte07_Device_SystemID;

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The record has no field markers, so these reads must mirror the write order in
            // BuildByteData exactly.
            this.SystemEventTypeIdentifiert = reader.ReadByte();
            this.SystemEventInfo = reader.ReadByte();
            this.DateTime = reader.ReadBytes(4);
            this.Device_SystemID = reader.ReadBytes(2);
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.SystemEventTypeIdentifiert);
            writer.Write(this.SystemEventInfo);
            writer.Write(this.DateTime);
            // The device ID goes out in its stored order, with no byte reversal.
            writer.Write(this.Device_SystemID);
        }


        public byte SystemEventTypeIdentifiert
        {
            get
            {
                return Byte00_SystemEventTypeIdentifiert;
            }

            set
            {
                Byte00_SystemEventTypeIdentifiert = value;
            }
        }

        public byte SystemEventInfo
        {
            get
            {
                return Byte01_SystemEventInfo;
            }

            set
            {
                Byte01_SystemEventInfo = value;
            }
        }

        public byte[] DateTime
        {
            get
            {
                return Byte02_to_Byte05_DateTime;
            }

            set
            {
                // This check also catches a short read from FillFromByteData, throwing
                // ArgumentOutOfRangeException instead of keeping fewer than 4 bytes.
                if (value.Length != 4)
                    throw new ArgumentOutOfRangeException("value", "DateTime length must by 4 not " + value.Length.ToString());
                Byte02_to_Byte05_DateTime = value;
            }
        }

        public byte[] Device_SystemID
        {
            get
            {
                return Byte06_to_Byte07_Device_SystemID;
            }

            set
            {
                if (value.Length != 2)
                    throw new ArgumentOutOfRangeException("value", "Device_SystemID length must by 2 not " + value.Length.ToString());
                Byte06_to_Byte07_Device_SystemID = value;
            }
        }
    }
}
