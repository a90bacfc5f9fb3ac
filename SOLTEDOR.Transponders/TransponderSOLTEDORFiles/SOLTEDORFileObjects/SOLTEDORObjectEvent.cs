/*
 * Event record of 20 bytes, read and written in one fixed order. The fields are a type byte, an
 * info byte, a 4-byte date/time, an 8-byte transponder (a type byte plus a 7-byte UID), a 4-byte
 * current number and a 2-byte device system ID. Both constructors allocate arrays of the required
 * sizes, so BuildByteData can run before any fill. The device ID is written as stored, without the
 * byte reversal used by the device authorisation entry.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Transponder;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects
{
    public class SOLTEDORObjectEvent : SoltedorBinaryBase
    {
        private byte Byte00_EventTypeIdentifiert;
        private byte Byte01_EventInfo;
        private byte[] Byte02_to_Byte05_DateTime;
        private Transponder Byte06_to_Byte13_EventTransponder;
        private byte[] Byte14_to_Byte17_CurrentNumber;
        private byte[] Byte18_to_Byte19_Device_SystemID;

        public SOLTEDORObjectEvent()
        {
            EventTypeIdentifiert = 0;
            EventInfo = 0;
            DateTime = new byte[4];
            // FillFromByteData reads into this instance rather than replacing it, so
            // EventTransponder must be non-null before a fill.
            EventTransponder = new Transponder(default(TransponderTypeIdentifier), new byte[7]);
            CurrentNumber = new byte[4];
            Device_SystemID = new byte[2];
        }

        public SOLTEDORObjectEvent(byte eventTypeIdentifier, byte eventInfo)
        {
            EventTypeIdentifiert = eventTypeIdentifier;
            EventInfo = eventInfo;
            DateTime = new byte[4];
            EventTransponder = new Transponder(default(TransponderTypeIdentifier), new byte[7]);
            CurrentNumber = new byte[4];
            Device_SystemID = new byte[2];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.EventTypeIdentifiert);
            writer.Write(this.EventInfo);
            writer.Write(this.DateTime);
            // The transponder is written field by field here, while FillFromByteData lets the
            // Transponder parse itself. The two must keep agreeing on type byte then UID, or the
            // offsets that follow shift.
            writer.Write((byte)this.EventTransponder.TypeIdentifier);
            writer.Write(this.EventTransponder.UID);
            writer.Write(this.CurrentNumber);
            writer.Write(this.Device_SystemID);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.EventTypeIdentifiert = reader.ReadByte();
            this.EventInfo = reader.ReadByte();
            this.DateTime = reader.ReadBytes(4);
            // This mutates the existing EventTransponder in place, so any caller holding that
            // object sees the new type and UID.
            this.EventTransponder.FillFromByteData(reader);
            this.CurrentNumber = reader.ReadBytes(4);
            this.Device_SystemID = reader.ReadBytes(2);
        }



        public byte EventTypeIdentifiert
        {
            get
            {
                return Byte00_EventTypeIdentifiert;
            }

            set
            {
                Byte00_EventTypeIdentifiert = value;
            }
        }

        public byte EventInfo
        {
            get
            {
                return Byte01_EventInfo;
            }

            set
            {
                Byte01_EventInfo = value;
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
                // The fixed length keeps the following fields at their offsets. A short read
                // during FillFromByteData also ends up here and throws ArgumentOutOfRangeException
                // rather than storing a truncated field.
                if (value.Length != 4)
                    throw new ArgumentOutOfRangeException("value", "DateTime length must by 4 not " + value.Length.ToString());
                Byte02_to_Byte05_DateTime = value;
            }
        }

        public Transponder EventTransponder
        {
            get
            {
                return Byte06_to_Byte13_EventTransponder;
            }

            set
            {
                Byte06_to_Byte13_EventTransponder = value;
            }
        }

        public byte[] CurrentNumber
        {
            get
            {
                return Byte14_to_Byte17_CurrentNumber;
            }

            set
            {
                if (value.Length != 4)
                    throw new ArgumentOutOfRangeException("value", "CurrentNumber length must by 4 not " + value.Length.ToString());
                Byte14_to_Byte17_CurrentNumber = value;
            }
        }

        public byte[] Device_SystemID
        {
            get
            {
                return Byte18_to_Byte19_Device_SystemID;
            }

            set
            {
                if (value.Length != 2)
                    throw new ArgumentOutOfRangeException("value", "Device_SystemID length must by 2 not " + value.Length.ToString());
                Byte18_to_Byte19_Device_SystemID = value;
            }
        }

    }
}
