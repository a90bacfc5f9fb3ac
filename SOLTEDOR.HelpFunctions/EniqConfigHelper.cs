using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using System.ServiceProcess;
using System.Xml;
using SOLTEDOR.HelpFunctions.Encryption;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Sicherheit;
using Microsoft.Win32;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
    /// <summary>
    /// Locates the config files of the installed services and reads and decrypts their connection
    /// strings.
    /// </summary>
    public static class EniqConfigHelper
    {
        private static NLog.Logger logger = LogManager.GetCurrentClassLogger();

        private const string ConfigDesktopFilename = "SOLTEDORGeniusDesktop.exe.config";
        
		private const string ConfigWebFilename = "Web.config";

        public static IEnumerable<string> GetAllConnectionStrings(IEnumerable<string> configFilesPath)
        {
            var listOfConnectionStrings = new List<string>();

            foreach (string configFilePath in configFilesPath)
            {
                try
                {
                    var doc = new XmlDocument();
                    // No resolver, so external DTDs and entities in the config files are not
                    // fetched.
                    doc.XmlResolver = null;
                    doc.Load(configFilePath);
                    foreach (var connectionStringNode in doc.GetElementsByTagName("connectionStrings"))
                    {
                        foreach (XmlNode childNode in ((XmlNode)connectionStringNode).ChildNodes)
                        {
                            // Only "add" entries are read; "remove" and "clear" are ignored.
                            if (childNode.Name.ToLower() == "add")
                            {
                                // An "add" element without a connectionString attribute throws
                                // here and drops the rest of that file via the catch.
                                var connectionString = childNode.Attributes.GetNamedItem("connectionString").Value;

                                // Duplicates across files are kept once, and values of one
                                // character or less are skipped.
                                if (!listOfConnectionStrings.Contains(connectionString) && connectionString.Length > 1)
                                {
                                    listOfConnectionStrings.Add(connectionString);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // One unreadable file is logged and skipped; the other files are still read.
                    logger.Error("Error read config file", ex);
                }
            }

            return listOfConnectionStrings;
        }

        public static IEnumerable<SecureString> GetClearTextConnectionStrings(IEnumerable<string> listOfCrypedConnectionStrings)
        {
            var listOfDecodedConnectionStrings = new List<SecureString>();

            foreach (string crypedConString in listOfCrypedConnectionStrings)
            {
                // Any decryption error propagates and aborts the whole list.
                var clrearText = CryptoHelper.DecryptConnectionString(crypedConString, false).ConvertToSecureString();
                listOfDecodedConnectionStrings.Add(clrearText);
            }

            return listOfDecodedConnectionStrings;
        }

		public static IEnumerable<string> GetAllConfigFilePaths(bool WebGUIOnly = false)
		{
            var allFilePaths = new List<string>();

            //Dann suchen wir über alle Services die es gibt nach den Config Dateien.
			foreach (ServiceController winService in GetAllSOLTEDORService())
			{
				var ImagePath = GetServiceApplicationPath(winService);
				if (ImagePath == null)
					continue;
				
				// The service's executable config is skipped for these services, but the parent
				// folder search below is skipped too.
				if (winService.ServiceName.Contains("Online-Slave"))
					continue;

				if (!WebGUIOnly && !allFilePaths.Contains(string.Format("{0}.config", ImagePath)))
					allFilePaths.Add(string.Format("{0}.config", ImagePath));

                //Dann suchen wir noch nach evtl. vorhandenen Desktop + Web Configs.
                //Diese befinden sich nicht im Ordner der DienstePfade, sondern in den übergeordneten Ordnern.
                string path = GetServiceApplicationPath(winService);
                // Services without a registry key were skipped above, so the path is not null here.
                string trimmedPath = path.Substring(0, path.LastIndexOf("\\"));
                List<string> pathsToWatch = new List<string>();

                // Collects every ancestor folder. Example: "c:\a\b\svc.exe" gives "c:\a" and "c:".
                while (trimmedPath.Contains("\\"))
                {
                    pathsToWatch.Add(trimmedPath = trimmedPath.Substring(0, trimmedPath.LastIndexOf("\\")));
                }

                foreach(var subTargetDirectoryName in pathsToWatch)
                {

                    // Desktop configs are only added when not restricted to the web GUI; web
                    // configs always are.
                    if (Directory.Exists(string.Format("{0}\\desktop", subTargetDirectoryName))
                        && !allFilePaths.Contains(string.Format("{0}\\desktop\\{1}", subTargetDirectoryName, ConfigDesktopFilename))
                        && !WebGUIOnly)
                        allFilePaths.Add(string.Format("{0}\\desktop\\{1}", subTargetDirectoryName, ConfigDesktopFilename));
                    if (Directory.Exists(string.Format("{0}\\web", subTargetDirectoryName))
                        && !allFilePaths.Contains(string.Format("{0}\\web\\{1}", subTargetDirectoryName, ConfigWebFilename)))
                        allFilePaths.Add(string.Format("{0}\\web\\{1}", subTargetDirectoryName, ConfigWebFilename));
			    }
			}

			#region fallback alle Config Dateien auf C:\ suchen
			// Only when no service produced a path is the whole C: drive searched, which can be
			// slow.
			if (allFilePaths.Count == 0)
			{
                var foundFiles = new List<string>();
                foundFiles.AddRange(WindowsHelper.DirSearch(@"C:\", ConfigDesktopFilename));

                //Wenn einmal ein Treffer auftritt wird aufgehört zu suchen. Die Configs sollten auf allen möglichen Installationen systemweit identisch sein...
                if (foundFiles.Count == 0)
                    foundFiles.AddRange(WindowsHelper.DirSearch(@"C:\", ConfigWebFilename));

                foreach (var item in foundFiles)
                    allFilePaths.Add(item);
			}
			#endregion

			return allFilePaths;
		}

        
		public static IEnumerable<ServiceController> GetAllSOLTEDORService()
        {
            var soltedorServicesList = new List<ServiceController>();
            // Prefix match is case-insensitive.
            foreach (ServiceController winService in ServiceController.GetServices())
            {
                if (winService.ServiceName.ToLower().StartsWith("soltedor-"))
                {
                    soltedorServicesList.Add(winService);
                }
            }
            return soltedorServicesList;
        }

        public static string GetServiceApplicationPath(ServiceController service)
        {
			#region Pfadauflösung für Systemdienste wenn der Pfad Leerzeichen enthält (Windows Server 2016)
            /*
             http://stackoverflow.com/questions/34749296/service-restart
             Ueberschrift des Threads: "Searching the registry from a System.ServiceProcess.ServiceBase service"
             ==================================================
            System dienste werden immer in einem spezialbenutzer account ausgeführt.
            Wenn HKEY_Current_User also in einem Dienst abgefragt wird kann niemals auf die Elemente des Benutzers zugegriffen werden.
            */

			string imagePath = null;

			// Reads ControlSet001 directly, not CurrentControlSet.
			string regIndex = "System\\ControlSet001\\services\\" + service.ServiceName;
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(regIndex, false))
            {
				if (key != null)
				{
					// A missing ImagePath returns the int default -1, and the string cast then
					// throws.
					imagePath = (string)key.GetValue("ImagePath", -1);

                    //Wir schneiden die Anführungszeichen im ImagePath weg, die bei Pfaden mit Leerzeichen gesetzt sind
					if (imagePath.Length >= 2 && imagePath.StartsWith("\"") && imagePath.EndsWith("\""))
						imagePath = imagePath.Substring(1, imagePath.Length - 2);

                    //Manche Pfadangaben in der Registry sind Capital Letters, deshalb alles erstmal lower Cassen um das Arbeiten zu vereinfachen
					imagePath = imagePath.ToLower();

					return imagePath;
				}
            }
			#endregion

			return null;
		}
    }
}
