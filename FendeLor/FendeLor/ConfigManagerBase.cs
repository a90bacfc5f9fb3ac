using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;
using System.Configuration;
using System.Reflection;
using Seal.Logging;

namespace FendeLor
{
    /// <summary>
    /// The class provides a base class for config managers. It deals with
    /// the reading, writing and watching of the config file.
    /// </summary>
    /// <typeparam name="ConfigDataType">The config data is usually defined in a serializable structure 'config' and can be of any type.</typeparam>
    public class ConfigManagerBase<ConfigDataType> where ConfigDataType : new()
    {
        /// <summary>The default XML namespace</summary>
        private const string DEFAULT_NAMESPACE = "http://schemas.vendor.example/seal/2011/configuration";
        /// <summary>
        /// The configuration data. Use Config property to access it. The content of config can be
        /// replaced by calling Load.
        /// </summary>
        ConfigDataType config = new ConfigDataType();
        /// <summary>Watcher to detect any file modification</summary>
        FileSystemWatcher watcher = new FileSystemWatcher();
        
        /// <summary>
        /// Worker that forward a file changed event when the file has stopped changing for a given delay.
        /// </summary>
        BackgroundWorker fileChangedScheduler = new BackgroundWorker();
        /// <summary>If true, the file will be automatically reloaded if it is modified</summary>
        bool autoReload;
        /// <summary>
        /// If true, a new config file will be automatically created if the specified one is missing.
        /// Default value is true.
        /// </summary>
        bool mayCreateDefaultConfigFile = true;
        /// <summary>The configuration file path</summary>
        string configFilePath;
        /// <summary>
        /// Flag indicates whether to ignore namespace in the configuration data. Default is False.
        /// </summary>
        bool ignoreNamespace;
        /// <summary>All command line options</summary>
        List<KeyValuePair<string, string>> options = new List<KeyValuePair<string, string>>();

        /// <summary>
        /// Construct the config manager.
        /// After construction, it is still necessary to open a configuration manager.
        /// </summary>
        public ConfigManagerBase()
        {
            // Watching stays off until AutoReload and a file path are both set; UpdateWatcher
            // turns it on. Only LastWrite changes and creations raise events.
            watcher.EnableRaisingEvents = false;
            watcher.NotifyFilter = NotifyFilters.LastWrite;
            watcher.Created += new FileSystemEventHandler(watcher_Changed);
            watcher.Changed += new FileSystemEventHandler(watcher_Changed);
            // The worker runs on a pool thread and only sleeps; the reload happens in
            // RunWorkerCompleted, five seconds after the first event of a burst.
            fileChangedScheduler.DoWork += delegate
            {
                // Wait 5 seconds.
                // This avoid sending a new notification when the file is still being modified
                // (as it is the case with most text editors, which cumulate multiple write calls).
                Thread.Sleep(TimeSpan.FromSeconds(5));
            };
            fileChangedScheduler.RunWorkerCompleted += delegate
            {
                // Any exception from reloading or from a ConfigFileHasChanged subscriber is logged
                // here, so one failed reload never stops later file-change handling.
                try
                {
                    Logger.Info("Configuration file changed: reload the new configuration.");
                    watcher_Changed_delayed();
                }
                catch (Exception ex)
                {
                    Logger.Error("An exception occurred while propagating a configuration file change.", ex);
                }
            };
        }

        /// <summary>
        /// The configuration data
        /// </summary>
        public ConfigDataType Config
        {
            get
            {
                return config;
            }
            protected set
            {
                // Null is ignored, so a failed deserialization never leaves Config null; the
                // previous data stays in place.
                if (value == null)
                    return;

                config = value;
                // Every property is logged on each assignment. A value is masked when the property
                // name or its string value contains "password", case-insensitively.
                Helpers.VisitObjectProperties<ConfigDataType>(config, delegate(string prop, Type t, object obj)
                {
                    if(prop.ToLower().Contains("password"))
                        Logger.Info(string.Format("\t{0}: {1}", prop, "****"));
                    else if(obj is string && (obj as string).ToLower().Contains("password"))
                        Logger.Info(string.Format("\t{0}: {1}", prop, "****"));
                    else
                        Logger.Info(string.Format("\t{0}: {1}", prop, obj));
                    // Returning true makes the visitor continue to the next property.
                    return true;
                });
            }
        }

