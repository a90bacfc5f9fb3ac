/*
 * One private day schedule of 13 bytes: a day-schedule system ID byte followed by 12 bytes of
 * quarter-hour data, written and read in that order. The week-schedule file reads these back to
 * back and counts each as 13 bytes in its header length.
 */
using System;
using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects
{
    public class SOLTEDORObjectPrivateDayShedule : SoltedorBinaryBase
    {
        private byte Byte00_Day_Shedule_systemID;
        //Quarter Hours follow
        private byte[] Byte01_to_Byte12_QuatarHours;

        public SOLTEDORObjectPrivateDayShedule()
        {
            Day_Shedule_systemID = 0;
            QuatarHours = new byte[12];
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Day_Shedule_systemID);
            writer.Write(this.QuatarHours);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            this.Day_Shedule_systemID = reader.ReadByte();
            // This read is always 12 bytes; together with the ID byte it gives the 13-byte step
            // the week-schedule file uses.
            this.QuatarHours = reader.ReadBytes(12);
        }
        
        
        
        
        public byte Day_Shedule_systemID
        {
            get
            {
                return Byte00_Day_Shedule_systemID;
            }

            set
            {
                Byte00_Day_Shedule_systemID = value;
            }
        }

        public byte[] QuatarHours
        {
            get
            {
                return Byte01_to_Byte12_QuatarHours;
            }

            set
            {
                // Any length other than 12 throws ArgumentOutOfRangeException, so every entry
                // stays 13 bytes and matches the 11 + count * 13 header arithmetic.
                if (value.Length != 12)
                    throw new ArgumentOutOfRangeException("value", "QuatarHours length must by 12 not " + value.Length.ToString());
                Byte01_to_Byte12_QuatarHours = value;
            }
        }

    }
}
