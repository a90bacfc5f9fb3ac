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
                ServicePointManager.ServerCertificateValidationCallback +=
                   alwaysAccept;
            }
        }

        public static void SetWebSocketServerCertificateValidationCallback(WebSocket ws)
        {
            if (!IsSecure)
            {
                ws.SslConfiguration.ServerCertificateValidationCallback = alwaysAccept;
            }
        }
    }
}