        /// <summary>
        /// Transform configFilePath according to watcher and start/stop watching
        /// </summary>
        private void UpdateWatcher()
        {
            // Events are turned off first so a path change never fires for the old directory while
            // Path and Filter are being swapped.
            watcher.EnableRaisingEvents = false;

            if (!autoReload)
                return;

            if (String.IsNullOrEmpty(configFilePath))
                return;

            // The path is split into directory and file name because FileSystemWatcher watches a
            // directory with a name filter; for "C:\cfg\app-config.xml" this is Path "C:\cfg" and
            // Filter "app-config.xml".
            FileInfo fi = new FileInfo(configFilePath);
            watcher.Path = fi.DirectoryName;
            watcher.Filter = fi.Name;
            watcher.EnableRaisingEvents = autoReload;
        }


        /// <summary>
        /// Called when the configuration file has been changed
        /// </summary>
        private void watcher_Changed(object sender, FileSystemEventArgs e)
        {
            // Events arriving while the five-second wait is running are dropped, so several writes
            // during that wait cause one reload.
            if (!fileChangedScheduler.IsBusy)
                fileChangedScheduler.RunWorkerAsync();
        }


        /// <summary>
        /// Called a few seconds after the configuration file has been changed.
        /// </summary>
        private void watcher_Changed_delayed()
        {
            // Reload runs only when AutoReload is still on, yet subscribers are notified either
            // way, with the current config if no reload happened.
            if (autoReload)
            {
                Reload();
            }

            if (ConfigFileHasChanged != null)
            {
                // Propagate the event to subscribers
                ConfigFileHasChanged(this, new ConfigFileHasChangedEventArgs<ConfigDataType>(config, configFilePath));
            }
        }


        /// <summary>
        /// Sets/gets if configuration file will be automatically reloaded if modified
        /// </summary>
        public Boolean AutoReload
        {
            get
            {
                return autoReload;
            }
            set
            {
                autoReload = value;
                UpdateWatcher();
            }
        }


        /// <summary>
        /// Sets/gets if a new config file will be automatically created if the specified one is missing.
        /// Default value is true.
        /// </summary>
        public Boolean MayCreateDefaultConfigFile
        {
            get
            {
                return mayCreateDefaultConfigFile;
            }
            set
            {
                mayCreateDefaultConfigFile = value;
            }
        }


        /// <summary>
        /// Configuration file path
        /// </summary>
        public String ConfigFilePath
        {
            get
            {
                return configFilePath;
            }
            protected set
            {
                configFilePath = value;
                UpdateWatcher();
            }
        }


        /// <summary>
        /// Sets/gets if the namespace of the configuration data is ignored or not.
        /// Default is False.
        /// </summary>
        public Boolean IgnoreNamespace
        {
            get
            {
                return ignoreNamespace;
            }
            set
            {
                ignoreNamespace = value;
            }
        }


        public event EventHandler<ConfigFileHasChangedEventArgs<ConfigDataType>> ConfigFileHasChanged;

        /// <summary>
        /// Returns the complete path of a configuration file. The method first checks <c>filePath</c>
        /// if it exists. If not, it checks the application's executable configuration.
        /// </summary>
        /// <param name="filePath">Partial or complete path. May be null.</param>
        protected String GetConfigurationFile(string filePath, bool checkExistence)
        {
            return InternalGetConfigurationFile(filePath, checkExistence, "XmlConfigFilePath", "-config.xml");
        }

