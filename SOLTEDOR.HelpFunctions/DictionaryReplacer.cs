using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
    /// <summary>
    /// Erstellt einen RegEx und sucht anhand des RegExes im String nach den Werten.
    /// Die gefundenen Werte werden durch die im Dictionary eingetragenen Werten ersetzt.
    /// </summary>
    public class DictionaryReplacer
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Das Dictionary mit den zu suchenden und zu ersetzenden Werten.
        /// </summary>
        private readonly IDictionary<string, string> ReplaceDict;

        /// <summary>
        /// Der letztendlich aus dem Dictionary erstellte RegEx
        /// </summary>
        private Regex reg;

        /// <summary>
        /// Erstellt eine neue Instanz der Klasse
        /// </summary>
        /// <param name="dict">Das Dictionary mit den Werten die gesucht und ersetzt werden sollen. Key ist der zu ersetzende Wert, Value ist der Wert der danach gesetzt werden soll.</param>
        public DictionaryReplacer(IDictionary<string, string> dict)
        {
            // The dictionary is kept by reference; after changing its keys, call
            // BuildRegularExpression again.
            this.ReplaceDict = dict;
            this.BuildRegularExpression();
        }

        /// <summary>
        /// Ersetzt die im Dictionary stehenden Werte
        /// </summary>
        /// <param name="strInput">Der Input-String auf dem die Funktion aufgerufen wird</param>
        /// <returns>Der ersetzte String</returns>
        public string Replace(string strInput)
        {
            return this.reg.Replace(strInput, this.ReplaceMatch);
        }

        /// <summary>
        /// Funktion die als MatchEvaluator übergeben wird.
        /// Prüft ob der Wert im Dictionary enthalten ist.
        /// Wenn ja wird der auszutauschende Wert zurückgegeben.
        /// </summary>
        /// <param name="match">Der im String gefundene Wert</param>
        /// <returns>Der neue Wert oder wenn nicht im Dictionary der alte Wert.</returns>
        private string ReplaceMatch(Match match)
        {
            // Lookup is by exact match text, so the dictionary's own comparer decides; with a
            // case-insensitive comparer the regex still matches case-sensitively.
            if (this.ReplaceDict.ContainsKey(match.Value))
                return this.ReplaceDict[match.Value];
            logger.Warn("Der gefundene Wert war nicht im Dictionary. Der Wert kann eigentlich nicht nicht gefunden werden, da der RegEx so zusammengebaut wird, dass der Wert gefunden werden muss.");
            return match.Value;
        }

        /// <summary>
        /// Baut anhand des Dictionarys den RegEx zusammen
        /// </summary>
        public void BuildRegularExpression()
        {
            var sb = new StringBuilder();
            bool first = true;
            // Alternatives are tried in the dictionary's key order, so with keys "ab" and "abc"
            // the shorter one wins when it comes first.
            foreach (string replaceWord in this.ReplaceDict.Keys)
            {
                if (!first)
                    sb.Append("|");

                // Keys are escaped, so regex metacharacters in them match literally.
                sb.Append(Regex.Escape(replaceWord));
                first = false;
            }
            // An empty dictionary yields an empty pattern, which matches at every position but
            // replaces nothing, because each empty match is returned unchanged.
            this.reg = new Regex(sb.ToString());
        }

        /// <summary>
        /// Static Methode anhand dieser Klasse ausgeführt werden kann
        /// </summary>
        /// <param name="strInput">Der Input-String für dden Replacer</param>
        /// <param name="replaceDict">Dictionary des Strings</param>
        /// <returns>Ersetzter String</returns>
        public static string Replace(string strInput, IDictionary<string, string> replaceDict)
        {
            // Builds a new regex on every call; reuse an instance for repeated replacements.
            var dr = new DictionaryReplacer(replaceDict);
            return dr.Replace(strInput);
        }
    }
}
