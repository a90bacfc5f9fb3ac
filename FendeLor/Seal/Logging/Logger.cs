/*
 * Routes log messages to log4net without a compile-time reference to it. The constructor finds a
 * configuration file, loads the log4net assembly from disk or by name, configures it through
 * reflection and asks its LogManager for a named logger. DynLoadedInstanceWrapper holds a
 * reflected type and an optional instance and invokes members by name. log4netIlogWrapper resolves
 * the Debug, Info, Warn and Error overloads once, so each call is a single reflected invoke. Every
 * instance logging method checks m_logMain first, so when loading fails, logging silently does
 * nothing instead of throwing. Static methods forward to a lazily created shared Instance, while
 * InstanceNew builds a separate logger the static methods never use.
 */
using System;
using System.IO;
using System.Reflection;

namespace Seal.Logging
{
    /// <summary>
    /// Cette classe permet d'accéder aux méthodes statiques de log4net ou celles de la classe "Logger" par modification dynamique de code à l'exécution.
    /// Ainsi il n'est pas utile de passer par deux assemblies logger distincts : un pour exécuter en interne, et un pour exécuter depuis une dll.
    /// Il est ainsi possible de logger en interne ou depuis dll ou bien depuis les deux sans tracer la provenance de l'appel en interne ou externe à la dll.
    /// </summary>
    public sealed class Logger : ILogger
    {
        /// <summary>
        /// Configuration file path after the constructor's fallback steps, exposed through
        /// LogConfigPath.
        /// </summary>
        private string logConfigPath;
        /// <summary>
        /// Name passed to LogManager.GetLogger for m_logMain; it is set only through
        /// MainLoggerName, which rebuilds the logger with it.
        /// </summary>
        private string mainLoggerName;

        public static Logger Instance
        {
            get
            {
                // Created on first access with the path from LoggerConfigurator; later reads
                // return the same object, and GetLocalInstance depends on this having happened.
                if (m_Instance == null)
                {
                    m_Instance = new Logger(LoggerConfigurator.GetLogConfigurationFilePath());
                }
                return m_Instance;
            }
        }

        /// <summary>
        /// Returns a fresh logger for the given configuration file; it is not stored in m_Instance,
        /// so the static Error, Warning, Info, Debug and LogMessage methods keep using Instance.
        /// </summary>
        public static ILogger InstanceNew(string configFilename)
        {
            return new Logger(configFilename);
        }

        /// <summary>
        /// Reads m_Instance directly instead of Instance, so Instance must already have been
        /// created; the returned wrapper uses the given name rather than MainLoggerName.
        /// </summary>
        private static log4netIlogWrapper GetLocalInstance(string i_strLogName)
        {
            return m_Instance.BuildLog(i_strLogName);
        }

        /// <summary>
        /// Static entry point that picks the level at run time through Log on the shared Instance.
        /// </summary>
        public static void LogMessage(_LogLevel i_myLogLevel, string i_strMessage)
        {
            Instance.Log(i_myLogLevel, i_strMessage);
        }

        public static void LogMessage(_LogLevel i_myLogLevel, string i_strMessage, Exception i_eException)
        {
            Instance.Log(i_myLogLevel, i_strMessage, i_eException);
        }

        public void AsError(string i_strMessage)
        {
            // This null check, repeated in every logging method, turns the call into a no-op when
            // the constructor could not load log4net or build the main logger.
            if (m_logMain != null)
            {
                m_logMain.ErrorLog(i_strMessage);
            }
        }

        /// <summary>
        /// Static shortcuts such as this one only forward to the matching As method of Instance,
        /// creating it on first use.
        /// </summary>
        public static void Error(string i_strMessage)
        {
            Instance.AsError(i_strMessage);
        }

        public void AsError(string i_strMessage, Exception i_eException)
        {
            if (m_logMain != null)
            {
                m_logMain.ErrorLog(i_strMessage, i_eException);
            }
        }

