/*
 * Describes requests and responses for progress reports: IRequest holds a Guid and data, and each
 * subclass fixes Type to Submit or Response, adding date, verb and route or a status code.
 */
using System;
using System.Net;
using GarmeBex.Entities;

namespace GarmeBex
{
    public class IRequest
    {
        public virtual RequestStep Type { get; }
        public Guid Guid {get;set;}
        public string Data { get; set; }
    }

    public class RequestSubmit : IRequest
    {
        public override RequestStep Type => RequestStep.Submit;
        public DateTime Date {get;set;}
        public string Verb {get;set;}
        public string Route {get;set;}
    }

    public class RequestResponse : IRequest
    {
        public override RequestStep Type => RequestStep.Response;
        public HttpStatusCode Code {get;set;}
    }

}
