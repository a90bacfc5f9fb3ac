/*
 * Parses the command-line options once into a shared Options object; only --apilogs (-a) is
 * defined.
 */
using CommandLine;
using System;

namespace DrareRio.Manager
{
    public class Options
    {
        [Option('a', "apilogs", Required = false, HelpText = "Open API request logs window.")]
        public bool ApiLogs { get; set; }
    }

    class ArgumentManager
    {
        #region Singleton
        static ArgumentManager()
        { }

        private static readonly ArgumentManager instance = new ArgumentManager();

        public static ArgumentManager Instance
        {
            get { return instance; }
        }

        private ArgumentManager()
        {
        }
        #endregion
        #region Public properties
        public Options Args { get; set; }
        #endregion
        #region Public methods
        public void Init(string[] args)
        {
            // Help and parse errors are written to standard error.
            Parser parser = new Parser(with => with.HelpWriter = Console.Error);
            ParserResult<Options> parserResult = parser.ParseArguments<Options>(args);

            // Args is assigned only on a successful parse. "-a" sets ApiLogs to true and no
            // arguments give false. An unknown option leaves Args as it was, which is null on the
            // first call.
            parserResult.WithParsed(options => Args = options);
        }

        #endregion
    }
}
