using System;
using System.IO;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools.Binary
{
    /// <summary>
    /// Basisklasse für binäre Datenklassen
    /// </summary>
    [Serializable]
    public class SoltedorBinaryBase : IByteConvertible, ISoltedorBinaryCompatible
    {
        static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Soll nach dem Parsen (FillFromByteData) geprüft werden wieviel der Leser gelesen hat.
        /// Unterteilung ist beispielsweise nötig, da es Applikationen gibt, in denen mehr Daten als eigentlich nötig übergeben werden.
        /// </summary>
        public bool IsReaderCheckActive { get; set; }

        public SoltedorBinaryBase()
        {
            IsReaderCheckActive = false;
        }

        /// <summary>
        /// Interface für Serializables
        /// </summary>
        /// <returns></returns>
        public virtual byte[] BuildByteData()
        {
            byte[] buffer = null;
            MemoryStream memory = new MemoryStream();
            using (SoltedorBinaryWriter data = new SoltedorBinaryWriter(memory))
            {
                BuildByteData(data);
                data.Flush();
                // GetBuffer returns the whole internal buffer, which can be larger than the data
                // written, so it is cut to Position bytes.
                buffer = ArrayHelper.SliceArray(memory.GetBuffer(), 0, (int)memory.Position);
                memory = null;
            }
            return buffer;
        }

        /// <summary>
        /// Interface für Serializables
        /// </summary>
        /// <param name="bytes"></param>
        public virtual void FillFromByteData(byte[] bytes)
        {
            MemoryStream memStream = null;
            try
            {
                // Throws ArgumentNullException for null bytes.
                memStream = new MemoryStream(bytes);
                using (SoltedorBinaryReader data = new SoltedorBinaryReader(memStream))
                {
                    // The reader now owns the stream and closes it when disposed, so it is cleared
                    // here to stop the finally block from disposing it again.
                    memStream = null;
                    FillFromByteData(data);
                    // Runs after the subclass has parsed, while the reader is still open; it only
                    // logs and never throws.
                    CheckReaderAfterReading(data);
                }
            }
            finally
            {
                if( memStream != null)
                {
                    memStream.Dispose();
                }
            }
        }

        /// <summary>
        /// Vergleicht die ByteArrayGrößen.
        /// </summary>
        /// <param name="data"></param>
        protected virtual void CheckReaderAfterReading(SoltedorBinaryReader data)
        {
            #region Compare length: Position vs ArraySize
            if (IsReaderCheckActive)
            {
                if (!data.IsAtEnd())
                {
                    logger.Warn("Parsen von {0} beendet. Die übergebenen Daten wurde bis Position {1} eingelesen, haben jedoch eine Gesamtlänge von {2}.",
                        this.GetType(),
                        data.BaseStream.Position,//Position: Start im Buffer
                        data.BaseStream.Length //Buffer.Length
                    );
                }
            }
            #endregion
        }

        /// <summary>
        /// Interface für Serializables
        /// </summary>
        /// <param name="writer"></param>
        public virtual void BuildByteData(SoltedorBinaryWriter writer)
        {
            // Subclasses must override both BuildByteData(SoltedorBinaryWriter) and
            // FillFromByteData(SoltedorBinaryReader). The byte[] overloads depend on them.
            throw new NotImplementedException("Diese Funktion (BuildByteData) muss in der vererbten Klasse " + GetType().Name + " überschrieben werden.");
        }

        /// <summary>
        /// Interface für Serializables
        /// </summary>
        /// <param name="reader"></param>
        public virtual void FillFromByteData(SoltedorBinaryReader reader)
        {
            throw new NotImplementedException("Diese Funktion (FillFromByteData) muss in der vererbten Klasse " + GetType().Name + " überschrieben werden.");
        }
    }
}