        protected static String InternalGetConfigurationFile(string filePath, bool checkExistence, string key, string filePathSuffix)
        {
            string fullfilename = filePath;
            // Each step falls through when its candidate is empty or, with checkExistence,
            // missing. Order: the given path, then the AppSettings key, then the entry assembly
            // name plus suffix, e.g. "MyService" + "-config.xml".
            if (String.IsNullOrEmpty(fullfilename) || (!File.Exists(fullfilename) && checkExistence != false))
            {
                fullfilename = ConfigurationManager.AppSettings[key];
            }

            if (String.IsNullOrEmpty(fullfilename) || (!File.Exists(fullfilename) && checkExistence != false))
            {
                // GetEntryAssembly returns null when called from unmanaged code, so that fallback
                // is skipped then.
                if (Assembly.GetEntryAssembly() != null)
                    fullfilename = Assembly.GetEntryAssembly().GetName().Name + filePathSuffix;
            }

            // With checkExistence false the last candidate is returned even if absent, which lets
            // SaveBase name a file that does not exist yet.
            if (String.IsNullOrEmpty(fullfilename) || (!File.Exists(fullfilename) && checkExistence != false))
                fullfilename = null;

            return fullfilename;
        }

        /// <summary>
        /// Loads the configuration file and sets the config data on success.
        /// </summary>
        /// <param name="filename">The preferred filename. This property will be ignored if
        /// the file cannot be found. It falls back the the default filename.</param>
        /// <returns>True on success, False otherwise</returns>
        public Boolean Load(String filename)
        {
            // Config is assigned even on failure; the setter ignores null, and on failure the data
            // is a fresh or default instance plus any command-line overrides.
            ConfigDataType config;
            bool result = LoadBase(filename, out config);
            Config = config;
            return result;
        }
        


        /// <summary>
        /// Reloads the config file and updates the config data.
        /// </summary>
        private void Reload()
        {
            ConfigDataType newconfig;
            // Unlike Load, a failed reload keeps the current Config, so a half-written file never
            // replaces good settings.
            if (LoadBase(configFilePath, out newconfig))
            {
                Config = newconfig;
            }
        }

        /// <summary>
        /// Loads the configuration file given in <c>filename</c>. If filename is null or
        /// empty, then the value in application settings with the key "XmlConfigFilePath" is used.
        /// </summary>
        /// <param name="filename">Complete filename</param>
        /// <returns>True on success (the configuration file was loaded), False otherwise</returns>
        protected Boolean LoadBase<T>(String fileName, out T configData) where T : new()
        {
            bool success = false;

            // checkExistence is true, so a missing requested file silently falls back to the
            // settings key or the assembly-named file; the warning below is the only trace.
            string realFileName = GetConfigurationFile(fileName, true);

            if (!String.IsNullOrEmpty(fileName) && realFileName != fileName)
                Logger.Warning(string.Format("Cannot load the requested configuration file '{0}'. Reverts to '{1}'.", fileName, realFileName));

            success = LoadXmlConfigFile(realFileName, out configData);

            if (success)
            {
                // Setting ConfigFilePath also re-targets the watcher to the file actually loaded.
                ConfigFilePath = realFileName;
            }
            else if (mayCreateDefaultConfigFile)
            {
                Logger.Info("Failed to load the configuration file. Creates a default configuration file.");

                // On failure configData is a new T from LoadXmlConfigFile; default values are
                // applied only when T implements IDefaultValues.
                IDefaultValues def = configData as IDefaultValues;
                if (def != null)
                    def.ResetToDefault();

                // A null name makes SaveBase resolve the default file without an existence check,
                // so the file written may differ from the one requested.
                SaveBase(null, configData);
            }

            // Command-line options override file values after loading and after default creation
            // alike.
            LoadOptions(configData);
            return success;
        }


