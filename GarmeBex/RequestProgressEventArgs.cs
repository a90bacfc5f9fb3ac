/*
 * Carries one progress report from a request: the step reached, a message and the elapsed time,
 * plus the request or exception where one applies. The three internal constructors set Step
 * differently: passed in, taken from the request's Type, or fixed to Error. ToString turns a
 * report into one labelled log line.
 */
using System;
using System.Globalization;
using GarmeBex.Entities;

namespace GarmeBex {
    public class RequestProgressEventArgs : EventArgs
    {
        internal RequestProgressEventArgs( RequestStep step, string message, TimeSpan elapsed)
        {
            this.Step = step;
            this.Message = message;
            this.Elapsed = elapsed;
        }

        internal RequestProgressEventArgs(IRequest request, string message, TimeSpan elapsed)
        {
            this.Step = request.Type;
            this.Message = message;
            this.Elapsed = elapsed;
            this.Request = request;
        }

        /// <summary>
        /// Only this constructor sets Exception; only the one above sets Request.
        /// </summary>
        internal RequestProgressEventArgs(Exception exception, String message, TimeSpan elapsed)
        {
            this.Step = RequestStep.Error;
            this.Message = message;
            this.Elapsed = elapsed;
            this.Exception = exception;
        }

        public RequestStep Step { get; private set; }
        public string Message { get; private set; }
        public TimeSpan Elapsed { get; private set; }
        public Exception Exception { get; private set; }
        public IRequest Request { get; private set; }

        /// <summary>
        /// Each label is padded to ten characters so messages line up; any step other than Submit,
        /// Response or Error gets the Message label.
        /// </summary>
        public override string ToString()
        {
            switch (Step)
            {
                case RequestStep.Submit:
                    return string.Format(CultureInfo.CurrentCulture, "Submit:   {0} (elapsed: {1})", Message, Elapsed);
                case RequestStep.Response:
                    return string.Format(CultureInfo.CurrentCulture, "Response: {0} (elapsed: {1})", Message, Elapsed);
                case RequestStep.Error:
                    return string.Format(CultureInfo.CurrentCulture, "Error:    {0} (elapsed: {1})", Message, Elapsed);
                default:
                    return string.Format(CultureInfo.CurrentCulture, "Message:  {0} (elapsed: {1})", Message, Elapsed);
            }
        }
    }
}