        public static void Error(string i_strMessage, Exception i_eException)
        {
            Instance.AsError(i_strMessage, i_eException);
        }

        public void AsWarning(string i_strMessage)
        {
            if (m_logMain != null)
            {
                m_logMain.WarningLog(i_strMessage);
            }
        }

        public static void Warning(string i_strMessage)
        {
            Instance.AsWarning(i_strMessage);
        }

        public void AsWarning(string i_strMessage, Exception i_eException)
        {
            if (m_logMain != null)
            {
                m_logMain.WarningLog(i_strMessage, i_eException);
            }
        }

        public static void Warning(string i_strMessage, Exception i_eException)
        {
            Instance.AsWarning(i_strMessage, i_eException);
        }

        public void AsInfo(string i_strMessage)
        {
            if (m_logMain != null)
            {
                m_logMain.InfoLog(i_strMessage);
            }
        }

        public static void Info(string i_strMessage)
        {
            Instance.AsInfo(i_strMessage);
        }

        public void AsInfo(string i_strMessage, Exception i_eException)
        {
            if (m_logMain != null)
            {
                m_logMain.InfoLog(i_strMessage, i_eException);
            }
        }

        public static void Info(string i_strMessage, Exception i_eException)
        {
            Instance.AsInfo(i_strMessage, i_eException);
        }

        public void AsDebug(string i_strMessage)
        {
            if (m_logMain != null)
            {
                m_logMain.DebugLog(i_strMessage);
            }
        }

        public static void Debug(string i_strMessage)
        {
            Instance.AsDebug(i_strMessage);
        }

        public void AsDebug(string i_strMessage, Exception i_eException)
        {
            if (m_logMain != null)
            {
                m_logMain.DebugLog(i_strMessage, i_eException);
            }
        }

        public static void Debug(string i_strMessage, Exception i_eException)
        {
            Instance.AsDebug(i_strMessage, i_eException);
        }

        /// <summary>
        /// Maps the level to one log4net method; LL_DEBUG and any value outside the enum, for
        /// example (_LogLevel)7, are written as debug.
        /// </summary>
        public void Log(_LogLevel i_myLogLevel, string i_strMessage)
        {
            if (m_logMain != null)
            {
                switch (i_myLogLevel)
                {
                    case _LogLevel.LL_ERROR:
                        m_logMain.ErrorLog(i_strMessage);
                        break;
                    case _LogLevel.LL_WARNING:
                        m_logMain.WarningLog(i_strMessage);
                        break;
                    case _LogLevel.LL_INFO:
                        m_logMain.InfoLog(i_strMessage);
                        break;
                    case _LogLevel.LL_DEBUG:
                    default:
                        m_logMain.DebugLog(i_strMessage);
                        break;
                }
            }
        }

        /// <summary>
        /// Same mapping as the two-argument Log, passing the exception to the log4net overload that
        /// accepts one.
        /// </summary>
        public void Log(_LogLevel i_myLogLevel, string i_strMessage, Exception i_eException)
        {
            if (m_logMain != null)
            {
                switch (i_myLogLevel)
                {
                    case _LogLevel.LL_ERROR:
                        m_logMain.ErrorLog(i_strMessage, i_eException);
                        break;
                    case _LogLevel.LL_WARNING:
                        m_logMain.WarningLog(i_strMessage, i_eException);
                        break;
                    case _LogLevel.LL_INFO:
                        m_logMain.InfoLog(i_strMessage, i_eException);
                        break;
                    case _LogLevel.LL_DEBUG:
                    default:
                        m_logMain.DebugLog(i_strMessage, i_eException);
                        break;
                }
            }
        }

