/*
 * Sends one ASCII request over a new TCP connection and collects the reply until it matches a
 * regular expression, the time limit runs out or the peer closes; any opened stream and client are
 * closed afterwards.
 */
using System;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;


namespace Seal.Tools
{
    public class TcpConversation
    {

        string server;
        int port;

        public string Server
        {
            get { return server; }
            set
            {
                server = value;
            }
        }
        
        public int TcpPort
        {
            get { return port; }
            set
            {
                // Clamps to the valid port range: -5 becomes 0 and 70000 becomes 65535.
                port = (value < 0 ? 0 : (value > 65535 ? 65535 : value));
            }
        }

        public TcpConversation(string server, int port)
        {
            this.Server = server;
            this.TcpPort = port;
        }

        /// <summary>
        /// Returns the accumulated reply only if it matched. A timeout, closed connection,
        /// non-positive limit or any exception, all swallowed by the catch, gives null. A null
        /// regex accepts the first non-empty read.
        /// </summary>
        public string WaitForResponse(string request,Regex re,int milliseconds)
        {

            bool responseMatched = false;
            string response = null;

            TcpClient client = null;
            
            NetworkStream stream = null;
            try
            {
                Byte[] buffer = System.Text.Encoding.ASCII.GetBytes(request);

                client = new TcpClient(server, port);
                                
                stream = client.GetStream();
                stream.Write(buffer, 0, buffer.Length);

                if (milliseconds > 0 && stream.CanRead)
                {
                    DateTime start = DateTime.Now;

                    while (!responseMatched)
                    {
                        int elapse = (int)(DateTime.Now - start).TotalMilliseconds;
                        if (elapse > milliseconds)
                        {
                            break;
                        }
                        // The read timeout is the remaining budget; for example, a 1000 ms limit
                        // with 300 ms elapsed gives 700, and a read that runs out of time throws
                        // and is caught.
                        stream.ReadTimeout = milliseconds - elapse;

                        buffer = new Byte[4096];
                        int len = stream.Read(buffer, 0, buffer.Length);
                        if (len == 0)
                        {
                            // The peer closed the connection: no more data can come.
                            break;
                        }

                        // Appending to the initial null yields just the chunk; bytes outside ASCII
                        // decode as question marks.
                        response += System.Text.Encoding.ASCII.GetString(buffer, 0, len);

                        responseMatched = re == null || re.IsMatch(response);
                    }
                }
            }
            catch
            {
            }
            finally
            {
                if(stream!=null)
                {
                    stream.Close();
                }
                if(client!=null)
                {
                    client.Close();
                }
            }

            return responseMatched ? response : null;
        }
    }
}
