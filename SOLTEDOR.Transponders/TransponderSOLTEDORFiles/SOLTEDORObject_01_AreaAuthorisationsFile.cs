/*
 * Keeps area authorisation entries in a list whose index matches each entry's Area_SystemID, and
 * converts that list to and from a binary stream. FillFromByteData reads same-sized entries up to
 * the end of the stream and numbers them 0, 1, 2 and so on. Each entry goes through Add, which
 * keeps the index rule by appending, overwriting or padding with placeholder entries.
 * BuildByteData writes the entries back in index order, placeholders included.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;
using SOLTEDOR.HelpFunctions.Tools.SerialData;
using SOLTEDOR.HelpFunctions.Tools;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    public class SOLTEDORObject_01_AreaAuthorisationsFile : SoltedorBinaryBase
    {
        #region Vars

        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        List<SOLTEDORObjectAreaAuthorisation> SOLTEDORObjectAreaAuthorisationStructs = new List<SOLTEDORObjectAreaAuthorisation>();

        #endregion

        #region Override


        /// <summary>
        /// The output follows list order, so an entry's place in the bytes follows its area ID; an
        /// empty list writes nothing.
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            foreach (SOLTEDORObjectAreaAuthorisation DO in SOLTEDORObjectAreaAuthorisationStructs)
            {
                DO.BuildByteData(writer);
            }
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            // This stays zero until the first entry is read, and then it is used as the step for
            // every later entry.
            int arrayElementSize = 0;
            long baseStreamLength = reader.BaseStream.Length;
            long baseStreamPosition = reader.BaseStream.Position;
            int _Area_SystemID = 0;
            SOLTEDORObjectAreaAuthorisationStructs = new List<SOLTEDORObjectAreaAuthorisation>();
            // loopCount moves only by that step, so the entry count is the remaining length
            // divided by the first entry's size, rounded up. Example: 30 bytes left and a 6-byte
            // first entry give loopCount 0, 6, 12, 18 and 24, so five entries.
            for (int loopCount = 0; loopCount < baseStreamLength - baseStreamPosition; loopCount += arrayElementSize)
            {
                SOLTEDORObjectAreaAuthorisation deviceAuthorisationSructs = new SOLTEDORObjectAreaAuthorisation(_Area_SystemID, UHFControlledDevices.None);
                deviceAuthorisationSructs.FillFromByteData(reader);
                Add(deviceAuthorisationSructs);

                // IDs run in step with the list count, so Add always appends during a fill.
                _Area_SystemID += 1;

                if (arrayElementSize == 0)
                {
                    arrayElementSize = (int)(reader.BaseStream.Position - baseStreamPosition);
                }
            }
        }

        #endregion

        #region Functions

        public void Add(SOLTEDORObjectAreaAuthorisation AresAuthorisationStructClass)
        {
            // An ID equal to the count is appended, and a smaller ID overwrites the entry at that
            // index. A negative ID lands in the overwrite branch, where the list indexer throws
            // ArgumentOutOfRangeException.
            if (AresAuthorisationStructClass.Area_SystemID == SOLTEDORObjectAreaAuthorisationStructs.Count)
            {
                SOLTEDORObjectAreaAuthorisationStructs.Add(AresAuthorisationStructClass);
            }
            else if (AresAuthorisationStructClass.Area_SystemID < SOLTEDORObjectAreaAuthorisationStructs.Count)
            {
                SOLTEDORObjectAreaAuthorisationStructs[AresAuthorisationStructClass.Area_SystemID] = AresAuthorisationStructClass;
            }
            else
            {
                // Example: with 2 entries and ID 5, missingFields is 3, so placeholders 2, 3 and 4
                // are added and the entry lands at index 5.
                int missingFields = AresAuthorisationStructClass.Area_SystemID - SOLTEDORObjectAreaAuthorisationStructs.Count;
                //Erstelle leere Einträge um die Lsite aufzufüllen
                for (int i = 0; i < missingFields; i++)
                {
                    SOLTEDORObjectAreaAuthorisation SOLTEDORObjectAreaAuthorisationClass = new SOLTEDORObjectAreaAuthorisation(SOLTEDORObjectAreaAuthorisationStructs.Count, 0);
                    SOLTEDORObjectAreaAuthorisationStructs.Add(SOLTEDORObjectAreaAuthorisationClass);
                }
                //Zum Schluss das Element hinzufügen
                SOLTEDORObjectAreaAuthorisationStructs.Add(AresAuthorisationStructClass);

            }
        }

        public SOLTEDORObjectAreaAuthorisation GetSOLTEDORObjectAreaAuthorisationForAreaSystemID(int Bereich_SystemID)
        {
            try
            {
                // Index and area ID are kept equal, so this is a direct lookup.
                return SOLTEDORObjectAreaAuthorisationStructs[Bereich_SystemID];
            }
            catch (Exception ex)
            {
                // Any ID outside the list is logged and turned into null, so callers must check
                // for null.
                logger.Warn("Abgefangene Exception in GetSOLTEDORObjectAreaAuthorisationForAreaSystemID. Gebe null zurück.", ex);
                return null;
            }
        }

        public int GetAreaAuthorisationListCountAsInt()
        {
            return this.SOLTEDORObjectAreaAuthorisationStructs.Count;
        }

        #endregion
    }
}
