/*
 * Client for one configuration host. It fixes the endpoint and credentials at construction and
 * offers calls to get or put the configuration, get the action and put an action result. Every
 * call goes through `HttpClientHelpers.GetHttpResponse` with a ten-second timeout and returns
 * status plus body text. That helper's exceptions pass through unchanged.
 */
using System.Net.Http;
using System.Net;

namespace ImportExportOSS.WebService
{
    public class HostRequest
    {
        private EndPoint _endPoint;
        private ICredentials _creds;
        /// <summary>
        /// Seconds: the helper multiplies by 1000, so 10 gives a 10000 ms request timeout.
        /// </summary>
        private readonly int _defaultTimeOut = 10;

        public HostRequest(string host, ICredentials credentials)
        {
            // `EndPoint` defaults to https here and throws for a null or malformed host before any
            // request is made.
            _endPoint = new EndPoint(host);
            _creds = credentials;
        }

        private WebServerResponse GetRequest(string url, string data = null)
        {
            return HttpClientHelpers.GetHttpResponse("GET", url, _creds, data, _defaultTimeOut);
        }

        private WebServerResponse PostRequest(string url, string data)
        {
            return HttpClientHelpers.GetHttpResponse("POST", url, _creds, data, _defaultTimeOut);
        }

        private WebServerResponse PutRequest(string url, string data)
        {
            return HttpClientHelpers.GetHttpResponse("PUT", url, _creds, data, _defaultTimeOut);
        }

        public WebServerResponse GetConfiguration()
        {
            return GetRequest(_endPoint.GetUrlToConfiguration());
        }

        public WebServerResponse PutConfiguration(string data)
        {
            return PutRequest(_endPoint.GetUrlToConfiguration(), data);
        }

        public WebServerResponse GetAction()
        {
            return GetRequest(_endPoint.GetUrlToAction());
        }

        public WebServerResponse PutActionResult(string data)
        {
            return PutRequest(_endPoint.GetUrlToActionResult(), data);
        }

    }
}
