using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using WebSocketSharp;

namespace GarmeBex.Net
{
    public static class CerticateValidationPolicyConfigurator
    {
        private static readonly RemoteCertificateValidationCallback alwaysAccept = (sender, certificate, chain, sslPolicyErrors) => true;

        public static bool IsSecure
        {
            get;
            set;
        }

        public static void SetServerCertificateValidationCallback()
        {
            if (!IsSecure)
            {
                // Removed first, so that the callback stands once however many requests are sent.
                ServicePointManager.ServerCertificateValidationCallback -= alwaysAccept;
                ServicePointManager.ServerCertificateValidationCallback +=
                   alwaysAccept;
            }
        }

        public static void SetWebSocketServerCertificateValidationCallback(WebSocket ws)
        {
            // A ws:// socket has no SSL configuration to set.
            if (!IsSecure && ws.IsSecure)
            {
                ws.SslConfiguration.ServerCertificateValidationCallback = alwaysAccept;
            }
        }
    }
}
