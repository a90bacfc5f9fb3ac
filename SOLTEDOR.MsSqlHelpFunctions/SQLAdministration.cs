/*
 * Wraps SQL Server administration tasks (connection test, listing user databases, creating,
 * shrinking, backing up, restoring and dropping databases) in static methods that take a plain
 * connection string and report success as a bool or a result tuple instead of throwing. Most
 * methods open an SMO Server through OpenSQLServerConnection, which builds a ServerConnection from
 * the connection string's DataSource and SQL login via CreateServerConnection, and disconnect
 * again with CloseSQLServerConnection. The restore methods first build on BackupToFile and Delete:
 * they back up the current database, drop it, then restore the given file over the master
 * database's data and log folders. Exceptions are caught and logged, and the caller gets false, an
 * empty or partial list, or result code 2.
 */
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using NLog;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;

namespace SOLTEDOR.MsSqlHelpFunctions
{
    public static class SQLAdministration
    {
        /// <summary>
        /// Every caught exception in this class goes to this logger: Warn for the simple
        /// operations, ErrorException on the restore paths.
        /// </summary>
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();


        // Aufbau einer Verbindung zum Server
        public static bool ServerConnectionTest(string connectionstringClearText)
        {
            // Returns true only when OpenSQLServerConnection yields an open Server and it was
            // disconnected again; a null server and any exception both give false.
            try
            {
                Server server = OpenSQLServerConnection(connectionstringClearText);
                if (server != null)
                {
                    CloseSQLServerConnection(server);
                    return true;
                }
            }
            catch (Exception e)
            {
                logger.Warn("Abgefangene Exception in ServerConnectionTest. Gebe false zurück.", e);
                return false;
            }

            return false;
        }



        // Abfrage der Datenbanken einer Instanz (unabhängig von der Verbindungszeichenkette)
        // Rückgabe der vorhanden Datenbanken
        public static IEnumerable<string> GetInstanzDBNames(string connectionstringClearText)
        {
            // Only DataSource and login credentials from the connection string reach the server
            // connection, so the InitialCatalog has no effect and every user database of the
            // instance is listed.
            List<string> names = new List<string>();
            try
            {
                Server server = OpenSQLServerConnection(connectionstringClearText);
                if (server != null)
                {
                    // Alle Datenbanken einer SQL-Instanz lesen
                    foreach (Database database in server.Databases)
                    {
                        // Systemdatenbanken von der Abfrage ausschliessen
                        if (!database.IsSystemObject)
                        {
                            names.Add(database.Name);
                        }
                    }

                    CloseSQLServerConnection(server);
                }
            }
            catch (Exception e)
            {
                logger.Warn("Abgefangene Exception in GetInstanzDBNames. Gebe bereits erzeugte Liste zurück.", e);
                // On an exception the names collected before the failure are returned, so callers
                // cannot tell a partial list from a complete one.
                return names;
            }

            return names;
        }



        // Neue Datenbank in vorhandener SQL-Instanz erstellen
        public static bool CreateDatabase(string connectionstringClearText, string DatabaseName)
        {
            try
            {
                // Verbindung wird ohne Datenbankname aufgebaut
                SqlConnectionStringBuilder connectionBuilder = new SqlConnectionStringBuilder(connectionstringClearText)
                {
                    InitialCatalog = ""
                };

                using SqlConnection sqlConnection = new SqlConnection(connectionBuilder.ConnectionString);
                using SqlCommand sqlCommand = sqlConnection.CreateCommand();
                sqlConnection.Open();
                // Closing brackets are doubled so the name stays inside one bracketed identifier,
                // e.g. a]b becomes CREATE DATABASE [a]]b].
                sqlCommand.CommandText = string.Format("CREATE DATABASE [{0}]", DatabaseName.Replace("]", "]]"));
                // Unlike the other methods this goes through a plain SqlConnection, whose using
                // declarations close it when the try block ends, including when ExecuteNonQuery
                // throws.
                sqlCommand.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                logger.Warn("Abgefangene Exception in CreateDatabase. Gebe false zurück.", e);
                return false;
            }

            // Reached only when ExecuteNonQuery did not throw, so true means the CREATE DATABASE
            // statement ran.
            return true;
        }



