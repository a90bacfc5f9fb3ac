using System;

namespace GarmeBex
{
    /// <summary>
    /// Thrown by every request that fails, with the kind of failure and the box's Result when the
    /// box answered with one.
    /// </summary>
    public class SoltedorBoxRequestException : Exception
    {
        public SoltedorBoxRequestException(string message, Exception inner) : base(message, inner)
        {
        }

        public RequestError Error { get; set; }

        public Entities.Result Result { get; set; }
    }
}
