/*
 * Signs exported XML files with an enveloped RSA signature and checks the signature of files
 * before import. Keys live in the device's OSS configuration reached through
 * ImportExportApiHelper, so SetConnectionInfo must have run first. Checking trusts the key
 * embedded in the signature only if it matches the stored host key or the user accepts it in a
 * dialog, after which that key is stored as the new host key. Signing creates and stores a key
 * pair when none is stored yet.
 */
using FendeLor;
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Linq;

namespace ImportExportOSS
{
    public class SignatureHelper
    {
        /// <summary>
        /// Returns true only for a file whose signature verifies and whose key is known or
        /// accepted; every exception, including a declined key or a null configuration, is logged
        /// and becomes false.
        /// </summary>
        public static bool CheckSignature(string filename)
        {
            try
            {
                var xmlDoc = new XmlDocument();
                xmlDoc.PreserveWhitespace = false;
                // With no resolver, loading fetches no external DTDs or entities.
                xmlDoc.XmlResolver = null;
                xmlDoc.Load(filename);
                string publicKeyString = ImportExportApiHelper.GetOSSConfiguration().HostPublicKey;
                if (string.IsNullOrEmpty(publicKeyString))
                {
                    // With no stored host key, any signature that verifies goes on to the trust
                    // dialog.
                    return VerifyXml(xmlDoc, null);
                }
                using RSACryptoServiceProvider RSAalg = new();
                RSAalg.FromXmlString(publicKeyString);
                return VerifyXml(xmlDoc, RSAalg);
            }
            catch (Exception ex)
            {
                Seal.Logging.Logger.Error("Error, signature invalid: " + ex?.ToString());
                return false;
            }
        }

        /// <summary>
        /// Throws CryptographicException when the document has zero or several Signature elements
        /// or the user declines the key, and returns false when the signature does not match its
        /// embedded key.
        /// </summary>
        private static bool VerifyXml(XmlDocument xmlDoc, RSA publicKey)
        {
            if (xmlDoc == null)
            {
                throw new ArgumentException("xmlDoc");
            }

            SignedXml signedXml = new(xmlDoc);
            XmlNodeList nodeList = xmlDoc.GetElementsByTagName("Signature");

            //Check number of signatures
            if (nodeList.Count <= 0)
            {
                throw new CryptographicException("Verification failed: No Signature was found in the document.");
            }

            if (nodeList.Count >= 2)
            {
                throw new CryptographicException("Verification failed: More that one signature was found for the document.");
            }

            signedXml.LoadXml((XmlElement)nodeList[0]);

            // Verifies against the key carried in the signature's KeyInfo, which SignXml writes,
            // and returns that key; this alone only proves the document matches the key inside it.
            bool clesVerified = signedXml.CheckSignatureReturningKey(out AsymmetricAlgorithm rsa);
            if (!clesVerified)
            {
                return false;
            }

            var clientParams = ((RSA)rsa).ExportParameters(false);

            if (publicKey != null)
            {
                // If client has knwoledge about key -> there is no need to ask for validating this key
                var remoteParams = publicKey.ExportParameters(false);

                // The key is trusted when modulus and exponent match the stored host key byte for
                // byte.
                if (clientParams.Modulus.SequenceEqual(remoteParams.Modulus) && clientParams.Exponent.SequenceEqual(remoteParams.Exponent))
                {
                    return clesVerified;
                }
            }

            // Client could not verify keys -> ask for validation (WinForms' message box, as in
            // OSSImportExportFromXML: Mono has no WPF, and a method that names it cannot run there)
            if (MessageBox.Show(
                $"Do want to trust this key :\n\nModulus: {XElement.Parse(rsa.ToXmlString(false)).Element("Modulus").Value}\n\nExponant: {XElement.Parse(rsa.ToXmlString(false)).Element("Exponent").Value}",
                "OSS", MessageBoxButtons.YesNo) == DialogResult.No)
            {
                throw new CryptographicException("Verification failed: Invalid signature");
            }

            // Client validated keys -> Save those keys as valid Host Key in DBs
            ImportExportApiHelper.SaveHostPublicKey(rsa.ToXmlString(false));
            // Once saved, later files signed with the same key pass without a prompt.
            return clesVerified;
        }

