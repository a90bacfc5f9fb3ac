/*
 * Outcome of an import: success flag, message and loaded configuration.
 */
namespace ImportExportOSS.Entities
{
    public class ImportResult
    {
        public bool Result { get; set; }
        public string ResultMessage { get; set; }
        public IConfiguration Config { get; set; }
    }
}