        /// <summary>
        /// Loads the specified XML file and creates the configuration object based upon the ones in the XML file.
        /// The config data must be serializable.
        /// </summary>
        /// <param name="fileName">The xml file acting as configuration file</param>
        /// <param name="appconfig">The configuration data object that was serialized in the XML file</param>
        /// <returns>True on success.</returns>
        private bool LoadXmlConfigFile<T>(String fileName, out T appconfig) where T : new()
        {
            bool success = false;

            // appconfig is always a fresh instance, even on failure, so callers never get null
            // from the out parameter.
            appconfig = new T();

            if (String.IsNullOrEmpty(fileName))
            {
                Logger.Warning("The configuration file path is null or empty!");
                return false;
            }

            if (!File.Exists(fileName))
            {
                Logger.Warning(String.Format("The configuration file {0} doesn't exist!", fileName));
                return false;
            }

            FileStream fs = null;
            try
            {
                // FileShare.Read lets other readers open the file during loading but blocks
                // writers until the stream closes.
                fs = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read);

                if (IgnoreNamespace)
                {
                    // XmlSerializerEx can't ignore namespace, because it requires them.
                    // Using plain XmlSerializer won't recognize known classes without attribute XmlInclude.
                    XmlSerializer xserializer = new XmlSerializer(typeof(T));
                    // Every element is read with an empty namespace, so files written with or
                    // without DEFAULT_NAMESPACE both deserialize.
                    XmlTextReader reader = new XmlTextReaderIgnoreNamespace(fs);

                    appconfig = (T)xserializer.Deserialize(reader);
                }
                else
                {
                    // Without IgnoreNamespace the root must be in DEFAULT_NAMESPACE; any other
                    // namespace makes Deserialize throw and the load fails.
                    XmlSerializer xserializer = new XmlSerializer(typeof(T), DEFAULT_NAMESPACE);
                    appconfig = (T)xserializer.Deserialize(fs);
                }
                success = true;
                Logger.Info("Configuration successfully loaded.");
            }
            catch(Exception ex)
            {
                Logger.Error(String.Format("Failed to load configuration. File {0} may have been manually modified!", fileName), ex);
            }
            finally
            { 
                if(fs != null)
                    fs.Close();
            }

            return success;
        }


        /// <summary>
        /// Saves back the configuration data to file. The file is deserialized to check.
        /// </summary>
        /// <returns>True on success</returns>
        public bool Save(String filename)
        {
            return SaveBase(filename, config);
        }

        /// <summary>
        /// Saves back the configuration data to file. The file is deserialized to check.
        /// </summary>
        /// <returns>True on success</returns>
        protected bool SaveBase<T>(String fileName, T appconfig) where T : new()
        {
            // checkExistence is false so a file that does not exist yet can be created; a null
            // name resolves through the settings key or assembly name.
            string realFileName = GetConfigurationFile(fileName, false);
            return SerializeToXmlFile(realFileName, appconfig);
        }