        // Speicherplatz freigeben
        public static bool ShrinkDatabase(string connectionstringClearText, string DatabaseName)
        {
            try
            {
                Server server = OpenSQLServerConnection(connectionstringClearText);
                if (server != null)
                {
                    // The Database object is only used to send the command; it is not fetched from
                    // server.Databases, so the name does not have to exist for this line.
                    Database db = new Database(server, DatabaseName);
                    // Single quotes are doubled for the N'...' literal, e.g. O'Neil becomes
                    // N'O''Neil'. ContinueOnError is passed to ExecuteNonQuery, and true is
                    // returned whenever no exception reaches the catch.
                    db.ExecuteNonQuery(string.Format("DBCC SHRINKDATABASE(N'{0}' )", DatabaseName.Replace("'", "''")), ExecutionTypes.ContinueOnError);

                    CloseSQLServerConnection(server);
                    return true;
                }
            }
            catch (Exception e)
            {
                logger.Warn("Abgefangene Exception in ShrinkDatabase. Gebe false zurück.", e);
                return false;
            }

            return false;
        }


        public static bool ShrinkFiles(string connectionstringClearText, string DatabaseName)
        {
            try
            {
                Server server = OpenSQLServerConnection(connectionstringClearText);
                if (server != null)
                {
                    Database db = new Database(server, DatabaseName);
                    // The database name is passed as the file argument, target size 0;
                    // TRUNCATEONLY releases unused space at the end of the file without moving
                    // pages.
                    db.ExecuteNonQuery(string.Format("DBCC SHRINKFILE (N'{0}' , 0, TRUNCATEONLY)", DatabaseName.Replace("'", "''")), ExecutionTypes.ContinueOnError);

                    CloseSQLServerConnection(server);
                    return true;
                }
            }
            catch (Exception e)
            {
                logger.Warn("Abgefangene Exception in ShrinkFiles. Gebe false zurück.", e);
                return false;
            }

            return false;
        }



        // Vollständigen Datenbankbackup durchführen
        // Zusätzlich den Pfad auf diese Sicherung geben
        // Das Verzeichnis wird als Rückgabeparameter angenommen, wenn BackupDirectory vorher leer war
        public static bool BackupToFile(string connectionstringClearText, string DatabaseName, ref string BackupDirectory, string BackupFileName, bool Incremental)
        {
            try
            {
                // The server is dereferenced in the directory step before the null check, so a
                // failed connection surfaces as an exception caught below rather than as the final
                // false.
                Server server = OpenSQLServerConnection(connectionstringClearText);

                // Sichern wird wohin gesichert? (per Default hinterlegtes Backup-Verzeichnis)
                if (string.IsNullOrEmpty(BackupDirectory))
                {
                    // With an empty BackupDirectory the server's default backup folder is read and
                    // written back through ref, which is how the restore methods learn where their
                    // safety backup went.
                    BackupDirectory = (string)server.Properties["BackupDirectory"].Value;
                }
                else
                {
                    // A given directory is only assigned to the in-memory property; no Alter call
                    // follows in this method, and the backup path itself is built from
                    // BackupDirectory below.
                    server.Properties["BackupDirectory"].Value = BackupDirectory;
                }

                if (server != null)
                {
                    Backup bkpDBFull = new Backup();
                    bkpDBFull.Action = BackupActionType.Database;
                    bkpDBFull.BackupSetDescription = string.Format("Fullbackup from Datenbank {0}", DatabaseName);
                    bkpDBFull.BackupSetName = string.Format("{0}Backup", DatabaseName);
                    bkpDBFull.Database = DatabaseName;
                    // Initialize overwrites existing backup sets on the target file instead of
                    // appending to it.
                    bkpDBFull.Initialize = true;
                    // Incremental true makes this a differential backup relative to the last full
                    // backup; the restore methods always pass false.
                    bkpDBFull.Incremental = Incremental;
                    bkpDBFull.MediaName = string.Format("Backup-Set for {0}", DatabaseName);
                    // The backup set expires after seven days, after which SQL Server allows it to
                    // be overwritten.
                    bkpDBFull.RetainDays = 7;
                    bkpDBFull.SkipTapeHeader = true;
                    bkpDBFull.NoRecovery = true;
                    bkpDBFull.PercentCompleteNotification = 10;
                    // A relative file name is placed in BackupDirectory.
                    bkpDBFull.Devices.Add(new BackupDeviceItem(Path.Combine(BackupDirectory, BackupFileName), DeviceType.File));
                    // Runs the backup synchronously on the open connection; an error throws and
                    // the method returns false through the catch.
                    bkpDBFull.SqlBackup(server);

                    CloseSQLServerConnection(server);
                    return true;
                }
            }
            catch (Exception e)
            {
                logger.Warn("Abgefangene Exception in BackupToFile. Gebe false zurück.", e);
                return false;
            }

            return false;
        }



