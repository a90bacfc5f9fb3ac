namespace SOLTEDOR.Communication.NetworkLayer
{
    using System.Net;
    using System.Net.Sockets;

    using SOLTEDOR.Dialogs.Packet;
    using SOLTEDOR.Enums.Firmware;

    /// <summary>
    /// Sender which sends a packet over udp datagram. Supports responses.
    /// </summary>
    public class SimpleUdpSender : IDeviceSender
    {
        /// <summary>
        /// Set the ip address of the udp endpoint.
        /// </summary>
        public IPEndPoint IpAddress { get; set; }
        
        /// <summary>
        /// Timeout for receiving a message.
        /// </summary>
        public int ReceiveTimeout { get; set; }

        /// <summary>
        /// Timeout for sending a message. 
        /// </summary>
        public int SendTimeout { get; set; }

        /// <summary>
        /// Create a new instance
        /// </summary>
        /// <param name="ipAddress">IpAddress to send to</param>
        /// <param name="port">UDP port of endpoint. 47119 is default.</param>
        public SimpleUdpSender(string ipAddress, int port = CommunicationConstants.DefaultDeviceUdpPort)
        {
            // The address must be a literal IP. IPAddress.Parse throws on host names.
            this.IpAddress = new IPEndPoint(IPAddress.Parse(ipAddress), port);
            this.SendTimeout = 500;
            this.ReceiveTimeout = 500;
        }

        /// <summary>
        /// Sends a packet to endpoint. Supports receiving response. If no response is requested (waitForResponse set to false), returns empty response.
        /// </summary>
        /// <param name="packet">Packet to send. Routing should be set.</param>
        /// <param name="waitForResponse">optional. Should send wait for endpoint response. Default: true</param>
        /// <returns>Received response or empty if waitForResponse is false.</returns>
        public SoltedorResponse SendRequest(SoltedorPacket packet, bool waitForResponse = true)
        {
            // Each request opens a new socket and closes it again, so a late reply after the
            // timeout is dropped.
            using (UdpClient client = this.CreateUdpClient())
            {
                client.Send(packet.RawPacket, packet.RawPacket.Length, IpAddress);

                // Receive overwrites this endpoint with the sender of the reply. The reply is not
                // checked against the target.
                IPEndPoint responseEndpoint = IpAddress;
                SoltedorResponse response = null;
                if (waitForResponse)
                {
                    // When nothing arrives within ReceiveTimeout milliseconds, Receive throws
                    // SocketException, and the exception reaches the caller.
                    response = SimpleUdpSender.CreateResponse(client.Receive(ref responseEndpoint));
                }
                else
                {
                    // Without waiting, an empty packet with a special error code is returned
                    // instead of null.
                    response = new SoltedorResponse() { Packet = new SoltedorPacket(), Fehlercode = DatenpaketFehlercode.RequiresResponseButNoResponseRequested };
                }
                return response;
            }
        }

        /// <summary>
        /// Creates a response for your packets.
        /// </summary>
        /// <param name="result">bytes received from network</param>
        /// <returns>response Object</returns>
        private static SoltedorResponse CreateResponse(byte[] result)
        {
            // Fertig dekodiertes Paket vorbereiten
            SoltedorPacket packet = new SoltedorPacket();
            // The raw bytes are kept next to the parsed fields, so the wrappers can count and log
            // them.
            packet.RawPacket = result;
            packet.FillFromByteData(result);

            // ... und gegebenenfalls zurückschicken
            return new SoltedorResponse()
                {
                    Fehlercode = DatenpaketFehlercode.Ok,
                    Packet = packet
                };
        }

        /// <summary>
        /// Erzeugt einen UdpClient mit den gesetzten Timeout Werten.
        /// </summary>
        private UdpClient CreateUdpClient()
        {
            // Both timeouts are in milliseconds and go to the underlying Socket. Zero means
            // waiting with no limit.
            return new UdpClient()
            {
                Client =
                {
                    SendTimeout = SendTimeout,
                    ReceiveTimeout = ReceiveTimeout
                }
            };
        }

        /// <summary>
        /// Nothing to release, because each request disposes its own client.
        /// </summary>
        public void Disconnect()
        {
        }
    }
}
