/*
 * Sends JSON requests to the box over HTTP and turns the replies into typed objects. Get,
 * GetOrDefault, Set and Del pick a verb and call GetSoltedorBoxResponse, then DeserializeObject.
 * GetSoltedorBoxResponse raises Progress before the call and again after it, and answers "{}" for
 * non-GET verbs in read-only mode without sending. Failures carry any Result parsed from the error
 * body. ResponseTimeout is passed to HttpClientHelpers on each call.
 */
using GarmeBex.Entities;
using GarmeBex.Net;
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net;

namespace GarmeBex.Net
{
  /// <summary>
  /// Wraps each HTTP call with progress events, a read-only guard and the mapping of failures to
  /// SoltedorBoxRequestException with a RequestError kind.
  /// </summary>
  internal class DataProtocol
  {
    /// <summary>
    /// When true, every verb other than GET is answered locally. Set and Del then deserialize "{}"
    /// into T instead of a real reply.
    /// </summary>
    internal bool IsReadOnly { get; set; }

    /// <summary>
    /// Raised with a null sender. Handlers receive the request record, a message text and the
    /// elapsed time.
    /// </summary>
    internal event EventHandler<RequestProgressEventArgs> Progress;

    /// <summary>
    /// Response Timeout
    /// </summary>
    internal int ResponseTimeout { get; set; }

    /// <summary>
    /// Overload for bodyless requests: GET, DELETE and POST without data pass null as the body.
    /// </summary>
    private DataProtocolResponse GetSoltedorBoxResponse(string method, string url, ICredentials credentials)
    {
      return this.GetSoltedorBoxResponse(method, url, credentials, null);
    }

    private DataProtocolResponse GetSoltedorBoxResponse(string method, string url,
      ICredentials credentials, string data)
    {
      // The stopwatch supplies the elapsed time for both progress events. The Guid lets a handler
      // match a response event to its submit event.
      var stopwatch = Stopwatch.StartNew();
      var requestGuid = Guid.NewGuid();

      // Raised before the read-only check, so writes skipped in read-only mode still show up in
      // progress.
      this.RaiseProgress(new RequestSubmit
      {
        Guid = requestGuid,
        Date = DateTime.Now,
        Verb = method,
        Route = url,
        Data = data
      }, FormatMessage(method, url, data), stopwatch.Elapsed);

      // The verb is upper-cased first, so "get" counts as GET and "post" is blocked in read-only
      // mode.
      if (this.IsReadOnly && string.CompareOrdinal(method.ToUpperInvariant(), "GET") != 0)
      {
        // Fakes a 200 reply with an empty JSON object, so callers parse it like a real answer.
        return new DataProtocolResponse { What = "{}", HttpStatusCode = HttpStatusCode.OK };
      }

      try
      {
        // Blocks until the reply arrives or ResponseTimeout expires. Non-success statuses arrive
        // here as a WebException.
        var httpServerResponse = HttpClientHelpers.GetHttpResponse(method, url, credentials, data, this.ResponseTimeout);
        this.RaiseProgress(new RequestResponse
        {
          Guid = requestGuid,
          Code = httpServerResponse.StatusCode,
          Data = httpServerResponse.What
        }, httpServerResponse.What, stopwatch.Elapsed);

        // WebStatusCode is left at its default; only the body and the HTTP status are carried
        // over.
        return new DataProtocolResponse
        {
          What = httpServerResponse.What,
          HttpStatusCode = httpServerResponse.StatusCode
        };
      }
      catch (WebException webException)
      {
        // Null when no HTTP reply arrived, as with a refused connection or a timeout before any
        // response.
        var httpWebResponse = webException.Response as HttpWebResponse;
        // Stays -1 in the exception message when there is no HTTP status to report.
        var httpStatusCode = -1;

        // Only 404, 401, 408 and 400 get their own kind; for example, a 500 stays Generic.
        // NotFound is what GetOrDefault turns into a default value.
        RequestError requestError = RequestError.Generic;
        if (httpWebResponse != null)
        {
          httpStatusCode = (int)httpWebResponse.StatusCode;
          if (httpWebResponse.StatusCode == HttpStatusCode.NotFound)
          {
            requestError = RequestError.NotFound;
          }
          else if (httpWebResponse.StatusCode == HttpStatusCode.Unauthorized)
          {
            requestError = RequestError.Unauthorized;
          }
          else if (httpWebResponse.StatusCode == HttpStatusCode.RequestTimeout)
          {
            requestError = RequestError.Timeout;
          }
          else if (httpWebResponse.StatusCode == HttpStatusCode.BadRequest)
          {
            requestError = RequestError.BadRequest;
          }
        }
        else if (webException.Status == WebExceptionStatus.ConnectFailure)
        {
          requestError = RequestError.ConnectFailure;
        }
        else if (webException.Status == WebExceptionStatus.Timeout)
        {
          requestError = RequestError.Timeout;
        }

        Entities.Result result = null;
        string responseContent = "";

        // The error body is read and parsed as a Result, so callers can see the box's own failure
        // reason.
        if (webException.Response != null)
        {
          responseContent = new StreamReader(webException.Response.GetResponseStream()).ReadToEnd();
          result = JsonConvert.DeserializeObject<Entities.Result>(responseContent);
        }
        else
        {
          // Without a reply body, a failed Result is built from the exception text instead.
          result = new Entities.Result { Success = false, ErrorReason = webException.Message };
        }

        // The response event is raised only when an HTTP status exists. Its message is empty, and
        // the body goes in Data.
        if (httpWebResponse != null)
        {
          this.RaiseProgress(new RequestResponse
          {
            Guid = requestGuid,
            Code = httpWebResponse.StatusCode,
            Data = responseContent
          }, string.Empty, stopwatch.Elapsed);
        }

        // The message reads, for example, "ProtocolError: http request failed with code 404 at url
        // GET" followed by the url. Error and Result are set on the exception for callers to
        // branch on.
        throw new SoltedorBoxRequestException(string.Format(CultureInfo.CurrentCulture, "{0}: http request failed with code {1} at url {2} {3}",
          webException.Status, httpStatusCode, method, url), webException)
        { Error = requestError, Result = result };
      }
    }

