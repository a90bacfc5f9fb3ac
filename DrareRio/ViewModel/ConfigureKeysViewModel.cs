/*
 * Lets a user pick a private key file and a certificate file, keeps each file's name and full
 * text, and sends both texts together in one HttpsConfig through GarmeBexHelper. Load fetches the
 * certificate currently in use, and it runs again after a successful Submit so the panel shows the
 * new one. IsLoading is true from Submit until Callback runs, which clears it whatever the result.
 */
using GarmeBex.Entities;
using Microsoft.Win32;
using System.IO;
using System.Windows;

namespace DrareRio.ViewModel
{
    /// <summary>
    /// The HTTPS private key and certificate of the box, shown in the network panel: both are
    /// read from PEM files and sent together by Submit.
    /// </summary>
    public class ConfigureKeysViewModel : Screen
    {
        public string PrivateKeyName { get; private set; }
        public string CertificateFileName { get; private set; }
        public string PrivateKey { get; private set; }
        public string CertificateFile { get; private set; }

        /// <summary>
        /// The certificate that the box serves now; read when the panel loads.
        /// </summary>
        public string CurrentCertificate { get; private set; }

        public bool IsLoading { get; private set; }

        public void Load()
        {
            GarmeBexHelper.GetHttpsConfig(config =>
            {
                // A null config sets CurrentCertificate to null.
                CurrentCertificate = config?.Certificate;
                NotifyOfPropertyChange(nameof(CurrentCertificate));
            });
        }

        public void PrivateKeyClick()
        {
            if (SelectFile(out string name, out string content))
            {
                PrivateKeyName = name;
                PrivateKey = content;
                // An empty property name raises change notification for every property, so both
                // the file name and content bindings refresh.
                NotifyOfPropertyChange(string.Empty);
            }
        }

        public void CertificateFileClick()
        {
            if (SelectFile(out string name, out string content))
            {
                CertificateFileName = name;
                CertificateFile = content;
                NotifyOfPropertyChange(string.Empty);
            }
        }

        public void Submit()
        {
            // Both texts are needed; a file that was read but is empty counts as not selected.
            if (string.IsNullOrEmpty(PrivateKey) || string.IsNullOrEmpty(CertificateFile))
            {
                MessageBox.Show(Properties.Resources.PleaseSelectFile);
                return;
            }

            IsLoading = true;
            NotifyOfPropertyChange(nameof(IsLoading));
            GarmeBexHelper.SetHttpsConfig(new HttpsConfig() { PrivateKey = PrivateKey, Certificate = CertificateFile }, Callback);
        }

        public void Callback(Result result)
        {
            IsLoading = false;
            NotifyOfPropertyChange(nameof(IsLoading));
            if (result != null && result.Success)
            {
                MessageBox.Show(Properties.Resources.PleaseReboot);
                // Reloads so CurrentCertificate shows what the box reports after the change.
                Load();
            }
            else
            {
                // With a null result the reason is formatted as empty text.
                MessageBox.Show(string.Format(Properties.Resources.ErrorWithMessage, result?.ErrorReason));
            }
        }

        private static bool SelectFile(out string name, out string content)
        {
            var dlg = new OpenFileDialog() { Filter = "PEM files|*.pem;*.crt;*.key|All Files|*.*" };
            bool selected = dlg.ShowDialog() == true;
            // On cancel both outputs are null and false is returned, so callers keep their earlier
            // selection.
            name = selected ? Path.GetFileName(dlg.FileName) : null;
            content = selected ? File.ReadAllText(dlg.FileName) : null;
            return selected;
        }
    }
}
