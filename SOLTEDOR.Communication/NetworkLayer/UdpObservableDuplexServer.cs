using System;
using System.Net;
using System.Net.Sockets;
using System.Reactive.Linq;

using SOLTEDOR.Dialogs.Packet;

using NLog;

namespace SOLTEDOR.Communication.NetworkLayer
{
    /// <summary>
    /// Receives through an Rx observable that repeats BeginReceive and EndReceive endlessly, and
    /// sends over the same socket.
    /// </summary>
    public class UdpObservableDuplexServer : IUdpServer, IDisposable
    {
        #region Fields
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// The reactive observable for the udp receive.
        /// </summary>
        private IObservable<UdpPacket> _UdpReceiveObservable;

        #endregion

        #region Properites

        
        private UdpClient _Client { get; set; }

        /// <summary>
        /// The listening port.
        /// </summary>
        public int Port { get; set; }
        
        /// <summary>
        /// Disposed flag.
        /// </summary>
        private bool Disposed { get; set; }

        /// <summary>
        /// Gets the IObservable object for UDP receive.
        /// </summary>
        private IObservable<UdpPacket> UdpReceiveObservable
        {
            get
            {
                // Created lazily on the first subscribe. Every further subscriber shares this cold
                // observable, but each gets its own receive loop.
                if (this._UdpReceiveObservable == null)
                {
                    this._UdpReceiveObservable = UdpObservableDuplexServer.CreateReceiveObservable(this._Client);
                }
                return this._UdpReceiveObservable;
            }
        }
        #endregion

        #region Methods

        /// <summary>
        /// The open method. Creates the UdpClient.
        /// </summary>
        /// <param name="address">The source IPAdress</param>
        /// <param name="port">The port number</param>
        public void Open(IPAddress address, int port)
        {
            this.Port = port;
            this._Client = UdpObservableDuplexServer.CreateUdpClient(address, port);
        }

        /// <summary>
        /// Startet den Lauschmodus auf dem gegebenen Port mit 
        /// der gegebenen IpAddresse. Ruft die aufrufende Methode bei jeder neu
        /// empfangenen Nachricht auf.
        /// </summary>
        public IDisposable Subscribe(Action<UdpPacket> onNext)
        {
            // A failure inside the stream ends the subscription after OnError is logged, and no
            // retry follows.
            return this.UdpReceiveObservable.Subscribe(onNext, this.OnError);
        }

        /// <summary>
        /// Error Callback on the Receive Observable
        /// </summary>
        /// <param name="ex"></param>
        private void OnError(Exception ex)
        {
            logger.Error("Im Receive-Observable ist ein Fehler aufgetreten.", ex);
        }

        /// <summary>
        /// Sends data to an udp endpoint.
        /// </summary>
        /// <param name="data">The data to send</param>
        /// <param name="endpoint">The destination</param>
        public void Send(byte[] data, IPEndPoint endpoint)
        {
            this._Client.Send(data, data.Length, endpoint);
        }

        /// <summary>
        /// creates the observable managed udp receive.
        /// </summary>
        /// <param name="client">the udp client to use</param>
        /// <returns>udp receive observable</returns>
        private static IObservable<UdpPacket> CreateReceiveObservable(UdpClient client)
        {
            // Observable.Using disposes the client when the subscription ends. That is the same
            // client Send uses, so unsubscribing also closes the sending side.
            return Observable.Using(() => client,
                                    (UdpClient udpClient) => Observable.Repeat(
                                         Observable.Defer(Observable.FromAsyncPattern(
                                                            (requestCallback, state) =>
                                                            {
                                                                logger.Debug("Observable: BeginReceive was called.");
                                                                return udpClient.BeginReceive(requestCallback, state);
                                                            },
                                                            iar =>
                                                            {
                                                                logger.Debug("Observable: Receive Callback was called.");
                                                                return RecievePacketFromGeraet(udpClient, iar);
                                                            }))));
        }

