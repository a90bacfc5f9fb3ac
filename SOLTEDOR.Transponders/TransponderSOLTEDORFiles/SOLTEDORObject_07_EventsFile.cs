using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;
using System.Collections.Generic;
using System.Linq;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    /// <summary>
    /// Stellt die Event-Datei des Transpoders dar
    /// </summary>
    public class SOLTEDORObject_07_EventsFile : SoltedorBinaryBase
    {
        #region private
        private HashSet<SOLTEDORObjectEvent> SOLTEDORObjectEventStructs = new HashSet<SOLTEDORObjectEvent>();
        #endregion
        #region Methoden

        /// <summary>
        /// Erzeugt die Bytes der Datei
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            foreach (SOLTEDORObjectEvent whitelistEntry in SOLTEDORObjectEventStructs)
            {
                whitelistEntry.BuildByteData(writer);
            }
        }

        /// <summary>
        /// Liest aus der gegebenen Datei die Datei,
        /// die Felder dieses Objekts werden damit überschieben
        /// </summary>
        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            int tempLength = 0;
            long endOfReader = reader.BaseStream.Length;
            long offset = reader.BaseStream.Position;
            SOLTEDORObjectEventStructs = new HashSet<SOLTEDORObjectEvent>();
            // All records are taken to be the size of the first one; a record that reads zero
            // bytes leaves the stride at 0 and the loop does not advance.
            for (int i = 0; i < endOfReader - offset; i += tempLength)
            {
                SOLTEDORObjectEvent temp = new SOLTEDORObjectEvent();
                temp.FillFromByteData(reader);
                // Identical events throw here, so a log with two equal entries cannot be read.
                Add(temp);
                if (tempLength == 0)
                {
                    tempLength = (int)(reader.BaseStream.Position - offset);
                }
            }
        }

        /// <summary>
        /// Fügt der Eventliste ein <see cref="SOLTEDORObjectEvent"/> hinzu
        /// </summary>
        /// <param name="Event">der hinzu zufügende <see cref="SOLTEDORObjectEvent"/></param>
        public void Add(SOLTEDORObjectEvent Event)
        {

            if (!SOLTEDORObjectEventStructs.Contains(Event))
            {
                {
                    SOLTEDORObjectEventStructs.Add(Event);
                }
            }
            else { throw new System.ArgumentException("This event is already on the list", "Event"); }
        }
        /// <summary>
        /// Gibt die Anzahl der Eventstructs als Int zurück
        /// </summary>
        /// <returns>Die Anazht der SOLTEDORObjectEvent Structs als Int</returns>
        public int GetEventListCountAsInt()
        {
            return SOLTEDORObjectEventStructs.Count;
        }
        /// <summary>
        /// Gibt die SOLTEDORObjectEvent aus der Collection bei dem gegeben Index
        /// </summary>
        public SOLTEDORObjectEvent GetSOLTEDORObjecEventForIndex(int index)
        {
            if (SOLTEDORObjectEventStructs.Count > index)
            {
                // The index follows HashSet enumeration order, and each call walks the set from
                // the start.
                return (SOLTEDORObjectEventStructs.ElementAt<SOLTEDORObjectEvent>(index));
            }
            return null;
        }
        #endregion
    }
}