        /// <summary>
        /// Resolves the configuration path, loads log4net, configures it, then builds the main
        /// logger named after the entry assembly; BuildLog needs m_dynLogManager, which is set only
        /// once configuration has succeeded.
        /// </summary>
        private Logger(string i_strLogFile)
        {
            logConfigPath = i_strLogFile;

            // Without an explicit path, the name defaults to the entry assembly name plus
            // -log-config.xml; for example, an entry assembly named App gives App-log-config.xml.
            if (String.IsNullOrEmpty(logConfigPath) && Assembly.GetEntryAssembly() != null)
            {
                logConfigPath = Assembly.GetEntryAssembly().GetName().Name + "-log-config.xml";
            }

            // A path not found relative to the current directory is retried in the entry
            // assembly's folder; an absolute path stays unchanged, because Path.Combine returns
            // the second argument when it is rooted.
            if (!File.Exists(logConfigPath) && Assembly.GetEntryAssembly() != null)
            {
                logConfigPath = Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location), logConfigPath);
            }

            // Any exception in this block is caught and leaves m_logMain null. This includes a
            // null configuration path reaching new FileInfo and the entry assembly lookups below.
            try
            {
                string path = "log4net.dll";

                // log4net.dll is searched for first relative to the current directory, then beside
                // the entry assembly, and is last loaded by its strong name through normal
                // assembly probing.
                if (File.Exists(path))
                {
                     m_asLog4net = Assembly.LoadFrom(path);
                }
                else 
                {
                    path = Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly().Location), path);
                    if (File.Exists(path))
                    {
                        m_asLog4net = Assembly.LoadFrom(path);
                    }
                    else
                    {
                        m_asLog4net = Assembly.Load("log4net, Version=1.2.10.0, Culture=neutral, PublicKeyToken=1b44e1d426115821");
                    }
                
                }   
                                        
                // on initialise Log4Net
                DynLoadedInstanceWrapper dliLog4NetConfigurator = new DynLoadedInstanceWrapper(m_asLog4net, "log4net.Config.XmlConfigurator");
                // log4net's ConfigureAndWatch reads the configuration from this file and watches
                // it for changes; it is called by name through InvokeMember.
                dliLog4NetConfigurator.Invoke("ConfigureAndWatch", new Object[] { new FileInfo(logConfigPath) });

                // on instancie le factory log manager
                m_dynLogManager = new DynLoadedInstanceWrapper(m_asLog4net, "log4net.LogManager");

                Log(_LogLevel.LL_INFO, "Logger use the following configuration file: " + logConfigPath);

                // Assigning the property rather than the field is what builds m_logMain, so the
                // main logger is named after the entry assembly.
                MainLoggerName = Assembly.GetEntryAssembly().GetName().Name;
            }
            catch (Exception e)
            {
                // Clearing m_logMain also drops a logger that MainLoggerName may have built before
                // its own log call threw, so a failed construction never leaves a half-working
                // logger.
                m_logMain = null;
                // The failure is reported only on the console, since no logger is available.
                Console.Write("Rendez accessible l'assembly log4net.dll pour avoir un journal d'exécution.");
                // Impossible de charger log4net => on ne log rien
                Console.WriteLine(e.Message);
            }

        }


        /// <summary>
        /// Holds the resolved path even when loading log4net failed.
        /// </summary>
        public string LogConfigPath
        {
            get { return logConfigPath; }
        }

        public string MainLoggerName
        {
            get { return mainLoggerName; }
            // Each assignment builds a new log4net logger with the given name and replaces
            // m_logMain. It needs m_dynLogManager, so it works only after the constructor has
            // loaded log4net; otherwise BuildLog throws a NullReferenceException.
            set
            {
                mainLoggerName = value;
                m_logMain = BuildLog(mainLoggerName);
                Log(_LogLevel.LL_INFO, "Logger " + mainLoggerName + " loaded for " + Assembly.GetEntryAssembly().FullName);
            }
        }

        #region Internal data structures and classes
        /// <summary>
        /// Asks LogManager.GetLogger for a logger by name and wraps the returned object, so its
        /// logging methods can be invoked without knowing its type.
        /// </summary>
        private log4netIlogWrapper BuildLog(string i_strLogName)
        {
            return new log4netIlogWrapper(m_dynLogManager.Invoke("GetLogger", new Object[] { i_strLogName }));
        }

        /// <summary>
        /// Ce wrapper me permet de simplifier l'appel du logger sans charger de fait log4net.
        /// Sinon impossible : dans le cas où il n'y a pas de log4net déployé localement, le compilateur ne sait pas 
        /// quel type de classe je désire, de fait le type ILog n'existe pas au niveau du compilateur.
        /// En effet je ne référence pas log4 net au niveau du projet pour ce cas
        /// </summary>
        private class DynLoadedInstanceWrapper
        {
            protected Type m_myClassType;
            protected Object m_myClassInstance;

            /// <summary>
            /// Looks up the type by exact, case-sensitive name without throwing. An instance is
            /// created only when the type is a class with a public method named like the class;
            /// otherwise m_myClassInstance stays null and Invoke reaches static members only.
            /// </summary>
            public DynLoadedInstanceWrapper(Assembly i_myAssembly, string i_strClassName)
            {
                m_myClassType = i_myAssembly.GetType(i_strClassName, false, false);

                MethodInfo staticMethod = m_myClassType.GetMethod(i_strClassName);

                if (m_myClassType.IsClass && staticMethod != null)
                {
                    m_myClassInstance = Activator.CreateInstance(m_myClassType);
                }
            }

            /// <summary>
            /// Calls the named public method through InvokeMember and wraps the result, whose
            /// runtime type becomes the new wrapper's type; a null method name yields null, and a
            /// null result gives a wrapper with no type.
            /// </summary>
            public DynLoadedInstanceWrapper Invoke(string i_strMethodName, Object[] i_aoArgs)
            {
                if (i_strMethodName == null)
                {
                    return null;
                }

                Object oResult = m_myClassType.InvokeMember(i_strMethodName, BindingFlags.InvokeMethod, null,
                                                            m_myClassInstance, i_aoArgs);

                return new DynLoadedInstanceWrapper(oResult);
            }

            protected DynLoadedInstanceWrapper(Object i_myObject)
            {
                m_myClassType = (i_myObject != null) ? i_myObject.GetType() : null;
                m_myClassInstance = i_myObject;
            }

            /// <summary>
            /// Copies type and instance from another wrapper, and a null wrapper gives an empty
            /// one; log4netIlogWrapper uses this to adopt the object returned by GetLogger.
            /// </summary>
            protected DynLoadedInstanceWrapper(DynLoadedInstanceWrapper i_dliIlogObject)
            {
                m_myClassType = (i_dliIlogObject != null) ? i_dliIlogObject.m_myClassType : null;
                m_myClassInstance = (i_dliIlogObject != null) ? i_dliIlogObject.m_myClassInstance : null;
            }

            /// <summary>
            /// Same as the name-based Invoke, but with a method already resolved.
            /// </summary>
            protected DynLoadedInstanceWrapper Invoke(MethodInfo i_miMethod, Object[] i_aoArgs)
            {

                Object oResult = i_miMethod.Invoke(m_myClassInstance, i_aoArgs);

                return new DynLoadedInstanceWrapper(oResult);
            }

            /// <summary>
            /// Returns the raw result without wrapping; log4netIlogWrapper calls it for every
            /// logging method.
            /// </summary>
            protected Object RawInvoke(MethodInfo i_miMethod, Object[] i_aoArgs)
            {
                return i_miMethod.Invoke(m_myClassInstance, i_aoArgs);
            }

            protected MethodInfo GetMethod(string i_strMethodName)
            {
                return m_myClassType.GetMethod(i_strMethodName);
            }
        }

        /// <summary>
        /// Wraps the logger object returned by GetLogger and resolves each logging method once at
        /// construction, so each call costs one reflected invoke instead of a lookup.
        /// </summary>
        private class log4netIlogWrapper : DynLoadedInstanceWrapper
        {
            protected MethodInfo m_miDebug;
            protected MethodInfo m_miInfo;
            protected MethodInfo m_miWarn;
            protected MethodInfo m_miError;

            protected MethodInfo m_miDebugE;
            protected MethodInfo m_miInfoE;
            protected MethodInfo m_miWarnE;
            protected MethodInfo m_miErrorE;

            public log4netIlogWrapper(DynLoadedInstanceWrapper i_dliIlogObject)
                : base(i_dliIlogObject)
            {
                // The first four lookups take the Object-only overloads and the last four the
                // (Object, Exception) overloads; GetMethod returns null for any overload the
                // runtime type lacks.
                Type[] atParamTypes = { typeof(Object) };

                m_miDebug = m_myClassType.GetMethod("Debug", atParamTypes);
                m_miInfo = m_myClassType.GetMethod("Info", atParamTypes);
                m_miWarn = m_myClassType.GetMethod("Warn", atParamTypes);
                m_miError = m_myClassType.GetMethod("Error", atParamTypes);


                atParamTypes = new Type[2];

                atParamTypes[0] = typeof(Object);
                atParamTypes[1] = typeof(Exception);

                m_miDebugE = m_myClassType.GetMethod("Debug", atParamTypes);
                m_miInfoE = m_myClassType.GetMethod("Info", atParamTypes);
                m_miWarnE = m_myClassType.GetMethod("Warn", atParamTypes);
                m_miErrorE = m_myClassType.GetMethod("Error", atParamTypes);
            }

            /// <summary>
            /// Each logging method packs its arguments in the order of the overload resolved in the
            /// constructor and invokes it on the wrapped logger.
            /// </summary>
            public void DebugLog(Object oMessage)
            {
                Object[] aoArgs = { oMessage };

                RawInvoke(m_miDebug, aoArgs);
            }

            public void InfoLog(Object oMessage)
            {
                Object[] aoArgs = { oMessage };

                RawInvoke(m_miInfo, aoArgs);
            }

            public void WarningLog(Object oMessage)
            {
                Object[] aoArgs = { oMessage };

                RawInvoke(m_miWarn, aoArgs);
            }

            public void ErrorLog(Object oMessage)
            {
                Object[] aoArgs = { oMessage };

                RawInvoke(m_miError, aoArgs);
            }

            public void DebugLog(Object oMessage, Exception eException)
            {
                Object[] aoArgs = { oMessage, eException };

                RawInvoke(m_miDebugE, aoArgs);
            }

            public void InfoLog(Object oMessage, Exception eException)
            {
                Object[] aoArgs = { oMessage, eException };

                RawInvoke(m_miInfoE, aoArgs);
            }

            public void WarningLog(Object oMessage, Exception eException)
            {
                Object[] aoArgs = { oMessage, eException };

                RawInvoke(m_miWarnE, aoArgs);
            }

            public void ErrorLog(Object oMessage, Exception eException)
            {
                Object[] aoArgs = { oMessage, eException };

                RawInvoke(m_miErrorE, aoArgs);
            }
        }

        /// <summary>
        /// Levels in increasing severity, numbered 0 to 3 from LL_DEBUG to LL_ERROR; Log treats any
        /// other value as debug.
        /// </summary>
        public enum _LogLevel : int
        {
            LL_DEBUG,
            LL_INFO,
            LL_WARNING,
            LL_ERROR
        };

        #endregion

        #region attributes
        /// <summary>
        /// Shared object behind the static methods, created lazily by Instance.
        /// </summary>
        private static Logger m_Instance = null;
        private Assembly m_asLog4net;
        /// <summary>
        /// Wrapper over log4net's LogManager type, used by BuildLog to create named loggers; it
        /// stays null when loading fails before it is set.
        /// </summary>
        private DynLoadedInstanceWrapper m_dynLogManager;
        /// <summary>
        /// Main logger used by every logging method; null means logging is disabled.
        /// </summary>
        private log4netIlogWrapper m_logMain;

        #endregion
    }
}