    /// <summary>
    /// Wraps JSON parse failures in SoltedorBoxRequestException so callers catch one exception type.
    /// </summary>
    private T DeserializeObject<T>(string what)
    {
      // An empty JSON array returns default(T), which is null for reference types, so a list type
      // gets null rather than an empty list. Only JsonException is wrapped; other exceptions pass
      // through unchanged.
      T returnValue;
      try
      {
        if (what == "[]")
        {
          return default(T);
        }
        returnValue = JsonConvert.DeserializeObject<T>(what);
      }
      catch (JsonException jsonException)
      {
        // The message holds the target type and the raw reply text.
        throw new SoltedorBoxRequestException(string.Format(CultureInfo.CurrentCulture,
          "Expected a {0} JSON object, got {1}", typeof(T), what),
          jsonException);
      }
      return returnValue;
    }

    /// <summary>
    /// Sends a GET and parses the reply body as T.
    /// </summary>
    internal T Get<T>(string url, ICredentials credentials)
    {
      var dataProtocolResponse = this.GetSoltedorBoxResponse("GET", url, credentials);
      return this.DeserializeObject<T>(dataProtocolResponse.What);
    }

    /// <summary>
    /// Only NotFound is swallowed and returns default(T). Any other error, such as Unauthorized or
    /// Timeout, is rethrown with its original stack.
    /// </summary>
    internal T GetOrDefault<T>(string url, ICredentials credentials)
    {
      try
      {
        return this.Get<T>(url, credentials);
      }
      catch (SoltedorBoxRequestException pelreRenRequestException)
      {
        if (pelreRenRequestException.Error == RequestError.NotFound)
        {
          return default(T);
        }
        throw;
      }
    }

    /// <summary>
    /// With ignoreDefault true, members equal to their type default are left out of the body. For
    /// example, a MultiUserConfig with WeekSchedule 0 sends no week-schedule key, and a null string
    /// is dropped too. With false, zeros, false values and nulls are all sent explicitly.
    /// </summary>
    internal T Set<Data, T>(string url, ICredentials credentials, Data data, bool ignoreDefault = true)
    {
      var dataJson = string.Empty;

      if (ignoreDefault)
      {
        dataJson = JsonConvert.SerializeObject(data, Newtonsoft.Json.Formatting.None, new JsonSerializerSettings
        {
          DefaultValueHandling = DefaultValueHandling.Ignore
        });
      }
      else
      {
        dataJson = JsonConvert.SerializeObject(data, Newtonsoft.Json.Formatting.None, new JsonSerializerSettings
        {
          DefaultValueHandling = DefaultValueHandling.Include
        });
      }

      // The body goes as a POST, and the reply is parsed as T.
      var dataProtocolResponse = this.GetSoltedorBoxResponse("POST", url, credentials, dataJson);
      return this.DeserializeObject<T>(dataProtocolResponse.What);
    }

    /// <summary>
    /// POST without data; HttpClientHelpers sends "{}" as the body when the data is null or empty.
    /// </summary>
    internal T Set<T>(string url, ICredentials credentials)
    {
      var dataProtocolResponse = this.GetSoltedorBoxResponse("POST", url, credentials);
      return this.DeserializeObject<T>(dataProtocolResponse.What);
    }

    /// <summary>
    /// DELETE with no body, with the reply parsed as T.
    /// </summary>
    internal T Del<T>(string url, ICredentials credentials)
    {
      var dataProtocolResponse = this.GetSoltedorBoxResponse("DELETE", url, credentials);
      return this.DeserializeObject<T>(dataProtocolResponse.What);
    }

    /// <summary>
    /// Spaces separate the parts. With null data, "GET" and a url give "GET " plus the url and one
    /// trailing space.
    /// </summary>
    private static string FormatMessage(string method, string url, string data)
    {
      return string.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", method, url, data);
    }

    /// <summary>
    /// The null check avoids invoking an event that has no subscribers.
    /// </summary>
    private void RaiseProgress(IRequest request, string message, TimeSpan elapsed)
    {
      if (this.Progress != null)
      {
        this.Progress(null, new RequestProgressEventArgs(request, message, elapsed));
      }
    }
  }
}
