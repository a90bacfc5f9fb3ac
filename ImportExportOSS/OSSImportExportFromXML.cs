using System;
using System.IO;
using System.Windows;
using System.Xml.Serialization;
using Microsoft.Win32;
using System.Xml;
using System.Windows.Forms;
using ImportExportOSS.Entities;

namespace ImportExportOSS
{
    /// <summary>
    /// Class for importing and exporting of configuration files in XML format
    /// </summary>
    public class OSSImportExportFromXML : OSSImportExportBase
    {
        /// <summary>
        /// Creates an instance of OSSImportExportFromXML
        /// </summary>
        public OSSImportExportFromXML(string bridgeHostname, System.Net.ICredentials bridgeCredentials) : base(bridgeHostname, bridgeCredentials)
        {
            this.Mode = OSSMode.XML;
        }

        /// <summary>
        /// Lets the user select an XML file and returns an IConfiguration object.
        /// </summary>
        /// <returns>Returns null if the user cancels the file dialog or declines to use an unsigned file.</returns>
        public override IConfiguration LoadConfiguration()
        {
            Microsoft.Win32.OpenFileDialog dialog = new Microsoft.Win32.OpenFileDialog();
            dialog.Filter = "XML files|*.xml|All Files|*.*";
            dialog.DefaultExt = "xml";

            if (dialog.ShowDialog() == true)
            {
                IConfiguration config;
                DialogResult? selectedButton = null;

                try
                {
                    config = LoadFromFile<Configuration>(dialog.FileName);
                    config.LoadDoorOperation();
                }
                catch (Exception e)
                {
                    Seal.Logging.Logger.Error("Error : {e}", e);
                    throw new Exception(String.Format("Error: Invalid file\n{0}", e.Message));
                }

                if (config == null)
                {
                    throw new Exception("Error: Invalid file.");
                }

                // If the configuration file does not contain a digital signature, inform the user
                if (!SignatureHelper.CheckSignature(dialog.FileName))
                {
                    selectedButton = System.Windows.Forms.MessageBox.Show("Warning! This file is unsigned.\nWould you like to continue anyway?",
                        "Unsigned XML file", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                }

                if ((selectedButton == DialogResult.Yes) || (selectedButton == null))
                {
                    return config;
                }
            }

            return null;
        }


        public override Entities.IFullConfiguration LoadFullConfiguration()
        {
            Entities.IFullConfiguration fullConfiguration = null;

            Microsoft.Win32.OpenFileDialog dialog = new Microsoft.Win32.OpenFileDialog();
            dialog.Filter = "XML files|*.xml|All Files|*.*";
            dialog.DefaultExt = "xml";

            if (dialog.ShowDialog() == true)
            {
                try
                {
                    fullConfiguration = LoadFromFile<FullConfigurationXML>(dialog.FileName);
                }
                catch (Exception e)
                {
                    Seal.Logging.Logger.Error("Error : {e}", e);
                    throw new Exception(String.Format("Error: Invalid file\n{0}", e.Message));
                }

                if (fullConfiguration == null)
                {
                    throw new Exception("Error: Invalid file.");
                }
                else
                {
                    return fullConfiguration;
                }
            }

            return null;
        }


        /// <summary>
        /// Saves the contents of passed ConfigurationResult object as an xml file
        /// to disk, letting the user select directory and file name.
        /// </summary>
        /// <returns>True on success, false on failure, and null if the user canceled the save dialog.</returns>
        public override bool? SaveConfigurationResult(IResult result)
        {
            Microsoft.Win32.SaveFileDialog dialog = new Microsoft.Win32.SaveFileDialog();

            dialog.Filter = "XML files|*.xml|All Files|*.*";
            dialog.FileName = $"DOM_ConfigurationResult_OSS_{DateTime.Today.ToString("yyyyMMdd")}";
            dialog.DefaultExt = "xml";

            // Did the user click OK?
            if (dialog.ShowDialog() == true)
            {
                result.ConfigName = Path.GetFileName(dialog.FileName);
                try
                {
                    SaveResult(dialog.FileName, (ConfigurationResult)result);
                    SignatureHelper.SignedFile(dialog.FileName);
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }

            return null;
        }

        /// <summary>
        /// Saves the contents of passed Configuration object as an xml file to disk, letting the user select directory and file name.
        /// </summary>
        /// <returns>True on success, false on failure.</returns>
        public override bool SaveFullConfiguration(Entities.IFullConfiguration config)
        {
            Microsoft.Win32.SaveFileDialog dialog = new Microsoft.Win32.SaveFileDialog();

            dialog.Filter = "XML files|*.xml|All Files|*.*";
            dialog.FileName = $"DOM_FullConfiguration_OSS_{DateTime.Today.ToString("yyyyMMdd")}";
            dialog.DefaultExt = "xml";

            // Did the user click OK?
            if (dialog.ShowDialog() == true)
            {
                config.ConfigName = Path.GetFileName(dialog.FileName);
                try
                {
                    SaveResult(dialog.FileName, (FullConfigurationXML)config);
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }

            return false;
        }

        private void SaveResult<T>(string fileName, T obj)
        {
            XmlSerializerNamespaces xml = new XmlSerializerNamespaces();
            XmlSerializer serializer = new XmlSerializer(typeof(T));
            XmlWriterSettings settings = new XmlWriterSettings();

            settings.OmitXmlDeclaration = true;
            settings.Indent = true;

            xml.Add("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            xml.Add("m1", "http://www.manufacturer004.com");
            xml.Add("so", "http://oss-so.com");

            using (FileStream fs = new FileStream(fileName, System.IO.FileMode.Create))
            using (XmlWriter writer = XmlWriter.Create(fs, settings))
            {
                serializer.Serialize(writer, obj, xml);
            }
        }

        public T LoadFromFile<T>(string fileName)
        {
            using (FileStream fs = new FileStream(fileName, System.IO.FileMode.Open, FileAccess.Read))
            {
                XmlSerializer serializer = new XmlSerializer(typeof(T));
                return (T)serializer.Deserialize(fs);
            }
        }

    }
}
