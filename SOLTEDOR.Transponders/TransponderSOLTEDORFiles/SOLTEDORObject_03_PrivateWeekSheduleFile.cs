/*
 * Private week schedule file: an 11-byte header followed by up to 11 private day schedules of 13
 * bytes each. The header holds a length byte and ten day-schedule IDs, seven for the weekdays and
 * three labelled S0 to S2. Add keeps the length byte at 11 + count * 13 as entries arrive.
 * BuildByteData writes the header and then every day schedule. FillFromByteData reads the header,
 * then reads day schedules until the stream ends, passing each through Add so the same duplicate
 * and size limits apply.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    public class SOLTEDORObject_03_PrivateWeekSheduleFile : SoltedorBinaryBase
    {
        /// <summary>
        /// This is the total file length in bytes, header included. Add recomputes it, so a value
        /// set directly is overwritten by the next Add.
        /// </summary>
        private byte Byte00_Header_Length;
        private byte Byte01_MO_Day_Shedule;
        private byte Byte02_TU_Day_Shedule;
        private byte Byte03_WE_Day_Shedule;
        private byte Byte04_TH_Day_Shedule;
        private byte Byte05_FR_Day_Shedule;
        private byte Byte06_SA_Day_Shedule;
        private byte Byte07_SU_Day_Shedule;
        private byte Byte08_S0_Day_Shedule;
        private byte Byte09_S1_Day_Shedule;
        private byte Byte10_S2_Day_Shedule;

        //Sind 0 + X * 13 Byte
        private HashSet<SOLTEDORObjectPrivateDayShedule> SOLTEDORObjectPrivateDaySheduleStructs = new HashSet<SOLTEDORObjectPrivateDayShedule>();

        public SOLTEDORObject_03_PrivateWeekSheduleFile()
        {
            // 11 is the header size with no day schedules, the same value Add's formula gives for
            // a count of 0.
            this.Header_Length = 11;
            //
            this.MO_Day_Shedule = 0;
            this.TU_Day_Shedule = 0;
            this.WE_Day_Shedule = 0;
            this.TH_Day_Shedule = 0;
            this.FR_Day_Shedule = 0;
            this.SA_Day_Shedule = 0;
            this.SU_Day_Shedule = 0;
            this.S0_Day_Shedule = 0;
            this.S1_Day_Shedule = 0;
            this.S2_Day_Shedule = 0;
        }

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write(this.Header_Length);
            //
            writer.Write(this.MO_Day_Shedule);
            writer.Write(this.TU_Day_Shedule);
            writer.Write(this.WE_Day_Shedule);
            writer.Write(this.TH_Day_Shedule);
            writer.Write(this.FR_Day_Shedule);
            writer.Write(this.SA_Day_Shedule);
            writer.Write(this.SU_Day_Shedule);
            writer.Write(this.S0_Day_Shedule);
            writer.Write(this.S1_Day_Shedule);
            writer.Write(this.S2_Day_Shedule);

            // Each day schedule writes its own 13 bytes. They come out in the HashSet's
            // enumeration order, which is not guaranteed to match the order of the Add calls.
            foreach (var privateDaySheduleStruct in SOLTEDORObjectPrivateDaySheduleStructs)
            {
                privateDaySheduleStruct.BuildByteData(writer);
            }
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // The length byte read here is kept only when no day schedule follows; the first Add
            // replaces it with the computed value.
            this.Header_Length = reader.ReadByte();
            //
            this.MO_Day_Shedule = reader.ReadByte();
            this.TU_Day_Shedule = reader.ReadByte();
            this.WE_Day_Shedule = reader.ReadByte();
            this.TH_Day_Shedule = reader.ReadByte();
            this.FR_Day_Shedule = reader.ReadByte();
            this.SA_Day_Shedule = reader.ReadByte();
            this.SU_Day_Shedule = reader.ReadByte();
            this.S0_Day_Shedule = reader.ReadByte();
            this.S1_Day_Shedule = reader.ReadByte();
            this.S2_Day_Shedule = reader.ReadByte();

            //Check How many Items
            int objectLength = 0;
            // The remaining byte count is fixed from the point where the header ends, so the loop
            // treats the rest of the stream as day schedules.
            long fileLength = reader.BaseStream.Length;
            long position = reader.BaseStream.Position;
            // A fresh set drops any entries from earlier Adds or fills, so they cannot trigger
            // duplicate or size errors.
            SOLTEDORObjectPrivateDaySheduleStructs = new HashSet<SOLTEDORObjectPrivateDayShedule>();

            // objectLength is 0 during the first pass and is set inside it, so the first increment
            // already uses the measured size. With 26 bytes remaining, entries start at i = 0 and
            // i = 13, then i = 26 ends the loop. The remaining count is expected to be a whole
            // number of entries.
            for (int i = 0; i < (fileLength - position); i = i + objectLength)
            {
                SOLTEDORObjectPrivateDayShedule privateDaySheduleStruct = new SOLTEDORObjectPrivateDayShedule();
                privateDaySheduleStruct.FillFromByteData(reader);
                // Going through Add applies the duplicate check and the 11-entry cap while
                // reading, so a stream holding a twelfth entry throws ArgumentException.
                this.Add(privateDaySheduleStruct);

                //Länge einen Tag abrufen
                if (objectLength == 0)
                {
                    // The size is measured from the stream position rather than assumed, so it
                    // follows however many bytes one day schedule reads.
                    objectLength = (int)reader.BaseStream.Position - (int)position;
                }
            }


        }

        public void Add(SOLTEDORObjectPrivateDayShedule PrivateDaySheduleStructClass)
        {
            //Check if not already in List
            if (!(SOLTEDORObjectPrivateDaySheduleStructs.Contains(PrivateDaySheduleStructClass)))
            {
                //Check if there is still place in the list
                if (SOLTEDORObjectPrivateDaySheduleStructs.Count < 11)
                {
                    // Duplicates are judged by the HashSet's equality for the entry type, so two
                    // separate objects with the same ID can both be added.
                    SOLTEDORObjectPrivateDaySheduleStructs.Add(PrivateDaySheduleStructClass);

                    // Keeps the header in step with the list. With 3 entries it is 11 + 3 * 13 =
                    // 50, and the 11-entry cap gives at most 11 + 11 * 13 = 154, which fits in a
                    // byte.
                    Byte00_Header_Length = (byte)(11 + (SOLTEDORObjectPrivateDaySheduleStructs.Count() * 13));
                }
                else
                {
                    // Reached when 11 day schedules are already held; the set is left unchanged.
                    throw new ArgumentException("To many Items for the list", "PrivateDaySheduleStructClass");
                }
            }
            else
            {
                // Reached when the set already contains this entry under its equality; the header
                // length is left unchanged.
                throw new ArgumentException("This Private Day Shedule is already on the list", "PrivateDaySheduleStructClass");
            }
        }

        /// <summary>
        /// Linear search that returns the first entry, in the set's enumeration order, whose
        /// Day_Shedule_systemID matches, or null when none does. Add does not stop two entries from
        /// sharing an ID, so which one is returned then depends on that order.
        /// </summary>
        public SOLTEDORObjectPrivateDayShedule GetSOLTEDORObjectPrivateDaySheduleForDaySheduleSystemID(byte daySheduleSystemID)
        {
            foreach (SOLTEDORObjectPrivateDayShedule SOLTEDORObjectPrivateDaySheduleStruct in SOLTEDORObjectPrivateDaySheduleStructs)
            {
                if (SOLTEDORObjectPrivateDaySheduleStruct.Day_Shedule_systemID == daySheduleSystemID)
                {
                    return SOLTEDORObjectPrivateDaySheduleStruct;
                }
            }

            return null;
        }

        /// <summary>
        /// The setter accepts any value, but FillFromByteData and every Add overwrite it.
        /// </summary>
        public byte Header_Length
        {
            get { return Byte00_Header_Length; }
            set { Byte00_Header_Length = value; }
        }

        public byte MO_Day_Shedule
        {
            get
            {
                return Byte01_MO_Day_Shedule;
            }

            set
            {
                Byte01_MO_Day_Shedule = value;
            }
        }

        public byte TU_Day_Shedule
        {
            get
            {
                return Byte02_TU_Day_Shedule;
            }

            set
            {
                Byte02_TU_Day_Shedule = value;
            }
        }

        public byte WE_Day_Shedule
        {
            get
            {
                return Byte03_WE_Day_Shedule;
            }

            set
            {
                Byte03_WE_Day_Shedule = value;
            }
        }

        public byte TH_Day_Shedule
        {
            get
            {
                return Byte04_TH_Day_Shedule;
            }

            set
            {
                Byte04_TH_Day_Shedule = value;
            }
        }

        public byte FR_Day_Shedule
        {
            get
            {
                return Byte05_FR_Day_Shedule;
            }

            set
            {
                Byte05_FR_Day_Shedule = value;
            }
        }

        public byte SA_Day_Shedule
        {
            get
            {
                return Byte06_SA_Day_Shedule;
            }

            set
            {
                Byte06_SA_Day_Shedule = value;
            }
        }

        public byte SU_Day_Shedule
        {
            get
            {
                return Byte07_SU_Day_Shedule;
            }

            set
            {
                Byte07_SU_Day_Shedule = value;
            }
        }

        public byte S0_Day_Shedule
        {
            get
            {
                return Byte08_S0_Day_Shedule;
            }

            set
            {
                Byte08_S0_Day_Shedule = value;
            }
        }

        public byte S1_Day_Shedule
        {
            get
            {
                return Byte09_S1_Day_Shedule;
            }

            set
            {
                Byte09_S1_Day_Shedule = value;
            }
        }

        public byte S2_Day_Shedule
        {
            get
            {
                return Byte10_S2_Day_Shedule;
            }

            set
            {
                Byte10_S2_Day_Shedule = value;
            }
        }
        
    }
}