        /// <summary>
        /// Rewrites the file in place with a signature appended; errors are written to the console
        /// and rethrown to the caller.
        /// </summary>
        public static void SignedFile(string filename)
        {
            try
            {
                string privateKeyString = ImportExportApiHelper.GetOSSConfiguration().PrivateKey;

                if (string.IsNullOrEmpty(privateKeyString))
                {
                    var rsaKey = new RSACryptoServiceProvider();
                    // A new key pair is stored as the tool's keys; if storing fails the user is
                    // told, but this run still signs with the new private key, which then is not
                    // stored.
                    var result = ImportExportApiHelper.SaveConfiguratoinToolKeys(rsaKey.ToXmlString(false), rsaKey.ToXmlString(true));
                    if (result == null || !result.Success)
                    {
                        MessageBox.Show($"Error private key: {result?.ErrorReason}");
                    }
                    privateKeyString = rsaKey.ToXmlString(true);
                }

                // Load the XML document from the file.
                var xmlDoc = new XmlDocument();
                xmlDoc.PreserveWhitespace = false;
                xmlDoc.XmlResolver = null;
                xmlDoc.Load(filename);

                // Sign the XML document
                using (RSACryptoServiceProvider key = new())
                {
                    key.FromXmlString(privateKeyString);
                    SignXml(xmlDoc, key);
                }

                // Output is indented and has no XML declaration; FileMode.Create truncates the
                // original file before writing.
                var settings = new XmlWriterSettings();
                settings.OmitXmlDeclaration = true;
                settings.Indent = true;

                using FileStream fs = new(filename, FileMode.Create);
                using var writer = XmlWriter.Create(fs, settings);
                xmlDoc.Save(writer);
            }
            catch (Exception e)
            {
                // The digital signature could not be created.
                Console.WriteLine(e.Message);
                throw;
            }
        }

        /// <summary>
        /// Signs the whole document (empty reference URI) with RSA-SHA1 and a SHA-1 digest; the
        /// enveloped transform leaves the Signature element out of the digest, so it can be
        /// appended inside the signed root.
        /// </summary>
        private static void SignXml(XmlDocument xmlDoc, RSA rsaKey)
        {
            // Check arguments.
            if (xmlDoc == null)
            {
                throw new ArgumentException("xmlDoc");
            }

            if (rsaKey == null)
            {
                throw new ArgumentException("rsaKey");
            }

            SignedXml signedXml = new(xmlDoc)
            {
                SigningKey = rsaKey,
                SignedInfo =
                {
                    SignatureMethod = SignedXml.XmlDsigRSASHA1Url
                }
            };
            KeyInfo keyInfo = new();
            // Embedding the public key lets VerifyXml recover it with CheckSignatureReturningKey
            // and compare it to the stored host key.
            keyInfo.AddClause(new RSAKeyValue(rsaKey));
            signedXml.KeyInfo = keyInfo;

            // Create a reference to be signed.
            Reference reference = new()
            {
                Uri = "",
                DigestMethod = SignedXml.XmlDsigSHA1Url
            };

            // Add an enveloped transformation to the reference.
            var env = new XmlDsigEnvelopedSignatureTransform();
            reference.AddTransform(env);

            // Add the reference to the SignedXml object.
            signedXml.AddReference(reference);

            // Compute the signature.
            signedXml.ComputeSignature();

            // Get the XML representation of the signature and save
            // it to an XmlElement object.
            var xmlDigitalSignature = signedXml.GetXml();

            // Append the element to the XML document.
            xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, true));
        }
    }
}