        // Restore einer Datenbank auf Basis einer physikalischen SQL-Sicherung
        // Überschreiben des bestehenden Zustandes
        public static bool RestorePreviousVersion(Server sqlServer, string connectionstringClearText, string DatabaseName, string BackupFileName)
        {
            // Takes an already connected Server, does no error handling of its own and returns
            // true whenever SqlRestore finishes, so a failure reaches the caller as an exception.
            Restore restore = new Restore();
            restore.Action = RestoreActionType.Database;
            restore.Database = DatabaseName;
            restore.ReplaceDatabase = true;
            restore.Devices.Add(new BackupDeviceItem(BackupFileName, DeviceType.File));

            RelocateFile fileData = new RelocateFile();
            // ReadFileList reads the file list stored in the backup; row 0 column 0 is taken as
            // the logical name of the data file and row 1 as that of the log file, so only the
            // first two files are relocated.
            fileData.LogicalFileName = restore.ReadFileList(sqlServer).Rows[0][0].ToString();
            string filepath = sqlServer.Databases["master"].FileGroups[0].Files[0].FileName;
            // The data file goes into the folder of master's data file: with C:\Data\master.mdf
            // and DatabaseName Shop the target is C:\Data\Shop.mdf. If the path does not contain
            // master.mdf it is left unchanged.
            filepath = filepath.Replace("master.mdf", DatabaseName + ".mdf");
            fileData.PhysicalFileName = filepath;

            RelocateFile logData = new RelocateFile();
            // ReadFileList is called a second time here, reading the backup's file list again from
            // the server.
            logData.LogicalFileName = restore.ReadFileList(sqlServer).Rows[1][0].ToString();
            string logpath = sqlServer.Databases["master"].LogFiles[0].FileName;
            // Same scheme for the log: C:\Data\mastlog.ldf becomes C:\Data\Shop_Log.ldf.
            logpath = logpath.Replace("mastlog.ldf", DatabaseName + "_Log.ldf");
            logData.PhysicalFileName = logpath;

            restore.RelocateFiles.Add(fileData);
            restore.RelocateFiles.Add(logData);

            restore.SqlRestore(sqlServer);

            return true;
        }



