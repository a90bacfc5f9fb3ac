/*
 * Carriers for web server replies. `WebServerResponse` holds the status code and body text of a
 * completed request. `WebServerResponseException` carries the same pair when the server answered
 * with an error status.
 */
using System;
using System.Net;

namespace ImportExportOSS.WebService
{
    public class WebServerResponse
    {
        public WebServerResponse(HttpStatusCode returnCode, string response)
        {
            this.ReturnCode = returnCode;
            this.Response = response;
        }

        public HttpStatusCode ReturnCode { get; set; }
        public string Response { get; set; }
    }

    public class WebServerResponseException : Exception
    {
        public WebServerResponseException(HttpStatusCode errorCode, string what)
        {
            this.ErrorCode = errorCode;
            this.What = what;
        }

        public HttpStatusCode ErrorCode { get; set; }
        public string What { get; set; }
    }
}
