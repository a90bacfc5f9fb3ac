namespace SOLTEDOR.Communication.NetworkLayer
{
    using System;
    using System.Net;
    using System.Net.Sockets;

    using SOLTEDOR.Dialogs.Packet;

    using NLog;

    /// <summary>
    /// This class utilizes a UdpClient to receive and send Packets.
    /// In contrast to the UdpServer, it is bidirectional.
    /// </summary>
    public class UdpClientDuplexServer : IUdpServer, IDisposable
    {
        #region Fields

        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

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

        #endregion

        #region Methods

        /// <summary>
        /// Wird aufgerufen, wenn ein Packet angekommen ist.
        /// </summary>
        private System.Action<UdpPacket> ReceiveCallback;

        /// <summary>
        /// The open method. Creates the UdpClient.
        /// </summary>
        /// <param name="address">The source IPAdress</param>
        /// <param name="port">The port number</param>
        public void Open(IPAddress address, int port)
        {
            // Open must come before Subscribe and Send, since both use the client unchecked.
            this.Port = port;
            this._Client = UdpClientDuplexServer.CreateUdpClient(address, port);
        }

        /// <summary>
        /// Startet den Lauschmodus auf dem gegebenen Port mit 
        /// der gegebenen IpAddresse. Ruft die aufrufende Methode bei jeder neu
        /// empfangenen Nachricht auf.
        /// </summary>
        public IDisposable Subscribe(Action<UdpPacket> onNext)
        {
            // Only one callback is kept. Calling Subscribe again replaces the earlier handler and
            // starts a second receive loop.
            this.ReceiveCallback = onNext;
            // The state object is not an IPEndPoint, so the callback's cast yields null and
            // EndReceive fills in the sender.
            this._Client.BeginReceive(this.RecievePacketFromGeraet, new object());
            // Returns null, so callers cannot unsubscribe through the return value. Dispose stops
            // the loop.
            return null;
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
            // Throws once disposed, because the client is then null.
            this._Client.Send(data, data.Length, endpoint);
        }

        /// <summary>
        /// Creates an UdpClientDuplexServer on the given IPAddress and starts listening.
        /// </summary>
        /// <param name="ipAddress">The IPAddress to listen on.</param>
        /// <param name="port">The port to listen on</param>
        /// <param name="receiveHandler">Callback on either received or error</param>
        /// <returns>The running udp server instance.</returns>
        public static IUdpServer CreateUdpClientDuplexServer(IPAddress ipAddress, int port, Action<UdpPacket> receiveHandler)
        {
            UdpClientDuplexServer result = null;
            UdpClientDuplexServer server = null;
            try
            {
                server = new UdpClientDuplexServer();
                server.Open(ipAddress, port);
                server.Subscribe(receiveHandler);
                // Ownership moves to the result only after every step has succeeded. On any
                // exception, finally disposes the half-built server.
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
        /// Creates the UdpClient on the given address and port and sets it to ignore ICMP message about udp datagram not received. Prevents SocketException.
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
                // A loopback address binds to the port on all interfaces. Any other address binds
                // to that address only.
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

                // Without this, on Windows an ICMP port unreachable after a send makes the next
                // receive throw a SocketException.
                SetUdpClientToIgnoreIcmpMessages(client);
                result = client;
                // Clearing the local variable keeps finally from closing the client being
                // returned.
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
        /// Sets the UDP Client to ignore ICMP message about udp datagram not received. Prevents SocketExceptions.
        /// </summary>
        /// <param name="tempClient">the client</param>
        private static void SetUdpClientToIgnoreIcmpMessages(UdpClient tempClient)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT) return; // Winsock only; elsewhere an unconnected socket gets no ICMP errors
            // The Winsock IOCTL code SIO_UDP_CONNRESET. An all-zero input turns connection reset
            // reporting off.
            const int SIO_UDP_CONNRESET = -1744830452;
            byte[] inValue = new byte[4];
            byte[] outValue = new byte[4];
            tempClient.Client.IOControl(SIO_UDP_CONNRESET, inValue, outValue);

            logger.Info("UDP_CONNRESET set to not care about ICMP messages. Preventing SocketExceptions this way.");
        }

        /// <summary>
        /// Callback for a received udp datagram. Restarts receiving and passes the packet on.
        /// </summary>
        private void RecievePacketFromGeraet(IAsyncResult iar)
        {
            IPEndPoint sourceEndpoint = iar.AsyncState as IPEndPoint;
            byte[] packetData = new byte[0];
            SoltedorPacket packet = new SoltedorPacket();
            bool receiveRestarted = false;
            try
            {
                // The source endpoint comes from EndReceive, not from the state object.
                packetData = this._Client.EndReceive(iar, ref sourceEndpoint);
                logger.Debug("UdpClient: EndReceive was called.");

                // After Dispose, no new receive is started, which ends the loop.
                if (this.Disposed)
                {
                    logger.Info("UdpClient: This Object was disposed. Stopping the receiving loop, by not calling BeginReceive().");
                    return;
                }

                // The next receive is restarted before the packet is handled, so a slow or
                // throwing handler does not stop reception.
                this._Client.BeginReceive(this.RecievePacketFromGeraet, new object());
                receiveRestarted = true;

                // Only datagrams of 10 to 255 bytes are passed on. Others are logged and dropped.
                if (packetData.Length < 256 && packetData.Length >= 10)
                {
                    packet = SoltedorPacket.FromByteArray(packetData);
                    // A handler exception is caught and logged as Fatal below, and the loop keeps
                    // running.
                    this.ReceiveCallback(new UdpPacket { SourceIPAddress = sourceEndpoint.Address, Paket = packet });
                }
                else
                {
                    logger.Debug("UdpClient: Packet ignored because of size. {0} bytes.", packetData.Length);
                }
            }
            catch (ObjectDisposedException e)
            {
                logger.Error("Das Objekt wurde bereits verworfen. Dies kann beim Beenden des Dienstes der Fall sein.", e);
            }
            catch (Exception e)
            {
                logger.Fatal("Error when receiving a udp packet.", e);

                // Keep the receiving loop alive if the error came before the next receive was started.
                if (!receiveRestarted && !this.Disposed)
                {
                    try
                    {
                        this._Client.BeginReceive(this.RecievePacketFromGeraet, new object());
                    }
                    catch (Exception restartError)
                    {
                        logger.Fatal("Error when restarting the udp receive.", restartError);
                    }
                }
            }
        }

        /// <summary>
        /// On destroy. Since this class is disposable, you can call dispose and release all resources.
        /// </summary>
        public void Dispose()
        {
            if (this.Disposed)
            {
                return;
            }

            // The flag is set first, so a second call, or a pending receive, sees it.
            this.Disposed = true;

            // destroy
            if (this._Client != null)
            {
                this._Client.Close();
                this._Client = null;
            }

            // basically is a nop, because we only have managed code. But when calling Dispose, the destructor shouldnt be called.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