        // Restore einer Datenbank auf Basis einer physikalischen SQL-Sicherung
        // Überschreiben des bestehenden Zustandes
        public static (uint result, string errorstring) RestoreFromFileWithRevert(string connectionstringClearText, string DatabaseName, string BackupFileName, bool CreateNoBackup = false, string restoreDatabasename = null)
        {
            // restoreDatabasename only names the safety backup file and the database given to the
            // revert; the restore itself always targets DatabaseName.
            if (restoreDatabasename is null)
                restoreDatabasename = DatabaseName;

            string errorString = "";
            // Result codes: 0 the restore succeeded, 1 the restore failed but the revert call
            // completed, 2 anything else. The initial 2 covers paths that never assign.
            uint result = 2;
            // The safety backup name embeds the local time to the second, e.g. Shop_BeforeRestore_
            // followed by year_month_day_hour_minute_second and .bak; it is relative, so
            // BackupToFile places it in the server's default backup folder.
            string BackupNameOld = string.Format("{0}_BeforeRestore_{1:yyyy_MM_dd_HH_mm_ss}.bak", restoreDatabasename, DateTime.Now);
            try
            {
                Server server = OpenSQLServerConnection(connectionstringClearText);
                if (server != null)
                {
                    // Welche Verbindungen sind gerade zu der Zieldatenbank aufgebaut?
                    if (server.GetActiveDBConnectionCount(DatabaseName) > 0)
                    {
                        // Schließen aller aktiven Verbindungen
                        server.KillAllProcesses(DatabaseName);
                    }

                    // Sicherung der jetzigen Datenbank anlegen, falls albhängig vom Parameter gefordert
                    string backupDirectory = "";
                    // Because || short-circuits, CreateNoBackup true skips both BackupToFile and,
                    // on the next line, Delete, and the restore then replaces the existing
                    // database through ReplaceDatabase.
                    if (CreateNoBackup || BackupToFile(connectionstringClearText, DatabaseName, ref backupDirectory, BackupNameOld, false))
                    {
                        // Zieldatenbank vollständig löschen, falls abhängig vom Parameter gefordert
                        if (CreateNoBackup || Delete(connectionstringClearText, DatabaseName))
                        {

                            // Alte Datenbank Wiederherstellen
                            try
                            {
                                // restore from file
                                Restore restore = new Restore();
                                restore.Action = RestoreActionType.Database;
                                restore.Database = DatabaseName;
                                restore.ReplaceDatabase = true;
                                restore.Devices.Add(new BackupDeviceItem(BackupFileName, DeviceType.File));

                                RelocateFile fileData = new RelocateFile();
                                fileData.LogicalFileName = restore.ReadFileList(server).Rows[0][0].ToString();
                                string filepath = server.Databases["master"].FileGroups[0].Files[0].FileName;
                                filepath = filepath.Replace("master.mdf", DatabaseName + ".mdf");
                                fileData.PhysicalFileName = filepath;

                                RelocateFile logData = new RelocateFile();
                                logData.LogicalFileName = restore.ReadFileList(server).Rows[1][0].ToString();
                                string logpath = server.Databases["master"].LogFiles[0].FileName;
                                logpath = logpath.Replace("mastlog.ldf", DatabaseName + "_Log.ldf");
                                logData.PhysicalFileName = logpath;

                                restore.RelocateFiles.Add(fileData);
                                restore.RelocateFiles.Add(logData);

                                restore.SqlRestore(server);

                                // Set only after SqlRestore returns; any exception before this
                                // jumps to the revert handler with result still 2.
                                result = 0;
                            }
                            catch (Exception exRestore)
                            {
                                logger.ErrorException("restore failed, reverting to previous version", exRestore);

                                // Walks the inner exception chain to the deepest entry, logging
                                // each level; errorString ends up holding the innermost message,
                                // which usually carries the server's own error text.
                                if (exRestore.InnerException != null)
                                {
                                    Exception _exRestore = exRestore;
                                    while (_exRestore.InnerException != null)
                                    {
                                        _exRestore = _exRestore.InnerException;
                                        logger.ErrorException("restore failed - inner exception", _exRestore);
                                        errorString = _exRestore.Message;
                                    }
                                }
                                else if (exRestore.Message != null)
                                {
                                    errorString = exRestore.Message;
                                }

                                // Falls ein Restore der Datenbank nicht möglich war, den vorherigen Zustand wieder herstellen
                                try
                                {
                                    // Restore the back-up.
                                    if (RestorePreviousVersion(server, connectionstringClearText, restoreDatabasename, BackupNameOld))
                                        result = 1;
                                    else
                                        result = 2;
                                }
                                // falls der letzte Datenbankzustand nicht wiederhergestellt werden konnte
                                catch (Exception exRevert)
                                {
                                    // Reached when the revert itself throws. Since
                                    // RestorePreviousVersion returns true whenever it finishes,
                                    // result 1 means the revert ran without an exception, and 2
                                    // means it threw.
                                    logger.ErrorException("could not revert to previous version", exRevert);
                                    result = 2;
                                }
                            }
                        }
                        else
                        {
                            result = 2;
                        }
                    }
                    else
                    {
                        result = 2;
                    }

                    CloseSQLServerConnection(server);

                    // The connection is closed on every path through the inner block, including
                    // failed backup or delete, before the tuple is returned.
                    return (result, errorString);
                }
            }
            catch (Exception exRestore)
            {
                logger.ErrorException("could not restore database", exRestore);

                // Unlike the inner handler, only the first inner exception's message is used here,
                // not the deepest one.
                errorString = exRestore.InnerException != null ? exRestore.InnerException.Message : exRestore.Message;


                Console.WriteLine(exRestore.ToString());

                // Exceptions from connecting or from the connection-count and kill calls land
                // here; no revert is attempted.
                return (2, errorString);
            }

            return (2, errorString);
        }



