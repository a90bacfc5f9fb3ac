/*
 * Windows helpers: a two-step administrator check, the current process's module name and a
 * recursive file search. IsCurrentUserAdministrator first checks Windows role membership and only
 * then tries to start and kill a program to confirm the rights. DirSearch hands one list to a
 * private recursive helper that fills it depth-first.
 */
using System;
using System.Collections.Generic;

using System.Management;
using System.IO;
using System.ServiceProcess;
using NLog;
using System.Security.Principal;
using System.Diagnostics;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public static class WindowsHelper
    {
        private static readonly NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Prüft ob der aktuelle Benutzer Administrator ist.
        /// ACHTUNG:
        /// Macht einen Kurzen flackern! Verwendung nur wirklich bei Start in Frage kommende!
        /// </summary>
        /// <returns></returns>
        public static bool IsCurrentUserAdministrator()
        {
            bool currentUserIsAdmin;
            try
            {
                // The result is true only if the role check passes and the regedit start and kill
                // complete without an exception; any failure sets it to false.
                currentUserIsAdmin = new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator);
                // Nur wenn die Rolle passt, wird zusätzlich der Start eines Admin-Programms versucht.
                if (currentUserIsAdmin)
                {
                    try
                    {
                        using (Process process = new Process())
                        {
                            process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                            process.StartInfo.FileName = "regedit.exe";
                            process.StartInfo.UseShellExecute = false;
                            process.StartInfo.RedirectStandardOutput = false;
                            process.StartInfo.RedirectStandardError = false;
                            // initiate the denied admin rights exception
                            process.Start();
                            // The program is killed right after starting; it only serves to see
                            // whether the start throws.
                            process.Kill();
                        }
                    }
                    catch (Exception ex)
                    {
                        logger.Info("Abgefangene Exception bei IsCurrentUserAdministrator. Benutzer ist kein Admin.", ex);
                        currentUserIsAdmin = false;
                    }
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                logger.Info("Abgefangene Exception bei IsCurrentUserAdministrator. Benutzer hat keine passenden Rechte zum Abfragen.", ex);
                currentUserIsAdmin = false;
            }
            catch (Exception ex)
            {
                logger.Warn("Abgefangene Exception bei IsCurrentUserAdministrator. Benutzer ist kein Admin.", ex);
                currentUserIsAdmin = false;
            }
            return currentUserIsAdmin;
        }

        public static string GetProcessName()
        {
            string modulName = "";
            Process ueberProzessDaten = Process.GetCurrentProcess();
            // Returns the main module's file name, for example "app.exe", or an empty string if
            // there is no main module.
            if (ueberProzessDaten != null && ueberProzessDaten.MainModule != null)
            {
                modulName = ueberProzessDaten.MainModule.ModuleName;
            }
            return modulName;
        }

        /// <summary>
        /// Files directly in rootDir are not listed; only matching files, for example "*.log", in
        /// its subdirectories at every depth.
        /// </summary>
        public static IEnumerable<string> DirSearch(string rootDir, string filter)
        {
            var outList = new List<string>();
            DirSearchWithFilter(rootDir, filter, outList);
            return outList;
        }

        /// <summary>
        /// The files of subdirectory d are added before the helper descends into d, so a parent's
        /// files come before those of its children.
        /// </summary>
        private static void DirSearchWithFilter(string rootDir, string filter, List<string> outputList)
        {
            try
            {
                foreach (string d in Directory.GetDirectories(rootDir))
                {
                    try
                    {
                        foreach (string f in Directory.GetFiles(d, filter))
                        {
                            outputList.Add(f);
                        }
                        DirSearchWithFilter(d, filter, outputList);
                    }
                    catch (UnauthorizedAccessException)
                    {
                        // A subdirectory that cannot be read or whose path is too long is skipped
                        // along with its whole subtree, and the loop goes on with its siblings.
                        continue;
                    }
                    catch (PathTooLongException)
                    {
                        continue;
                    }
                }
            }
            catch (Exception excpt)
            {
                // Any other exception, whether from GetDirectories on rootDir or from GetFiles in
                // a subdirectory, ends this level's loop, so the remaining sibling directories are
                // left out; only the message reaches the console.
                Console.WriteLine(excpt.Message);
            }
        }
    }
}
