using System;
using System.IO;

namespace FendeLor
{
    internal static class ConfigFileHelper
    {
        /// <summary>
        /// Same search as ConfigManagerBase, plus a retry of each name relative to the directory of
        /// this assembly's file.
        /// </summary>
        public static String InternalGetConfigurationFile(string filePath, bool checkExistence, string key, string filePathSuffix)
        {
            // look in complete path (given by filePath)
            // if no luck, try the file given in the application settings (by key), as is or relatively to executable location
            // if no luck, try the assembly name with filePathSuffix, as is or relatively to executable location
            
            string fullfilename = filePath;
            if (String.IsNullOrEmpty(fullfilename) || (!File.Exists(fullfilename) && checkExistence != false))
            {
                fullfilename = System.Configuration.ConfigurationManager.AppSettings[key];
                // An absent key leaves null and skips the relative lookup, falling through to the
                // assembly-name step.
                if (fullfilename != null && !File.Exists(fullfilename))
                {
                    // look for a relative file
                    string altFile = null;
                    System.Reflection.Assembly exeAsm = System.Reflection.Assembly.GetExecutingAssembly();
                    if(exeAsm != null)
                        altFile = Path.Combine(Path.GetDirectoryName(exeAsm.Location), fullfilename);

                    // File.Exists returns false for a null path, so altFile needs no separate null
                    // check.
                    if(File.Exists(altFile))
                        fullfilename = altFile;
                }
            }

            if (String.IsNullOrEmpty(fullfilename) || (!File.Exists(fullfilename) && checkExistence != false))
            {
                System.Reflection.Assembly exeAsm = System.Reflection.Assembly.GetExecutingAssembly();
                // This uses the executing assembly, which is this library, not the host program,
                // so the default name comes from this library's assembly name.
                fullfilename = exeAsm.GetName().Name + filePathSuffix;

                if (fullfilename != null && !File.Exists(fullfilename))
                {
                    // look for a relative file
                    string altFile = null;
                    if (exeAsm != null)
                        altFile = Path.Combine(Path.GetDirectoryName(exeAsm.Location), fullfilename);

                    if (File.Exists(altFile))
                        fullfilename = altFile;
                }
            }

            // With checkExistence false an unresolved relative name is still returned, and it
            // resolves against the current directory.
            if (String.IsNullOrEmpty(fullfilename) || (!File.Exists(fullfilename) && checkExistence != false))
                fullfilename = null;

            return fullfilename;
        }
    }
}
