/*
 * Raw reply from HttpClientHelpers, holding the body text and HTTP status code, whose fields
 * DataProtocol moves into DataProtocolResponse.
 */
using System.Net;

namespace GarmeBex.Net
{
  internal class HttpServerResponse
  {
    public string What { get; set; }

    public HttpStatusCode StatusCode { get; set; }
  }
}
