/*
 * Performs one blocking HTTP request with Basic authentication and a JSON Accept header. On POST
 * it sends a UTF-8 JSON body. It returns the body text with the status code. Error statuses
 * surface as a WebException from GetResponse, which DataProtocol maps to its own exception.
 */
using System;
using System.IO;
using System.Net;
using System.Text;

namespace GarmeBex.Net
{
  internal static class HttpClientHelpers
  {
    /// <summary>
    /// Colons in the user name become '-', because the Basic format splits user from password at
    /// the first colon. For example, user "a:b" with password "pw" is encoded as "a-b:pw". ASCII
    /// encoding turns any non-ASCII character into '?'.
    /// </summary>
    private static string BasicAuthorizationHeaderValue(string url, ICredentials credentials)
    {
      var networkCredential = credentials.GetCredential(new Uri(url), "Basic");
      var authString = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}:{1}",
        networkCredential.UserName.Replace(':', '-'), networkCredential.Password);
      var authBytes = Encoding.ASCII.GetBytes(authString);
      return "Basic " + Convert.ToBase64String(authBytes);
    }

    internal static HttpServerResponse GetHttpResponse(string method, string url, ICredentials credentials, string data, int responseTimeoutInSeconds)
    {
      // Called before each request object is created.
      CerticateValidationPolicyConfigurator.SetServerCertificateValidationCallback();
      HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(url);

      request.Method = method;
      request.Accept = "application/json";
      var auth = BasicAuthorizationHeaderValue(url, credentials);
      request.Headers.Add("Authorization", auth);
      // Converts seconds to milliseconds. For example, 10 becomes 10000, while 0 or a negative
      // value falls back to 35000 ms.
      request.Timeout = responseTimeoutInSeconds > 0 ? responseTimeoutInSeconds * 1000 : 35000;
      request.AllowAutoRedirect = true;
      // Zero for bodyless verbs; the POST branch below overwrites it with the real length.
      request.ContentLength = 0;
      // The comparison is case-sensitive; DataProtocol passes the verb in upper case.
      if (method == "POST")
      {
        if (String.IsNullOrEmpty(data))
        {
          // An empty POST still carries a valid JSON object.
          data = "{}";
        }

        request.ContentType = "application/json;charset=utf-8";
        byte[] send = Encoding.UTF8.GetBytes(data);
        // Uses the byte count, not the character count. For example, "é" adds 2 bytes in UTF-8.
        request.ContentLength = send.Length;

        using (Stream send_stream = request.GetRequestStream())
        {
          send_stream.Write(send, 0, send.Length);
        }
      }

      // GetResponse throws a WebException for 4xx and 5xx statuses, so only successful replies
      // reach the return below.
      using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
      {
        // Reads the whole body as text; the StreamReader defaults to UTF-8 unless a byte order
        // mark says otherwise.
        using (StreamReader responseReader = new StreamReader(response.GetResponseStream()))
        {
          var source = responseReader.ReadToEnd();
          return new HttpServerResponse { What = source, StatusCode = response.StatusCode };
        }
      }
    }
  }
}
