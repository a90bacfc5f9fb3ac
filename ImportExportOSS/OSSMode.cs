/*
 * Import/export source; `UNKNOWN` is 0, so an unset value reads as `UNKNOWN`.
 */
namespace ImportExportOSS
{
    public enum OSSMode
    {
        UNKNOWN = 0,
        WEBSERVICE = 1,
        XML = 2,
    }
}
