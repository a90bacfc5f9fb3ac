using SOLTEDOR.HelpFunctions.Tools.Binary;

namespace SOLTEDOR.Dialogs
{
    /// <summary>
    /// SOLTEDORDataset-Basisklasse. Normalerweise sollten Datensätze von SOLTEDORDataset abgeleitet sein
    /// und nicht von SOLTEDORBinaryBase, da diese Klasse-Standardmässig keine Checks auf dem Objekt ausführt.
    /// </summary>
    public class SoltedorDataset : SoltedorBinaryBase
    {
        /// <summary>
        /// Datasets turn the reader check off, so a record may leave bytes unread for the next
        /// record in the same stream.
        /// </summary>
        public SoltedorDataset()
        {
            this.IsReaderCheckActive = false;
        }

        protected override void CheckReaderAfterReading(SoltedorBinaryReader data)
        {
            // Bewusst nichts machen
        }
    }
}
