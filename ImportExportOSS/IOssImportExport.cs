using System.Windows;
using System.Xml.Serialization;
using System.Windows.Forms;
using Microsoft.Win32;
using ImportExportOSS.Entities;

namespace ImportExportOSS
{
    /// <summary>
    /// OSSImport_ExportBase interface, implemented by OSSImportExportFromXML() and OSSImportExportFromWebService() classes.
    /// </summary>
    public interface IOSSImportExport
    {
        OSSMode Mode { get; }

        /// <summary>
        /// Imports the current OSSConfiguration from a xml file selected by the user.
        /// </summary>
        /// <returns>An ImportResult describing the outcome of the import.</returns>
        ImportResult Import();

        /// <summary>
        /// Saves the ImportResult to a xml file selected by the user.
        /// </summary>
        /// <param name="result">The ImportResult to save</param>
        /// <returns>True on success, false if an error occurred, and null if the was cancelled.</returns>
        bool? SaveImportResult(ImportResult result);

        /// <summary>
        /// Exports current configuration to any locally added doors.
        /// </summary>
        /// <returns>True on success, false if an error occured.</returns>
        bool ExportFullConfiguration();

        /// <summary>
        /// Returns a string with the a list of all inconsistencies found in data.
        /// </summary>
        /// <returns>Empty string means no inconsistencies, any other string should
        /// be shown to the user for adequate action to correct inconsistencies</returns>
        string CheckSystemConfiguration();

        /// <summary>
        /// Loads a xml file selected by the user.
        /// </summary>
        /// <returns>A IConfiguration object</returns>
        IConfiguration LoadConfiguration();

        /// <summary>
        /// Loads a xml end-server configuration file selected by the user
        /// </summary>
        /// <returns>IFullConfiguration</returns>
        IFullConfiguration LoadFullConfiguration();

        /// <summary>
        /// Saves the contents of passed ConfigurationResult object as a xml file
        /// to disk letting the user select directory and filename
        /// </summary>
        /// <returns>True on success, false on failure, and null if the user canceled the save dialog.</returns>
        bool? SaveConfigurationResult(IResult result);

        /// <summary>
        /// Saves the contents of passed Configuration object as a xml file
        /// to disk letting the user select directory and filename
        /// </summary>
        /// <returns>True on success, false on failure.</returns>
        bool SaveFullConfiguration(IFullConfiguration config);
    }
}
