using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;
using System.Collections.Generic;
using System.Linq;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    /// <summary>
    /// Stellt die Systemevent-Datei des Transpoders dar
    /// </summary>
    public class SOLTEDORObject_06_SystemEventsFile : SoltedorBinaryBase
    {
        #region private
        private HashSet<SOLTEDORObjectSystemEvent> SOLTEDORObjectSystemEventStructs = new HashSet<SOLTEDORObjectSystemEvent>();
        #endregion
        #region Methoden

        /// <summary>
        /// Erzeugt die Bytes der Datei
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            foreach (SOLTEDORObjectSystemEvent whitelistEntry in SOLTEDORObjectSystemEventStructs)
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
            SOLTEDORObjectSystemEventStructs = new HashSet<SOLTEDORObjectSystemEvent>();
            // Reads fixed-size records until the stream ends. The record size is measured from the
            // first record, and a zero-length first record would keep the loop from advancing.
            for (int i = 0; i < endOfReader - offset; i += tempLength)
            {
                SOLTEDORObjectSystemEvent temp = new SOLTEDORObjectSystemEvent();
                temp.FillFromByteData(reader);
                // A duplicate event throws and stops the read; this list has no size limit.
                Add(temp);
                if (tempLength == 0)
                {
                    tempLength = (int)(reader.BaseStream.Position - offset);
                }
            }
        }

        /// <summary>
        /// Fügt der Systemeventliste ein <see cref="SOLTEDORObjectSystemEvent"/> hinzu
        /// </summary>
        /// <param name="SystemEvent">der hinzu zufügende <see cref="SOLTEDORObjectSystemEvent"/></param>
        public void Add(SOLTEDORObjectSystemEvent SystemEvent)
        {

            if (!SOLTEDORObjectSystemEventStructs.Contains(SystemEvent))
            {
                {
                    SOLTEDORObjectSystemEventStructs.Add(SystemEvent);
                }
            }
            else { throw new System.ArgumentException("This system event is already on the list", "SystemEvent"); }
        }
        /// <summary>
        /// Gibt die Anzahl der Systemeventstructs als Int zurück
        /// </summary>
        /// <returns>Die Anazht der SOLTEDORObjectSystemEvent Structs als Int</returns>
        public int GetSystemEventListCountAsInt()
        {
            return SOLTEDORObjectSystemEventStructs.Count;
        }
        /// <summary>
        /// Gibt die SOLTEDORObjectSystemEvent aus der Collection bei dem gegeben Index
        /// </summary>
        public SOLTEDORObjectSystemEvent GetSOLTEDORObjectSystemEventForIndex(int index)
        {
            if (SOLTEDORObjectSystemEventStructs.Count > index)
            {
                // The index follows HashSet enumeration order, which is not guaranteed to be
                // insertion order, and each call walks the set from the start.
                return (SOLTEDORObjectSystemEventStructs.ElementAt<SOLTEDORObjectSystemEvent>(index));
            }
            return null;
        }
        #endregion
    }
}
