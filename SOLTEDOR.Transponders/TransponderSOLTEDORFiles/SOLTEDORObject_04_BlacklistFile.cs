/*
 * Blacklist file made of consecutive blacklist entries with no header or count. BuildByteData
 * writes each held entry in the set's enumeration order. FillFromByteData clears the set and reads
 * entries until the stream ends, adding each through Add so the duplicate check and the 255-entry
 * limit also apply while reading.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    public class SOLTEDORObject_04_BlacklistFile : SoltedorBinaryBase
    {
        //Sind 0 + X * 8 Byte
        private HashSet<SOLTEDORObjectBlacklist> SOLTEDORObjectBlacklistStructs = new HashSet<SOLTEDORObjectBlacklist>();

        public SOLTEDORObject_04_BlacklistFile()
        {
        }


        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            foreach (SOLTEDORObjectBlacklist SOLTEDORObjectBlacklistStruct in SOLTEDORObjectBlacklistStructs)
            {
                SOLTEDORObjectBlacklistStruct.BuildByteData(writer);
            }
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            //Check How many Items
            int objectLength = 0;
            long fileLength = reader.BaseStream.Length;
            long position = reader.BaseStream.Position;
            // Replacing the set discards earlier entries, so re-reading cannot hit the duplicate
            // check against stale data.
            SOLTEDORObjectBlacklistStructs = new HashSet<SOLTEDORObjectBlacklist>();

            // objectLength is 0 on the first pass and is set inside it, so entries are read at i =
            // 0, 8, 16 and so on. With 24 bytes left, three entries are read. The remaining length
            // is expected to be a whole number of entries.
            for (int i = 0; i < (fileLength - position); i = i + objectLength)
            {
                // The constructor arguments only give FillFromByteData an instance to fill; the
                // type and UID are overwritten at once.
                SOLTEDORObjectBlacklist SOLTEDORObjectBlacklistStruct = new SOLTEDORObjectBlacklist(0, new byte[7]);
                SOLTEDORObjectBlacklistStruct.FillFromByteData(reader);
                this.Add(SOLTEDORObjectBlacklistStruct);

                //Länge eines Eintrags abrufen
                if (objectLength == 0)
                {
                    objectLength = (int)reader.BaseStream.Position - (int)position;
                }
            }


        }

        public void Add(SOLTEDORObjectBlacklist Transponder)
        {
            //Check if not already in List
            if (!(SOLTEDORObjectBlacklistStructs.Contains(Transponder)))
            {
                //Check if there is still place in the list
                if (SOLTEDORObjectBlacklistStructs.Count < 255)
                {
                    SOLTEDORObjectBlacklistStructs.Add(Transponder);
                }
                else
                {
                    // Reached at 255 entries, so the count always fits the byte that
                    // GetBlacklistLength returns.
                    throw new ArgumentException("blacklist is full", "Transponder");
                }
            }
            else
            {
                // Duplicates are judged by the HashSet's equality for the entry type.
                throw new ArgumentException("This transponder is already on the blacklist", "Transponder");
            }
        }

        /// <summary>
        /// Index Length of the List
        /// </summary>
        /// <returns></returns>
        public byte GetBlacklistLength()
        {
            return (byte)SOLTEDORObjectBlacklistStructs.Count;
        }

        public SOLTEDORObjectBlacklist GetSOLTEDORObjectBlacklistForIndex(int index)
        {
            if (SOLTEDORObjectBlacklistStructs.Count > index)
            {
                // ElementAt walks the set's enumeration, so an index refers to that order and each
                // call steps through up to index entries. An index at or past the count returns
                // null, while a negative index passes the check and ElementAt throws
                // ArgumentOutOfRangeException.
                return SOLTEDORObjectBlacklistStructs.ElementAt(index);
            }
            return null;
        }

    }
}
