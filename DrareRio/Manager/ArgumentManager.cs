/*
 * Parses the command line into a shared Options object with the CommandLine library's default
 * parser; if parsing fails, Args stays unset and the auto-built help text is shown in a message
 * box.
 */
using System.Windows.Forms;
using CommandLine;
using CommandLine.Text;

namespace DrareRio.Manager {
  internal class ArgumentManager {
    private static ArgumentManager _instance;
    public static ArgumentManager Instance => _instance ?? (_instance = new ArgumentManager());

    private ArgumentManager() {
    }

    public Options Args { get; set; }

    public void Init(string[] args) {
      var result = Parser.Default.ParseArguments<Options>(args);

      result
        .WithParsed(opts => { Args = opts; })
        .WithNotParsed(errs => HandleParseError(HelpText.AutoBuild(result, 80)));
    }

    void HandleParseError(string text) {
      MessageBox.Show(text);
    }
  }
}
