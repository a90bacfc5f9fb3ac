namespace SOLTEDOR.Communication
{
    using SOLTEDOR.Communication.Encryption;

    /// <summary>
    /// Simple implementation of UpDownCounter which is in-memory only. So every application restart starts counting with 0.
    /// </summary>
    public class SimpleInMemoryPaketCounter : IPacketCounter
    {
        /// <summary>
        /// Init a new in memory instance with Counters beginning at 0.
        /// </summary>
        public SimpleInMemoryPaketCounter()
            :this(0, 0)
        {
        }

        /// <summary>
        /// Init a new in memory instance with optional counters for download and upload.
        /// </summary>
        /// <param name="download">Initial value for download counter</param>
        /// <param name="upload">Initial value for upload counter</param>
        public SimpleInMemoryPaketCounter(int download, int upload)
        {
            this.downloadCounter = download;
            this.uploadCounter = upload;
        }

        /// <summary>
        /// The counter is held only in memory. It restarts with each new instance and is not
        /// synchronised between threads.
        /// </summary>
        private int downloadCounter;

        private int uploadCounter;

        /// <summary>
        /// Returns current value of download counter
        /// </summary>
        /// <returns>Current value</returns>
        public int GetCurrentCounterDownload()
        {
            return this.downloadCounter;
        }

        /// <summary>
        /// Returns current value of upload counter
        /// </summary>
        /// <returns>Current value</returns>
        public int GetCurrentCounterUpload()
        {
            return this.uploadCounter;
        }

        /// <summary>
        /// Increases the download counter and returns the new value
        /// </summary>
        /// <returns>Next value</returns>
        public int GetNextCounterDownload()
        {
            // The value is incremented before it is returned, so the first value handed out is 1
            // and 0 is never returned. The increment is not atomic, and int overflow wraps around
            // silently.
            this.downloadCounter++;
            return this.downloadCounter;
        }

        /// <summary>
        /// Increases the upload counter and returns the new value
        /// </summary>
        /// <returns>Next value</returns>
        public int GetNextCounterUpload()
        {
            this.uploadCounter++;
            return this.uploadCounter;
        }
    }
}
