/*
 * Holds the inputs for configuring a private key and a certificate: their names, the file
 * contents, the current certificate and a loading flag. Click handlers, a Submit action and a
 * Callback that receives a Result are also declared.
 */
using Caliburn.Micro;
using GarmeBex;
using GarmeBex.Entities;
using GarmeBex.Polling;
using System.Timers;

namespace DrareRio.ViewModel
{
    public class ConfigureKeysViewModel : Screen
    {
        public string PrivateKeyName { get; set; }
        public string CertificateFileName { get; set; }
        public string CurrentCertificate { get; set; }
        public string PrivateKey { get; set; }
        public string CertificateFile { get; set; }

        public bool IsLoading { get; set; }

        public void PrivateKeyClick()
        {
        }
        public void CertificateFileClick()
        {
        }
        public void Submit()
        {
        }
        public void Callback(Result result)
        {
        }
    }
}
