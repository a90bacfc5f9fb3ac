/*
 * Keeps a WebSocket open to an event URL and turns each text message into an Event. It reports
 * through three events: Progress for every connection stage, with time elapsed since the socket
 * was created; EventReceived for parsed events; and BadMessageReceived for text that fails JSON
 * handling. ListenAsync runs the blocking Listen on its own long-running task. Listen connects,
 * waits on the cancellation token's handle, and disposes the socket once the token is cancelled.
 */
using GarmeBex.Entities;
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.Net;
using System.Net.Security;
using System.Threading;
using System.Threading.Tasks;
using WebSocketSharp;

namespace GarmeBex.Net
{
    internal class EventProtocol
    {
        internal event EventHandler<RequestProgressEventArgs> Progress;

        internal event EventHandler<EventReceivedEventArgs> EventReceived;

        internal event EventHandler<BadMessageReceivedEventArgs> BadMessageReceived;

        private void RaiseProgress(RequestStep step, string message, TimeSpan elapsed)
        {
            if (Progress != null)
            {
                Progress(this, new RequestProgressEventArgs(step, message, elapsed));
            }
        }

        private void RaiseProgress(Exception exception, string message, TimeSpan elapsed)
        {
            if (Progress != null)
            {
                Progress(this, new RequestProgressEventArgs(exception, message, elapsed));
            }
        }

        private void RaiseEventReceived(Event ev)
        {
            if (EventReceived != null)
            {
                EventReceived(this, new EventReceivedEventArgs(ev));
            }
        }

        private void RaiseBadMessageReceived(string message)
        {
            if (BadMessageReceived != null)
            {
                BadMessageReceived(this, new BadMessageReceivedEventArgs(message));
            }
        }

        /// <summary>
        /// The token is also passed to StartNew, so a token already cancelled means Listen never
        /// runs and the task ends cancelled. LongRunning fits because Listen holds its thread until
        /// cancellation.
        /// </summary>
        internal Task ListenAsync(string uri, NetworkCredential cred, CancellationToken cancel)
        {
            return Task.Factory.StartNew(
                      () => this.Listen(uri, cred, cancel.WaitHandle),
                      cancel,
                      TaskCreationOptions.LongRunning,
                      TaskScheduler.Default);
        }

        private void Listen(string uri, NetworkCredential cred, WaitHandle wait)
        {
            Stopwatch chrono;

            using (var ws = new WebSocket(uri))
            {
                chrono = Stopwatch.StartNew();

                RaiseProgress(RequestStep.Submit, uri, chrono.Elapsed);

                // Certificate policy and credentials are set before Connect, since the handshake
                // is where they apply.
                CerticateValidationPolicyConfigurator.SetWebSocketServerCertificateValidationCallback(ws);

                if (cred != null)
                {
                    ws.SetCredentials(cred.UserName, cred.Password, true);
                }

                ws.OnError += (sender, e) =>
                {
                    RaiseProgress(
                        e.Exception,
                        e.Message + '\n' + (e.Exception != null ? e.Exception.Message : string.Empty),
                        chrono.Elapsed);
                };

                ws.OnOpen += (sender, e) =>
                {
                    RaiseProgress(RequestStep.Response, "Connection established", chrono.Elapsed);
                };

                ws.OnClose += (sender, e) =>
                {
                    RaiseProgress(RequestStep.Response, "Connection closed", chrono.Elapsed);
                };

                // Each message is first reported raw through Progress, then parsed. A
                // JsonException, whether from parsing or from an EventReceived handler, sends the
                // raw text to BadMessageReceived. Any other exception is reported through Progress
                // and rethrown.
                ws.OnMessage += (sender, e) =>
                {
                    try
                    {
                        RaiseProgress(RequestStep.Response, e.Data, chrono.Elapsed);

                        var ev = JsonConvert.DeserializeObject<Event>(e.Data);

                        RaiseEventReceived(ev);
                    }
                    catch (JsonException)
                    {
                        RaiseBadMessageReceived(e.Data);
                    }
                    catch (Exception exception)
                    {
                        RaiseProgress(exception, "Cannot process message", chrono.Elapsed);
                        throw;
                    }
                };

                //SUPPRESS WEBSOCKET logs
                ws.Log.Output = new Action<LogData, string>((data, filename) => { ; });

                ws.EnableRedirection = true;

                ws.Connect();

                // Blocks until the token is cancelled, even if the connection failed or closed;
                // leaving the using block then disposes the socket.
                wait.WaitOne();
            }
        }
    }
}
