using System;
using System.Collections.Generic;
using System.Text;

namespace SOLTEDOR.HelpFunctions.Tools
{
    public static class ExceptionHelper
    {
        /// <summary>
        /// Konvertiert eine Exception und ggf. ihrer InnerException in einen sehr detaillierten String.
        /// Diese Methode soll verwendet werden, falls die Exception-Details geloggt oder in z.B.
        /// SOLTEDORMessageBox angezeigt werden sollen. Da die Detaillierte Ausgabe mehere Zeilen haben kann,
        /// muss eine <paramref name="message"/> als Anfang der Ausgabe mit übergeben werden. Typischerweise
        /// wird diese Message ebenfalls verwendet, wenn die Exception im Code behandelt wird.
        /// </summary>
        /// <param name="message">Die Message als Beschreibung der Exception, wie bei der Behandlung der Exception im Code.</param>
        /// <param name="ex">Die zu konvertierende Exception.</param>
        /// <param name="withStackTrace">True, um den StackTrace mit auszugeben. Dies sollte im Kontext der Anwendung geschehen, der in SOLTEDORMessageBox oder ähnlichem angezeigt wird.</param>
        public static string ExceptionToString(string message, Exception ex, bool withStackTrace)
        {
            StringBuilder sb = new StringBuilder();
            // Walks from the outer exception inward; the message heads the output only before the
            // first exception.
            for (Exception e = ex; e != null; e = e.InnerException)
            {
                // An empty first exception block cannot occur, since GetDetailedExceptionMessage
                // always writes text.
                if (sb.Length == 0)
                {
                    if (!string.IsNullOrEmpty(message))
                    {
                        sb.AppendLine(message);
                    }
                }
                else
                {
                    sb.AppendLine("===Inner Exception===");
                }

                sb.Append(GetDetailedExceptionMessage(e));
                if (withStackTrace)
                {
                    sb.Append("StackTrace: ");
                    sb.AppendLine(e.StackTrace);
                }
            }

            // A null exception gives an empty string, without the message.
            return sb.ToString();
        }

        public static string ExceptionToStringInnerToOuter(string message, Exception ex, bool withStackTrace)
        {
            StringBuilder sb = new StringBuilder();

            // Cache
            IList<Exception> exInList = new List<Exception>();
            for (Exception e = ex; e != null; e = e.InnerException)
            {
                // Inserting at the front reverses the chain so the innermost comes first.
                exInList.Insert(0, e);
            }

            // And now use it INNER to OUTER!
            for (int i = 0; i < exInList.Count; i++)
            {
                Exception e = exInList[i];

                // Example: with three exceptions, the innermost is level 2 and the outermost is
                // level 0, printed as Outer.
                int curLevel = exInList.Count - (i + 1);
                if (curLevel == 0)
                {
                    sb.Append("=== Outer Exception ===");
                }
                else
                {
                    sb.Append("=== Inner Exception Level ");
                    sb.Append(curLevel);
                    sb.Append(" ===");
                }
                sb.AppendLine();

                sb.Append(GetDetailedExceptionMessage(e));
                if (withStackTrace)
                {
                    sb.AppendLine("StackTrace: ");
                    sb.AppendLine(e.StackTrace);
                }
            }

            return sb.ToString();
        }

        private static string GetDetailedExceptionMessage(Exception ex)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("Type: ");
            sb.AppendLine(ex.GetType().Name);
            sb.Append("Message: ");
            sb.AppendLine(ex.Message);
            ExtendExceptionDetails(sb, ex);

            return sb.ToString();
        }

        private static void ExtendExceptionDetails(StringBuilder sb, Exception ex)
        {
            // FileNotFoundException derives from IOException, not ArgumentException, so the order
            // only matters for the early return.
            if (ex is System.IO.FileNotFoundException)
            {
                AddProperty(sb, "Filename", ((System.IO.FileNotFoundException)ex).FileName);
                return;
            }
            if (ex is ArgumentException)
            {
                AddProperty(sb, "ParamName", ((ArgumentException)ex).ParamName);
                return;
            }
        }

        private static void AddProperty(StringBuilder sb, string key, string value)
        {
            sb.Append(key);
            sb.Append(": ");
            sb.AppendLine(value);
        }
    }
}
