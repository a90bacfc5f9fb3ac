/*
 * Pairs an area system ID with a week-schedule system ID. The binary form is one byte:
 * BuildByteData writes only the week-schedule ID and FillFromByteData reads only that byte back,
 * so Area_SystemID lives only in memory and a caller must set it again after reading.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;


namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects
{
    public class SOLTEDORObjectAreaAuthorisation : SoltedorBinaryBase
    {
        private int Int_Area_SystemID;
        private byte Byte00_Week_Shedule_SystemID;

        public SOLTEDORObjectAreaAuthorisation(int area_SystemID, byte weekShedule_SystemID)
        {
            this.Int_Area_SystemID = area_SystemID;
            this.Week_Shedule_SystemID = weekShedule_SystemID;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Week_Shedule_SystemID);
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // Consumes exactly one byte, so the reader must already be positioned at this entry.
            this.Week_Shedule_SystemID = reader.ReadByte();
        }




        public byte Week_Shedule_SystemID
        {
            get
            {
                return Byte00_Week_Shedule_SystemID;
            }

            set
            {
                Byte00_Week_Shedule_SystemID = value;
            }
        }

        public int Area_SystemID
        {
            get
            {
                return Int_Area_SystemID;
            }

            set
            {
                Int_Area_SystemID = value;
            }
        }
    }
}