        /// <summary>
        /// This method will be called, when the BeginReceive callback was called, due to a udp datagram received.
        /// </summary>
        /// <param name="udpClient">the udp client</param>
        /// <param name="iar">the callback argumnets which keeps the status</param>
        /// <returns>the UdpPacket containing source ip adress and the SoltedorPacket</returns>
        /// <exception cref="ObjectDisposedException">Normal case when Dispose is called at exit</exception>
        private static UdpPacket RecievePacketFromGeraet(UdpClient udpClient, IAsyncResult iar)
        {
            // The state does not hold an IPEndPoint, so this starts as null and EndReceive fills
            // it in.
            IPEndPoint sourceEndpoint = iar.AsyncState as IPEndPoint;
            byte[] packetData = new byte[0];
            SoltedorPacket packet = new SoltedorPacket();
            try
            {
                packetData = udpClient.EndReceive(iar, ref sourceEndpoint);
                logger.Debug("Observable: EndReceive was called.");
                // Unlike the callback server, packets of any size are parsed here.
                packet = SoltedorPacket.FromByteArray(packetData);

            }
            catch (ObjectDisposedException e)
            {
                logger.Error("Das Objekt wurde bereits verworfen. Dies kann beim Beenden des Dienstes der Fall sein.", e);
                // On dispose, an empty UdpPacket is passed on with no address and no packet, and
                // Repeat keeps on looping.
                return new UdpPacket();
            }
            catch (Exception e)
            {
                // After any other error an empty UdpPacket is passed on, as on dispose, and
                // Repeat keeps on looping.
                logger.Fatal("Error when receiving a udp packet.", e);
                return new UdpPacket();
            }
            return new UdpPacket { SourceIPAddress = sourceEndpoint.Address, Paket = packet };
        }

        /// <summary>
        /// Creates an UdpObservableDuplexServer on the given IPAddress and starts listening.
        /// </summary>
        /// <param name="ipAddress">The IPAddress to listen on.</param>
        /// <param name="port">The port to listen on</param>
        /// <param name="receiveHandler">Callback on either received or error</param>
        /// <returns>The running udp server instance.</returns>
        public static IUdpServer CreateUdpObservableDuplexServer(IPAddress ipAddress, int port, Action<UdpPacket> receiveHandler)
        {
            UdpObservableDuplexServer result = null;
            UdpObservableDuplexServer server = null;
            try
            {
                server = new UdpObservableDuplexServer();
                server.Open(ipAddress, port);

                // The Subscribe result is thrown away. The stream then ends only when Dispose
                // closes the client.
                server.Subscribe(receiveHandler);
                // Ownership moves only on success. Otherwise finally disposes the server.
                result = server;
                server = null;
            }
            finally
            {
                if (server != null)
                {
                    server.Dispose();
                }
            }
            return result;
        }

        /// <summary>
        /// Creates the UdpClient on the given address and port.
        /// </summary>
        /// <param name="address">the address</param>
        /// <param name="port">the port</param>
        private static UdpClient CreateUdpClient(IPAddress address, int port)
        {
            UdpClient result = null;
            UdpClient client = null;

            // Port mitgeben, für Endpoint nur for loopback schnittstelle!
            try
            {
                // Unlike the callback server, ICMP reset reporting is not turned off here, so a
                // connection reset shows up as a receive error.
                if (address.ToString().Contains("127.0.0.1"))
                {
                    client = new UdpClient(port);
                    logger.Info("Startup | Opened UDP-Kanal without IP-Address on Port:{0} opened.", port);
                }
                else
                {
                    // Create listener o IP und port des Geätes
                    client = new UdpClient(new IPEndPoint(address, port));
                    logger.Debug("Online-Slave-Service mit UDP-Port {0}:{1} gestartet.", address, port);
                }

                result = client;
                client = null;
            }
            finally
            {
                if (client != null)
                {
                    client.Close();
                }
            }

            return result;
        }


        /// <summary>
        /// On destroy. Since this class is disposable, you can 
        /// call dispose and release all resources.
        /// </summary>
        public void Dispose()
        {
            if (this.Disposed)
            {
                return;
            }
            this.Disposed = true;

            // destroy
            if (this._Client != null)
            {
                this._Client.Close();
                this._Client = null;
            }

            // basically is a nop, because we only have managed code. But when calling dispose, the destructor shouldnt be called.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
