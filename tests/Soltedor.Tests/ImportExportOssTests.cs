/*
 * Tests the OSS XML and web-service import and export against a running box reached through
 * BoxFixture. OssFiles subclasses the XML importer so that loads read from Input and saves write
 * to Output, and the tests set those paths before calling Import, SaveImportResult,
 * ExportFullConfiguration or CheckSystemConfiguration. Each test first clears the box's OSS doors
 * with DeleteAllOssDoor. It then seeds doors, device configuration or keys through
 * SoltedorBoxRequest, runs one operation, and checks both the returned result and what the box
 * holds afterwards. The import test signs its input with a newly generated RSA key whose public
 * half is stored on the box, and verifies the written result with the box's own public key.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;
using GarmeBex;
using GarmeBex.Entities;
using ImportExportOSS;
using ImportExportOSS.Entities;
using Xunit;

namespace Soltedor.Tests
{
    /// <summary>The XML import/export with file paths given where the app opens its file dialogs.</summary>
    class OssFiles : OSSImportExportFromXML
    {
        /// <summary>
        /// Input is read by both load methods and Output is written by every save, so both must be
        /// set before the base class calls them. The export test reuses Output as Input so that the
        /// check reads the file just exported.
        /// </summary>
        public string Input, Output;

        /// <summary>
        /// Uses the same host and admin account as the test class's SoltedorBoxRequest, so changes
        /// made through either one are seen by the other.
        /// </summary>
        public OssFiles() : base(BoxFixture.Host, BoxFixture.Admin)
        {
        }

        public override IConfiguration LoadConfiguration()
        {
            // The file is deserialized and its door operations prepared before the signature is
            // checked. When SignatureHelper.CheckSignature rejects Input, null is returned in
            // place of the loaded configuration.
            var config = LoadFromFile<Configuration>(Input);
            config.LoadDoorOperation();
            return SignatureHelper.CheckSignature(Input) ? config : null;
        }

        public override IFullConfiguration LoadFullConfiguration() => LoadFromFile<FullConfigurationXML>(Input);

        public override bool? SaveConfigurationResult(IResult result)
        {
            // The cast expects the importer to hand over a ConfigurationResult. The file is
            // written completely before SignedFile is called on it, and the import test verifies
            // that signature afterwards.
            Save((ConfigurationResult)result);
            SignatureHelper.SignedFile(Output);
            return true;
        }

        public override bool SaveFullConfiguration(IFullConfiguration config)
        {
            // Unlike the import result, the full configuration is written without a signature.
            Save((FullConfigurationXML)config);
            return true;
        }

        void Save<T>(T value)
        {
            // File.Create truncates an existing Output, so each save replaces the previous file.
            // The serializer is built for the static type T, which is why the callers cast to the
            // concrete class first.
            using (var stream = File.Create(Output)) new XmlSerializer(typeof(T)).Serialize(stream, value);
        }
    }

    /// <summary>
    /// Tests in the "box" collection run one after another, which matters because they all delete
    /// and rewrite the doors of the same box.
    /// </summary>
    [Collection("box")]
    public class ImportExportOssTests
    {
        readonly BoxFixture fixture;
        readonly SoltedorBoxRequest box = new SoltedorBoxRequest(BoxFixture.Host, BoxFixture.Admin);

        public ImportExportOssTests(BoxFixture fixture)
        {
            this.fixture = fixture;
        }

        /// <summary>
        /// The GUID in "N" format gives 32 hex digits, so every call names a different file in the
        /// current directory and input and output never collide.
        /// </summary>
        static string TempFile() => Path.GetFullPath("oss-" + Guid.NewGuid().ToString("N") + ".xml");

        /// <summary>Signs the document as the OSS host does: enveloped, with the key's value in it.</summary>
        static void WriteSigned(string path, string xml, RSA key)
        {
            // Whitespace is not preserved on load, the same setting the test uses when it loads
            // the result file for verification.
            var doc = new XmlDocument { PreserveWhitespace = false };
            doc.LoadXml(xml);
            var signed = new SignedXml(doc) { SigningKey = key };
            // An empty URI references the whole document. The enveloped transform leaves the
            // Signature element out of the digest, so appending it to the root afterwards does not
            // break the signature.
            var reference = new Reference("");
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            signed.AddReference(reference);
            signed.KeyInfo = new KeyInfo();
            // The RSAKeyValue clause embeds the public modulus and exponent in KeyInfo, so the
            // document carries the key it was signed with.
            signed.KeyInfo.AddClause(new RSAKeyValue(key));
            signed.ComputeSignature();
            doc.DocumentElement.AppendChild(doc.ImportNode(signed.GetXml(), true));
            doc.Save(path);
        }

        /// <summary>
        /// Builds the inner elements of a door at site 1 with unlock time 6 and door group 1. The
        /// ManufacturerData block appears only when a serial is given: Door(7, "Store B") has none,
        /// while Door(5, "Main", device) carries the serial the import uses to link the door to
        /// that device.
        /// </summary>
        static string Door(int id, string name, string serial = null) =>
            $"<DoorId>{id}</DoorId><Name>{name}</Name><SiteId>1</SiteId><DefaultUnlockTime>6</DefaultUnlockTime>" +
            (serial == null ? "" : $"<ManufacturerData><ManufacturerId>10</ManufacturerId><ManufacturerName>X</ManufacturerName><Serial>{serial}</Serial></ManufacturerData>") +
            "<DoorGroupIds><DoorGroupId>1</DoorGroupId></DoorGroupIds>";

        [Fact]
        public void XmlImport_AppliesASignedFileAndWritesASignedResult()
        {
            box.DeleteAllOssDoor();
            // Door 1.6 exists so that the DoorRemove action has something to delete, and door 1.7
            // so that DoorChange can rename it.
            box.SetOSSDoor(new OSSDoor { SiteId = "1", DoorId = "6", Name = "Old" });
            box.SetOSSDoor(new OSSDoor { SiteId = "1", DoorId = "7", Name = "Store" });
            const string device = "0C0000000005";
            var deviceConfig = box.GetDeviceConfiguration(device);
            // The device's OpenDelay is set to 9 so the test can show later that linking door 1.5
            // does not overwrite it with the door's unlock time of 6.
            deviceConfig.OpenDelay = 9;
            box.SetDeviceConfiguration(device, deviceConfig);

            using (var host = new RSACryptoServiceProvider(1024))
            {
                var ossConfig = box.GetOSSConfiguration();
                // Only the public half of the host key goes to the box, written with
                // ToXmlString(false).
                ossConfig.HostPublicKey = host.ToXmlString(false);
                box.SetOSSConfiguration(ossConfig);
                var oss = new OssFiles { Input = TempFile(), Output = TempFile() };
                // Five actions with distinct ActionIds: a valid add, an add whose serial matches
                // no coupled device, an add without a Door element, a rename of door 7, and the
                // removal of door 6. The assertions below look up each outcome by its ActionId.
                WriteSigned(oss.Input, "<Configuration xmlns=\"http://oss-so.com\"><ConfigName>site-A</ConfigName>" +
                    "<Timestamp>2024-01-02T03:04:05</Timestamp><Version>Version 2.0</Version>" +
                    $"<DoorAdd><ActionId>1</ActionId><Door>{Door(5, "Main", device)}</Door></DoorAdd>" +
                    $"<DoorAdd><ActionId>2</ActionId><Door>{Door(8, "Side", "UNKNOWN")}</Door></DoorAdd>" +
                    "<DoorAdd><ActionId>3</ActionId></DoorAdd>" +
                    $"<DoorChange><ActionId>4</ActionId><NewDoor>{Door(7, "Store B")}</NewDoor></DoorChange>" +
                    "<DoorRemove><ActionId>5</ActionId><Door><DoorId>6</DoorId><SiteId>1</SiteId></Door></DoorRemove></Configuration>", host);

                var result = oss.Import();
                Assert.True(result.Result, result.ResultMessage);
                // Status and message are joined with a space, so a successful action with an empty
                // message reads "SUCCESS " with a trailing space.
                var status = result.Config.Operations.ToDictionary(o => o.ActionId, o => o.Status + " " + o.GeneralMsgToDisplay);
                Assert.Equal("SUCCESS ", status["1"]);
                Assert.Equal("ERROR Serial [UNKNOWN] doesn't match any coupled device", status["2"]);
                Assert.Equal("ERROR <Door> Not implemented", status["3"]);
                Assert.Equal("SUCCESS ", status["4"]);
                Assert.Equal("SUCCESS ", status["5"]);

                // Doors on the box are addressed as site and door id joined by a dot, so site 1
                // door 5 is "1.5". DefaultOpenDelay takes the door's DefaultUnlockTime of 6.
                Assert.Equal("Main", box.GetOSSDoor("1.5").Name);
                Assert.Equal("6", box.GetOSSDoor("1.5").DefaultOpenDelay);
                Assert.Equal(new[] { "1" }, box.GetOSSDoor("1.5").DoorGroups);
                Assert.Equal("Store B", box.GetOSSDoor("1.7").Name);
                Assert.Null(box.GetOSSDoor("1.6"));
                // Linking the door leaves the device's own delays alone.
                var linked = box.GetDeviceConfiguration(device);
                Assert.Equal("1.5", linked.OSSConfig);
                Assert.Equal(9, linked.OpenDelay);
                Assert.Equal(device, box.GetOSSDoor("1.5").DeviceId);

                Assert.True(oss.SaveImportResult(result));
                var doc = new XmlDocument { PreserveWhitespace = false };
                doc.Load(oss.Output);
                // The signature in Output is checked with the box's own PublicKey from its OSS
                // configuration, not with the host key that signed the input.
                var signed = new SignedXml(doc);
                signed.LoadXml((XmlElement)doc.GetElementsByTagName("Signature")[0]);
                using (var boxKey = new RSACryptoServiceProvider())
                {
                    boxKey.FromXmlString(box.GetOSSConfiguration().PublicKey);
                    Assert.True(signed.CheckSignature(boxKey));
                }
                XNamespace so = "http://oss-so.com";
                // Only DoorResult elements that have an Error child are kept, and the assertion
                // expects exactly actions 2 and 3 in document order.
                var errors = XDocument.Load(oss.Output).Root.Elements(so + "DoorResult").Where(r => r.Element(so + "Error") != null);
                Assert.Equal(new[] { "2", "3" }, errors.Select(r => (string)r.Element(so + "ActionId")));
            }
        }

        [Fact]
        public void XmlExport_AndCheckAgainstTheBox()
        {
            box.DeleteAllOssDoor();
            var oss = new OssFiles { Output = TempFile() };
            // A box with no doors exports an empty configuration, which checks as valid.
            Assert.True(oss.ExportFullConfiguration());
            // With Input pointing at the exported file, CheckSystemConfiguration compares that
            // file with the box.
            oss.Input = oss.Output;
            Assert.Equal("The system configuration is valid.", oss.CheckSystemConfiguration());

            box.SetOSSDoor(new OSSDoor { SiteId = "2", DoorId = "4", Name = "Hall", DoorGroups = new[] { "3" } });
            // Linking device 0C0000000002 to door "2.4" makes the export carry that serial as
            // ManufacturerData, with product data "B-" followed by the serial.
            box.SetDeviceConfiguration("0C0000000002", new DeviceConfiguration { OSSConfig = "2.4" });
            Assert.True(oss.ExportFullConfiguration());
            var full = oss.LoadFromFile<FullConfigurationXML>(oss.Output);
            var door = full.Doors.Door.Single();
            Assert.Equal("Hall", door.Name);
            Assert.Equal("0C0000000002", door.ManufacturerData.Serial);
            Assert.Equal("B-0C0000000002", door.ManufacturerData.ManufacturerProductData);
            Assert.Equal(3, full.DoorGroups.DoorGroup.Single().Id);
            Assert.Equal(2, full.Sites.Site.Single().Id);
            Assert.Equal("The system configuration is valid.", oss.CheckSystemConfiguration());

            box.DeleteAllOssDoor();
            // The file still names site 2, door group 2.3 and door 4, none of which exist once the
            // doors are deleted. Each is reported on its own line ending in "\n", and the group is
            // named by site and group id joined by a dot.
            Assert.Equal("Invalid SiteId: 2\nInvalid DoorGroup: 2.3\nInvalid door: 4\n", oss.CheckSystemConfiguration());
        }

        [Fact]
        public void WebService_ImportAcknowledgesActionsAndExportsTheConfiguration()
        {
            box.DeleteAllOssDoor();
            // The test writes pending actions to action.xml in the fixture's OssFolder. The
            // web-service side reads them from there and later writes configuration.xml into the
            // same folder.
            string actions = Path.Combine(fixture.OssFolder, "action.xml");
            // Action 11 adds door 7 at site 4 in group 2, with the group ids wrapped in int
            // elements. Action 12 removes door 8, which does not exist on the box.
            File.WriteAllText(actions, "<Actions><DoorAdd><ActionId>11</ActionId><Door><DoorId>7</DoorId><Name>Gate</Name><SiteId>4</SiteId><DoorGroupIds><int>2</int></DoorGroupIds></Door></DoorAdd>" +
                "<DoorRemove><ActionId>12</ActionId><OldDoor><DoorId>8</DoorId><SiteId>4</SiteId></OldDoor></DoorRemove></Actions>");
            var oss = new OSSImportExportFromWebService(BoxFixture.Host, BoxFixture.Admin, BoxFixture.Host, BoxFixture.Admin);

            var result = oss.Import();
            Assert.True(result.Result, result.ResultMessage);
            Assert.Equal(new[] { "2" }, box.GetOSSDoor("4.7").DoorGroups);
            Assert.Equal("ERROR Door doesn't exist", string.Join("", result.Config.Operations.Where(o => o.ActionId == "12").Select(o => o.Status + " " + o.GeneralMsgToDisplay)));

            // The results go to /action-result, which takes the processed action off the list.
            Assert.True(oss.SaveImportResult(result));
            // After the results are posted, only the failed action 12 is still listed.
            Assert.Equal(new[] { "12" }, XDocument.Load(actions).Root.Elements().Select(a => (string)a.Element("ActionId")));
            // Saving the import result does not export; configuration.xml appears only after
            // ExportFullConfiguration.
            Assert.False(File.Exists(Path.Combine(fixture.OssFolder, "configuration.xml")));

            Assert.True(oss.ExportFullConfiguration());
            var exported = XDocument.Load(Path.Combine(fixture.OssFolder, "configuration.xml"));
            Assert.Equal("7", (string)exported.Root.Element("Doors").Element("Door").Element("DoorId"));
            Assert.Equal("The system configuration is valid.", oss.CheckSystemConfiguration());
        }
    }
}
