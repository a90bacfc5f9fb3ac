/*
 * Web-service variant of the import/export: configurations are fetched from, and results sent to,
 * a host through HostRequest as XML text handled by XmlSerializer. Each call builds a new
 * HostRequest from the stored host and credentials. Load failures are logged and rethrown as plain
 * exceptions with an "Error:" message, which the base class reports, while save failures are
 * turned into false.
 */
using ImportExportOSS.WebService;
using ImportExportOSS.Entities;
using Seal.Logging;
using System;
using System.IO;
using System.Net;
using System.Xml;
using System.Xml.Serialization;

namespace ImportExportOSS
{
    public class OSSImportExportFromWebService : OSSImportExportBase
    {
        private string _ossWebServerHostname;
        private ICredentials _ossWebServerCredentials;

        public OSSImportExportFromWebService(string bridgeHostname, ICredentials bridgeCredentials,
            string ossWebServerHostname, ICredentials ossWebServerCredentials) : base(bridgeHostname, bridgeCredentials)
        {
            _ossWebServerHostname = ossWebServerHostname;
            _ossWebServerCredentials = ossWebServerCredentials;

            // Makes the base class build FullConfigurationWEBService and ActionResults, the types
            // that the casts in the save methods below expect.
            Mode = OSSMode.WEBSERVICE;
        }

        /// <summary>
        /// Deserializes the host's action response into Actions and calls LoadDoorOperation on it
        /// before returning it as the configuration. Web-server errors keep their code and text in
        /// the rethrown message; any other failure, including malformed XML, is reported as an
        /// invalid file.
        /// </summary>
        public override IConfiguration LoadConfiguration()
        {
            Actions ac = null;
            try
            {
                HostRequest hr = new HostRequest(_ossWebServerHostname, _ossWebServerCredentials);

                WebServerResponse rsp = hr.GetAction();
                ac = LoadFromString<Actions>(rsp.Response);
                ac.LoadDoorOperation();
            }
            catch (WebServerResponseException e2)
            {
                Logger.Error(string.Format("WebServer Exception : {0}, {1}", e2.ErrorCode, e2.What));
                throw new Exception(string.Format("Error: {0}, {1}", e2.ErrorCode, e2.What));
            }
            catch (Exception e)
            {
                Logger.Error("Error : {e}", e);
                throw new Exception(string.Format("Error: Invalid file\n{0}", e.Message));
            }
            if (ac == null)
            {
                throw new Exception("Error: Invalid config.");
            }
            return ac;
        }

        /// <summary>
        /// Same flow as LoadConfiguration, applied to the full configuration and without a
        /// post-load step.
        /// </summary>
        public override IFullConfiguration LoadFullConfiguration()
        {
            FullConfigurationWEBService full = null;
            try
            {
                HostRequest hr = new HostRequest(_ossWebServerHostname, _ossWebServerCredentials);
                WebServerResponse rsp = hr.GetConfiguration();
                full = LoadFromString<FullConfigurationWEBService>(rsp.Response);
            }
            catch (WebServerResponseException e2)
            {
                Logger.Error(string.Format("WebServer Exception : {0}, {1}", e2.ErrorCode, e2.What));
                throw new Exception(string.Format("Error: {0}, {1}", e2.ErrorCode, e2.What));
            }
            catch (Exception e)
            {
                Logger.Error("Error : {e}", e);
                throw new Exception(string.Format("Error: Invalid file\n{0}", e.Message));
            }

            if (full == null)
            {
                throw new Exception("Error: Invalid config.");
            }
            return full;
        }

        /// <summary>
        /// Returns only true or false, never null. Only an ActionResults is accepted: any other
        /// IResult fails the cast, which is caught and returns false.
        /// </summary>
        public override bool? SaveConfigurationResult(IResult result)
        {
            try
            {
                string xml = GetStringToSave((ActionResults)result);
                HostRequest hr = new HostRequest(_ossWebServerHostname, _ossWebServerCredentials);
                // Results go to the action-result route, the full configuration to the configuration route.
                hr.PutActionResult(xml);
            }
            catch (WebServerResponseException e2)
            {
                Logger.Error(string.Format("WebServer Exception : {0}, {1}", e2.ErrorCode, e2.What));
                return false;
            }
            catch (Exception e)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// A config that is not a FullConfigurationWEBService fails the cast and returns false, as
        /// does any error from the host.
        /// </summary>
        public override bool SaveFullConfiguration(IFullConfiguration config)
        {
            try
            {
                string xml = GetStringToSave((FullConfigurationWEBService)config);
                HostRequest hr = new HostRequest(_ossWebServerHostname, _ossWebServerCredentials);
                hr.PutConfiguration(xml);
            }
            catch (WebServerResponseException e2)
            {
                Logger.Error(string.Format("WebServer Exception : {0}, {1}", e2.ErrorCode, e2.What));
                return false;
            }
            catch (Exception e)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Serializes without indentation and with an empty namespace mapping, which keeps the
        /// default xsi and xsd namespace declarations off the root element.
        /// </summary>
        private string GetStringToSave<T>(T obj)
        {
            var ns = new XmlSerializerNamespaces();
            var serializer = new XmlSerializer(typeof(T));
            var settings = new XmlWriterSettings();
            string xml = "";
            settings.Indent = false;
            ns.Add("", "");
            using (StringWriter textWriter = new StringWriter())
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(textWriter, settings))
                {
                    serializer.Serialize(xmlWriter, obj, ns);
                    xml = textWriter.ToString();
                }
            }
            return xml;
        }
        /// <summary>
        /// Parses an XML string as T; malformed input throws, and the loaders turn that into their
        /// invalid-file error.
        /// </summary>
        private T LoadFromString<T>(string str)
        {
            using (TextReader reader = new StringReader(str))
                return (T)new XmlSerializer(typeof(T)).Deserialize(reader);
        }
    }
}
