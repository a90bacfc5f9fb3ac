/*
 * Holds the CommandLine library's parsed options; -a or --apilogs sets ApiLogs, which stays false
 * when omitted.
 */
using CommandLine;

namespace DrareRio.Manager
{
    public class Options
    {
      [Option('a', "apilogs", Required = false, HelpText = "Open API request logs window.")]
      public bool ApiLogs { get; set; }
	}
}
