/*
 * Sends one synchronous `HttpWebRequest` and returns its status and body as a `WebServerResponse`.
 * Credentials go out up front in a Basic Authorization header. POST and PUT write the data as a
 * UTF-8 XML body. An error status with a response becomes `WebServerResponseException`, while
 * failures with no response are rethrown.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Globalization;

namespace ImportExportOSS.WebService
{
    static class HttpClientHelpers
    {
        private static string BasicAuthorizationHeaderValue(string url, ICredentials credentials)
        {
            var nc = credentials.GetCredential(new Uri(url), "Basic");
            // Colons in the user name become '-' because Basic auth splits user from password at
            // the first colon; user `a:b` with password `p` encodes `a-b:p`.
            byte[] bytes = System.Text.Encoding.ASCII.GetBytes(String.Format(CultureInfo.InvariantCulture, "{0}:{1}", nc.UserName.Replace(':', '-'), nc.Password));
            return "Basic " + Convert.ToBase64String(bytes);
        }

        internal static WebServerResponse GetHttpResponse(string method, string url, ICredentials credentials, string data, int responseTimeoutInSeconds)
        {
            ServicePointManager.ServerCertificateValidationCallback += alwaysAccept;

            try
            {
                var webReq = (HttpWebRequest)WebRequest.Create(url);
                webReq.Method = method;
                webReq.Accept = "application/xml";
                webReq.Credentials = credentials;
                // Setting the header directly sends credentials on the first request instead of
                // waiting for a 401 challenge.
                webReq.Headers.Add("Authorization", BasicAuthorizationHeaderValue(url, credentials));
                // Zero or negative falls back to 35000 ms; 10 seconds gives 10000 ms.
                webReq.Timeout = responseTimeoutInSeconds > 0 ? responseTimeoutInSeconds * 1000 : (15000 + 20000);
                webReq.AllowAutoRedirect = true;
                webReq.ContentLength = 0;

                // Only these two methods write a body, and `ContentLength` stays 0 otherwise. Data
                // passed with GET is not sent.
                if (method == "POST" || method == "PUT")
                {
                    if (string.IsNullOrEmpty(data))
                    {
                        data = string.Empty;
                    }

                    webReq.ContentType = "application/xml;charset=utf-8";
                    var byte1 = Encoding.UTF8.GetBytes(data);
                    // Uses the UTF-8 byte count, not the character count, so non-ASCII text still
                    // matches the declared length.
                    webReq.ContentLength = byte1.Length;

                    using (System.IO.Stream requestStream = webReq.GetRequestStream())
                    {
                        requestStream.Write(byte1, 0, byte1.Length);
                    }
                }

                using (var response = (HttpWebResponse)webReq.GetResponse())
                {
                    using (var reader = new StreamReader(response.GetResponseStream()))
                    {
                        var text = reader.ReadToEnd();
                        return new WebServerResponse(response.StatusCode, text);
                    }
                }
            }
            catch (WebException wex)
            {
                // `GetResponse` also throws `WebException` for error statuses, and those carry a
                // response whose body is rethrown as `WebServerResponseException`. Timeouts and
                // connection failures have none and are rethrown unchanged.
                var response = wex.Response as HttpWebResponse;
                if (response == null)
                {
                    throw;
                }
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    var text = reader.ReadToEnd();
                    throw new WebServerResponseException(response.StatusCode, text);
                }
            }
            finally
            {
                ServicePointManager.ServerCertificateValidationCallback -= alwaysAccept;
            }
        }

        private static bool alwaysAccept(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors sslPolicyErrors)
        {
            return true;
        }
    }
}
