/*
 * Public entry point for a box's event stream. The constructor validates the host through EndPoint
 * and keeps the credentials, and the three public events forward subscriptions straight to an
 * inner EventProtocol. ListenAsync connects to the endpoint's ws or wss events URL and runs until
 * its token is cancelled.
 */
using GarmeBex.Net;
using System;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace GarmeBex
{
    public class SoltedorBoxEventRequest
    {
        public SoltedorBoxEventRequest(bool noSsl, string host, NetworkCredential credentials)
        {
            _EndPoint = new GarmeBex.Net.EndPoint(noSsl, host);
            _Credentials = credentials;
            _Protocol = new EventProtocol();
        }

        /// <summary>
        /// Defaults to SSL, so the stream is opened over wss.
        /// </summary>
        public SoltedorBoxEventRequest(string host, NetworkCredential credentials)
            : this(false, host, credentials)
        { }

        public string Host
        {
            get { return _EndPoint.Host; }
        }

        /// <summary>
        /// Handlers added or removed while listening take effect for later messages, since the
        /// protocol reads its handler fields at each raise.
        /// </summary>
        public event EventHandler<EventReceivedEventArgs> EventReceived
        {
            add    { _Protocol.EventReceived += value; }
            remove { _Protocol.EventReceived -= value; }
        }

        public event EventHandler<RequestProgressEventArgs> Progress
        {
            add    { _Protocol.Progress += value; }
            remove { _Protocol.Progress -= value;}
        }

        public event EventHandler<BadMessageReceivedEventArgs> BadMessageReceived
        {
            add    { _Protocol.BadMessageReceived += value; }
            remove { _Protocol.BadMessageReceived -= value; }
        }

        public Task ListenAsync(CancellationToken cancel)
        {
            return _Protocol.ListenAsync(_EndPoint.GetUrlToEvents(), _Credentials, cancel);
        }

        private NetworkCredential _Credentials;
        private EventProtocol _Protocol;
        private GarmeBex.Net.EndPoint _EndPoint;
    }
}