        /// <summary>
        /// Serializes the configuration object to an XML file.
        /// First, the serialized config data is written to a temporary file.
        /// Second, the temp file is parsed and deserialized to the config data.
        /// Third, the real config file is backed up.
        /// Finally, the real config file is replaced with the temp file.
        /// This method ensures that the original config file is only replaced if there
        /// are no errors found while serializing the config data.
        /// </summary>
        /// <param name="fileName">Real config file name</param>
        /// <returns>True on success</returns>
        bool SerializeToXmlFile<T>(String fileName, T appconfig) where T : new()
        {
            // Checking null before the path avoids writing an empty temp file for data that cannot
            // be serialized.
            if (appconfig == null)
            {
                Logger.Error("The configuration data is null");
                return false;
            }

            if (String.IsNullOrEmpty(fileName))
            {
                Logger.Error("The configuration path file is null or empty");
                return false;
            }

            // Write config to temp file
            string tempFileName = null;
            FileStream fileStream = null;
            try
            {
                Logger.Debug("Generate temporary configuration filename...");
                // GetTempFileName creates an empty file, so a temp file exists even if
                // serialization then fails.
                tempFileName = Path.GetTempFileName();
                Logger.Info("The new configuration will be saved to file: " + tempFileName);

                fileStream = new FileStream(tempFileName, FileMode.Create, FileAccess.Write, FileShare.None);

                XmlSerializer xserializer;
                xserializer = new XmlSerializer(typeof(T), DEFAULT_NAMESPACE);
                XmlTextWriter twriter;
                // The writer is never flushed or closed on its own; closing the FileStream in
                // finally is what ends the file.
                twriter = new XmlTextWriter(fileStream, System.Text.Encoding.UTF8);
                twriter.Formatting = Formatting.Indented;
                twriter.Indentation = 2;
                xserializer.Serialize(twriter, appconfig);
            }
            catch (InvalidOperationException ex)
            {
                Logger.Error("The XML serialization failed!", ex);
                return false;
            }
            catch (Exception ex)
            {
                Logger.Error("Exception during saving new configuration file", ex);
                return false;
            }
            finally
            {
                if(fileStream != null)
                    fileStream.Close();
            }

            // Deserialize new config and check integrity
            Logger.Info("Checking new configuration file...");
            // The temp file is read back as T with the current IgnoreNamespace
            // setting, so the live file is replaced only when a reload would succeed.
            bool successTest = LoadXmlConfigFile(tempFileName, out T newconfigdata);
            if (!successTest)
            {
                // Integrity tests failed
                File.Delete(tempFileName);
                return false;
            }

            // Integrity tests succeeded
           
            // Backup current config file
            String backupfile;
            try
            {
                if (File.Exists(fileName))
                {
                    // The millisecond timestamp gives each backup a distinct name, e.g.
                    // "app-config.xml.20240131-142501123.xml"; backups are never removed here.
                    backupfile = fileName + "." + DateTime.Now.ToString("yyyyMMdd-HHmmssfff") + ".xml";
                    File.Copy(fileName, backupfile, true);
                    Logger.Info("Current configuration file was succefully backuped:" + backupfile);
                }
            }
            catch (Exception ex)
            {
                // A failed backup only warns; the save continues and the old file is still
                // replaced.
                Logger.Warning("Could not backup the configuration file: " + fileName, ex);
            }

            // Save new config file
            try
            {
                // Delete and then Copy is not atomic; if Copy fails the target file stays missing
                // while a backup may exist.
                File.Delete(fileName);
                File.Copy(tempFileName, fileName);
            }
            catch (Exception ex)
            {
                Logger.Error("Could not save the configuration file", ex);
                return false;
            }

            // Delete temp file
            try
            {
                // This runs only after the copy succeeded; a failed copy returns early and leaves
                // the temp file behind.
                File.Delete(tempFileName);
            }
            catch (Exception ex)
            {
                Logger.Warning("Could not delete the temporary configuration file", ex);
            }

            Logger.Info("The configuration was saved with success to " + fileName);

            return true;
        }


        /// <summary>
        /// Process the command-line arguments
        /// </summary>
        /// <param name="args">Arguments passed in to the program</param>
        /// <returns></returns>
        public Boolean Process(string[] args)
        {
            ConfigDataType config;
            bool result = ProcessBase(args, out config);
            Config = config;
            return result;
        }

        /// <summary>
        /// Processes the command line arguments and sets the config data.
        /// The first argument that is not an option (i.e. that doesn't start with '-' or '/')
        /// specifies the config file. If no argument is given, then the default config file
        /// specified in the application settings is used.
        /// </summary>
        /// <param name="args">The command line arguments passed into the program</param>
        /// <returns>True if successful</returns>
        protected Boolean ProcessBase<T>(string[] args, out T configData) where T : new()
        {
            // Read command line arguments.
            // We support the following parameters:
            // Command line arguments are processed to read the ini file system.
            // If the first argument is not an option (i.e. starts not with
            // / or -) the argument is taken as ini filename.
            // All other arguments must be options, that start either with '-'
            // or '/'. An option consists of a key, followed by ':' and a value.
            // These options are stored in a dictionary (options).

            foreach (String arg in args)
            {
                // Any argument starting with '/' or '-' is an option; every other argument is
                // recorded as an "ini" entry, and only the first one found is used.
                if (arg.StartsWith("/") || arg.StartsWith("-"))
                {
                    // It's an option, parse it
                    ParseOption(arg);
                }
                else
                {
                    // It's a filename
                    options.Add(new KeyValuePair<string, string>("ini", arg));
                }
            }

            // With no file argument Find returns a default pair whose Value is null, so LoadBase
            // uses the default configuration file.
            KeyValuePair<String, String> pair = options.Find(p => p.Key == "ini");
            return LoadBase(pair.Value, out configData);
        }

