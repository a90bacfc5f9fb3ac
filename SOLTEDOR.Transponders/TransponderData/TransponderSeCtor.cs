using SOLTEDOR.Enums.Transponder;
using SOLTEDOR.HelpFunctions.Encryption;

namespace SOLTEDOR.Transponders.TransponderData
{
    /// <summary>
    /// Datenobjekt für ein Sektor-Datei auf dem Transponder, welche
    /// Schlüssel-Sektoren enthalten (auf unsicheren Lesegeräten muss auf Anhieb 
    /// auf den Sektor geschrieben werden können!). 
    /// </summary>
    public class TransponderSector : TransponderDataBase
    {

        /// <summary>
        /// First sector number holding the card-bound encrypted data. It is stored as given and
        /// never range-checked.
        /// </summary>
        private byte startSector;

        private byte sectorCount;

        /// <summary>
        /// The key array is kept by reference, so callers that change it later also change this
        /// object.
        /// </summary>
        private byte[] sectorWriteKey;

        /// <summary>
        /// Gibt die Anzahl der Sektoren an, in welchen die transpondergebundenen verschlüsselten Daten stehen
        /// </summary>
        /// <returns>
        /// Anzahl der Sektoren
        /// </returns>
        public byte GetSectorCount()
        {
            return sectorCount;
        }

        /// <summary>
        /// Gibt den ersten Sektor an in welchem die transpondergebundenen verschlüsselten Daten stehen
        /// </summary>
        /// <returns>
        /// Sektornummer
        /// </returns>
        public byte GetSectorStart()
        {
            return startSector;
        }

        /// <summary>
        /// Gibt den zum zu schreibenden Sektor gehörenden Sektor-Schlüssel-Schreibschlüssel zurück
        /// </summary>
        /// <returns>
        /// AES128-Schreibschlüssel
        /// </returns>
        public byte[] GetSectorWriteKey()
        {
            // Returns the stored array itself, not a copy. Writing into the result alters this
            // sector's key.
            return sectorWriteKey;
        }
        
        /// <summary>
        /// Konstruktor, bei welchem der Datei-Typ (ein Objekt der Klasse File) angegeben werden kann
        /// </summary>
        /// <param name="FileNumber">Enthält die Dateinummer des Transponders</param>
        /// <param name="StartSector">Enthält die Startsektornummer, in welcher die Schlüssel auf' Transponder stehen </param>
        /// <param name="SectorCount">Enthält die Anzahl der Schlüssel auf dem Transponder</param>
        /// <param name="SectorWriteKey">Enthält den Schreibschlüssel, mit welchem es möglich ist auf den Sektor zu schreiben</param>
        /// <param name="FileBytes">Enthält die Bytezusammstellung</param>
        public TransponderSector(TransponderFileIdentifierObject FileNumber, byte StartSector, byte SectorCount, byte[] SectorWriteKey, byte[] FileBytes)
            : base(FileNumber, FileBytes)
        {
            // No checks are made: a null or wrongly sized key and a zero sector count are all
            // accepted. A count of zero means the data covers no sectors.
            startSector = StartSector;
            sectorCount = SectorCount;
            sectorWriteKey = SectorWriteKey;
        }
    }
}