        // Restore einer Datenbank auf Basis einer physikalischen SQL-Sicherung
        // Überschreiben des bestehenden Zustandes
        public static bool RestoreFromFile(string connectionstringClearText, string DatabaseName, string BackupFileName, bool CreateNoBackup = false)
        {
            bool result = false;
            // Same safety-backup naming as in RestoreFromFileWithRevert, but always based on
            // DatabaseName.
            string BackupNameOld = string.Format("{0}_BeforeRestore_{1:yyyy_MM_dd_HH_mm_ss}.bak", DatabaseName, DateTime.Now);
            try
            {
                Server server = OpenSQLServerConnection(connectionstringClearText);
                if (server != null)
                {
                    // Welche Verbindungen sind gerade zu der Zieldatenbank aufgebaut?
                    if (server.GetActiveDBConnectionCount(DatabaseName) > 0)
                    {
                        // Schließen aller aktiven Verbindungen
                        server.KillAllProcesses(DatabaseName);
                    }

                    // Sicherung der jetzigen Datenbank anlegen, falls albhängig vom Parameter gefordert
                    string backupDirectory = "";
                    // Same backup-then-delete order as in RestoreFromFileWithRevert; either step
                    // returning false ends with false and no restore.
                    if (CreateNoBackup || BackupToFile(connectionstringClearText, DatabaseName, ref backupDirectory, BackupNameOld, false))
                    {
                        // Zieldatenbank vollständig löschen, falls abhängig vom Parameter gefordert
                        if (CreateNoBackup || Delete(connectionstringClearText, DatabaseName))
                        {
                            // restore from file
                            Restore restore = new Restore();
                            restore.Action = RestoreActionType.Database;
                            restore.Database = DatabaseName;
                            restore.ReplaceDatabase = true;
                            restore.Devices.Add(new BackupDeviceItem(BackupFileName, DeviceType.File));

                            RelocateFile fileData = new RelocateFile();
                            // Identical relocation as in RestorePreviousVersion: logical names
                            // from rows 0 and 1 of the backup's file list, physical paths derived
                            // from master's file locations.
                            fileData.LogicalFileName = restore.ReadFileList(server).Rows[0][0].ToString();
                            string filepath = server.Databases["master"].FileGroups[0].Files[0].FileName;
                            filepath = filepath.Replace("master.mdf", DatabaseName + ".mdf");
                            fileData.PhysicalFileName = filepath;

                            RelocateFile logData = new RelocateFile();
                            logData.LogicalFileName = restore.ReadFileList(server).Rows[1][0].ToString();
                            string logpath = server.Databases["master"].LogFiles[0].FileName;
                            logpath = logpath.Replace("mastlog.ldf", DatabaseName + "_Log.ldf");
                            logData.PhysicalFileName = logpath;

                            restore.RelocateFiles.Add(fileData);
                            restore.RelocateFiles.Add(logData);

                            restore.SqlRestore(server);

                            // No revert exists in this method: a failing SqlRestore goes to the
                            // outer catch and returns false without reapplying the safety backup.
                            result = true;
                        }
                        else
                        {
                            result = false;
                        }
                    }
                    else
                    {
                        result = false;
                    }

                    CloseSQLServerConnection(server);

                    return result;
                }
            }
            catch (Exception exRestore)
            {
                // The exception is written both to the logger and to the console output.
                logger.ErrorException("could not restore database", exRestore);

                Console.WriteLine(exRestore.ToString());
                return false;
            }

            return false;
        }