        /// <summary>
        /// Parses an option of the format -key:value. Other options are ignored.
        /// </summary>
        /// <param name="option">The complete option starting with '/' or '-'</param>
        private void ParseOption(String option)
        {
            if (option == null)
                return;

            if (option.Length < 2)
                return;

            String opt = option.Substring(1);

            // Values containing ':' give more than two tokens and are dropped, e.g. "-Path:C:\x"
            // splits into three parts. Options without ':' are ignored as well.
            String[] tokens = opt.Split(new Char[] { ':' });
            if (tokens.Length == 2)
            {
                // It has the form key:value
                options.Add(new KeyValuePair<string, string>(tokens[0].Trim(), tokens[1]));
            }
        }

        /// <summary>
        /// Cycles through all properties in the config file and checks if there is a
        /// command line option with the same name. If so, the property is overridden
        /// with the value of the option.
        /// </summary>
        /// <returns>True on success.</returns>
        protected bool LoadOptions<T>(T configData)
        {
            Logger.Debug("Look for command-line arguments that may override the configuration data.");

            PropertyInfo[] properties = typeof(T).GetProperties();

            foreach(PropertyInfo prop in properties)
            {
                // The first option whose key matches the property name, ignoring case, wins; later
                // duplicates are not applied.
                KeyValuePair<String, String> pair = options.Find(p => String.Equals(p.Key, prop.Name, System.StringComparison.OrdinalIgnoreCase));

                // Find returns a default pair with a null Key when nothing matches, so this test
                // means a match was found.
                if (pair.Key != null)
                {
                    // An option matches the property name
                    Object oldpropvalue = null;
                    try
                    {
                        oldpropvalue = prop.GetValue(configData, null);
                        // Convert.ChangeType covers IConvertible types such as int, bool and
                        // string; enums and other types throw and the old value is kept.
                        Object newvalue = Convert.ChangeType(pair.Value, prop.PropertyType);
                        prop.SetValue(configData, newvalue, null);
                        Logger.Debug(String.Format("\tChanged {0} from {1} to {2}", pair.Key, oldpropvalue == null ? "(unset)" : oldpropvalue,  pair.Value));
                    }
                    catch(Exception ex)
                    {
                        Logger.Error(String.Format("\tCannot change {0} from {1} to {2}, keep old value.", pair.Key, oldpropvalue == null ? "(unset)" : oldpropvalue, pair.Value), ex);
                        continue;
                    }
                }
            }
            // Always true; conversion failures are only logged.
            return true;
        }

        /// <summary>
        /// XmlTextReader that is able to ignore namespaces when it is given an XML file
        /// when deserializing the configuration file.
        /// You can specify the reader in XmlSerializer.Deserialize(reader) function.
        /// </summary>
        private class XmlTextReaderIgnoreNamespace : XmlTextReader
        {
            /// <summary>
            /// A constructor
            /// </summary>
            /// <param name="input"></param>
            public XmlTextReaderIgnoreNamespace(System.IO.Stream input) : base(input) { }

            /// <summary>
            /// Overridden to always return an empty namespace
            /// </summary>
            public override string NamespaceURI
            {
                get
                {
                    // Reporting an empty namespace for every node makes XmlSerializer match types
                    // declared without a namespace.
                    return String.Empty;
                }
            }
        }
    }
}
