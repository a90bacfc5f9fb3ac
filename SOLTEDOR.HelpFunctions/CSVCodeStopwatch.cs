/*
 * A stopwatch variant that writes each message to a file under the common application data folder
 * as a CSV line holding the message and the watch's elapsed milliseconds. It writes only while
 * debug logging is on.
 */
using System;
using System.IO;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public class CSVCodeStopwatch : CodeStopwatch
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        private string FileName;
        private string FilePath;

        public CSVCodeStopwatch(string name, string fileName) : base(name, true)
        {
            FileName = fileName;

            try
            {
                //Setze Path auf (plattformunabhängiges) BaseDir + FileName
                string appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                // Example: file "t.csv" becomes "<CommonApplicationData>\SOLTEDOR-Genius\t.csv";
                // the folder is not created here.
                FilePath = string.Format("{0}\\SOLTEDOR-Genius\\{1}", appDataFolder, FileName);
            }
            catch (Exception ex)
            {
                // The fallback is a file named after the stopwatch, relative to the working
                // directory.
                FilePath = ".\\" + name;
                logger.Warn("Exception beim Erstellen des FilePaths. Benutze {0}.", FilePath, ex);
            }

        }

        protected override void PrintMessage(string message)
        {
            if (logger.IsDebugEnabled)
            {
                try
                {
                    // The file is opened in append mode and closed again for every message, so
                    // each call adds one line and keeps earlier lines.
                    using (var file = new StreamWriter(FilePath, true))
                    {
                        var log = String.Format("{0};{1}", message, Watch.ElapsedMilliseconds);
                        file.WriteLine(log);
                    }
                }
                catch (IOException e)
                {
                    // An IOException is logged here and not rethrown.
                    logger.Error("Can not write CSV file {0}, {1}", FilePath, e);
                }
            }
        }
    }
}
