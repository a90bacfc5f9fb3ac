using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;
using System.Collections.Generic;
using System.Linq;

namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    /// <summary>
    /// Stellt die Whitelist-Datei des Transpoders dar
    /// </summary>
    public class SOLTEDORObject_05_WhitelistFile : SoltedorBinaryBase
    {
        #region private
        /// <summary>
        /// The HashSet rejects duplicates through the entry type's equality, and its iteration
        /// order decides the write order.
        /// </summary>
        private HashSet<SOLTEDORObjectWhitelist> SOLTEDORObjectWhitelistStructs = new HashSet<SOLTEDORObjectWhitelist>();
        #endregion
        #region Methoden

        /// <summary>
        /// Erzeugt die Bytes der Datei
        /// </summary>
        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            foreach (SOLTEDORObjectWhitelist whitelistEntry in SOLTEDORObjectWhitelistStructs)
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
            SOLTEDORObjectWhitelistStructs = new HashSet<SOLTEDORObjectWhitelist>();
            // The stride is the size of the first entry read; every later entry is assumed to be
            // the same size. If the first entry consumes nothing, the stride stays 0 and the loop
            // does not advance.
            for (int i = 0; i < endOfReader - offset; i += tempLength)
            {
                SOLTEDORObjectWhitelist temp = new SOLTEDORObjectWhitelist(0x00, new byte[7]);
                temp.FillFromByteData(reader);
                // Add throws on a duplicate entry or once 255 entries are held, which aborts the
                // read.
                Add(temp);
                if (tempLength == 0)
                {
                    tempLength = (int)(reader.BaseStream.Position - offset);
                }
            }
        }

        /// <summary>
        /// Fügt der Whitelist ein <see cref="SOLTEDORObjectWhitelist"/> hinzu
        /// </summary>
        /// <param name="Transponder">der hinzu zufügende <see cref="SOLTEDORObjectWhitelist"/></param>
        public void Add(SOLTEDORObjectWhitelist Transponder)
        {

            if (!SOLTEDORObjectWhitelistStructs.Contains(Transponder))
            {
                // The limit keeps the count representable in the single byte returned by
                // GetWhitelistLength.
                if (SOLTEDORObjectWhitelistStructs.Count < 255)
                {
                    SOLTEDORObjectWhitelistStructs.Add(Transponder);
                }
                else { throw new System.ArgumentException("whitelist is full", "Transponder"); }
            }
            else { throw new System.ArgumentException("This transponder is already on the whitelist", "Transponder"); }
        }
        /// <summary>
        /// Gibt die aktuelle Anzahl der Transponderinformationen im mit 255 maximal
        /// </summary>
        /// <returns>die Anzahl der Transponderinformationen in der Whitelist</returns>
        public byte GetWhitelistLength()
        {
            return (byte)SOLTEDORObjectWhitelistStructs.Count;
        }
        /// <summary>
        /// Gibt die SOLTEDORObjectWhitelist aus der Collection bei dem gegeben Index
        /// </summary>
        public SOLTEDORObjectWhitelist GetSOLTEDORObjectWhitelistForIndex(int index)
        {
            if (SOLTEDORObjectWhitelistStructs.Count > index)
            {
                // The index follows HashSet enumeration order, and each call walks the set from
                // the start.
                return (SOLTEDORObjectWhitelistStructs.ElementAt<SOLTEDORObjectWhitelist>(index));
            }
            return null;
        }
        #endregion
    }
}
