/*
 * Internal reply that DataProtocol fills with the body text and the HTTP status.
 */
using System.Net;

namespace GarmeBex.Net
{
  internal class DataProtocolResponse
  {
    public string What { get; set; }

    public WebExceptionStatus WebStatusCode { get; set; }

    public HttpStatusCode HttpStatusCode { get; set; }
  }
}