        // Löschen der Datenbank
        public static bool Delete(string connectionstringClearText, string DatabaseName)
        {
            // Also called by both restore methods, each opening its own second connection while
            // the caller's connection stays open.
            try
            {
                Server server = OpenSQLServerConnection(connectionstringClearText);
                if (server != null)
                {
                    // Vorher alle Verbindungen trennen
                    if (server.GetActiveDBConnectionCount(DatabaseName) > 0)
                    {
                        // Active sessions are ended first because a database with open connections
                        // cannot be dropped.
                        server.KillAllProcesses(DatabaseName);
                    }

                    // KillDatabase drops the database; a missing database or a refused drop throws
                    // and gives false through the catch.
                    server.KillDatabase(DatabaseName);

                    CloseSQLServerConnection(server);

                    return true;
                }
            }
            catch (Exception e)
            {
                logger.Warn("Abgefangene Exception in Delete. Gebe false zurück.", e);
                return false;
            }

            return false;
        }



        // Eine werksseitig festgelegte Funktion benutzen um Server-Verbindungen aufzubauen, erhöhet die Wartbarkeit
        // Falls der Aufbau der Verbindung zur Datenbank nicht erfolgreich ist, wird null zurückgegeben
        private static Server OpenSQLServerConnection(string connectionstringClearText)
        {
            // Connect throws when the login or network fails, so the IsOpen check only covers a
            // connection that returns without being open.
            Server server = new Server(CreateServerConnection(connectionstringClearText));
            server.ConnectionContext.Connect();
            if (server.ConnectionContext.IsOpen)
            {
                return server;
            }

            // Every caller checks for null and then returns false or the empty list.
            return null;
        }



        // Eine werksseitig festgelegte Funktion benutzen um Server Verbindungen zu beenden, erhöhet die Wartbarkeit
        private static bool CloseSQLServerConnection(Server SqlServer)
        {
            // Verbindung zur Datenbank schließen
            if (SqlServer.ConnectionContext.IsOpen)
                SqlServer.ConnectionContext.Disconnect();

            // Always returns true; the result is not checked by any caller here.
            return true;
        }



        // Eine werksseitig festgelegte Funktion benutzen um Verbindungen aufzubauen, erhöhet die Wartbarkeit
        private static ServerConnection CreateServerConnection(string connectionstringClearText, bool windowsLogionAuth = false)
        {
            // The builder parses the string so that its parts can be copied individually; a
            // malformed string throws here and ends in the caller's catch.
            SqlConnectionStringBuilder connectionBuilder = new SqlConnectionStringBuilder(connectionstringClearText);

            // Encryption is always switched on; whether the server certificate is checked follows
            // the TrustServerCertificate value from the connection string.
            ServerConnection serverConnection = new ServerConnection(connectionBuilder.DataSource)
            {
                EncryptConnection = true,
                TrustServerCertificate = connectionBuilder.TrustServerCertificate,
                ApplicationName = "ENiQ DB Manager"
            };

            // Integrated Security = true wird nicht verwendet
            if (windowsLogionAuth)
            {
                // Windows-Authentication
                serverConnection.LoginSecure = true;
            }
            else
            {
                // SQL-Authentication
                serverConnection.LoginSecure = false;
                // Every call in this class uses the default windowsLogionAuth false, so the User
                // ID and Password from the connection string are always used and Integrated
                // Security in the string is ignored.
                serverConnection.Login = connectionBuilder.UserID;
                serverConnection.Password = connectionBuilder.Password;
            }

            return serverConnection;
        }

        // Für die Interoperbilität zu rspw. SOLTEDOR.JETHelpFuntions
        public static string CreateConnectionstring(string connectionstringClearText)
        {
            // Returns whatever ServerConnection's ToString yields for the connection built by
            // CreateServerConnection, so only the parts that method copies from the input can
            // appear in the result.
            return CreateServerConnection(connectionstringClearText).ToString();
        }
    }
}
