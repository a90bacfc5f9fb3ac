// Stand-in for the BLED112 dongle and its driver library BgApiDriver (neither is to be had here): the members,
// commands, events and message types that 003's SoltedorBluetoothDongle and SoltedorBluetoothConnection use. There is
// no dongle and no radio: the air is UDP on 127.0.0.1, where the simulated locks (stubs/LockSimulator) listen on the
// port that the setting BGAPI_RADIO_PORT names (47121 when it is not set); the COM port only names the dongle. Like the
// dongle, a command returns its result at once and what comes of it comes later as events, raised one after another
// on the dongle's receive thread. One datagram is one message, its kind (a letter) first, then the connection:
//   to the locks:   S active (scan)  E (end scanning)  C conn bd_addr6 (connect)  G conn start2 end2 uuid (read by
//                   group type)  F conn start2 end2 (find information)  W/w conn handle2 data (write / write command)
//                   D conn (disconnect)
//   from the locks: A packet_type rssi address_type bd_addr6 data (advertisement or scan response)  s conn (connected)
//                   g conn start2 end2 uuid  f conn handle2 uuid  p conn (procedure completed)
//                   v conn handle2 type value (attribute value)  d conn reason2 (disconnected)
// Numbers of two bytes are little-endian, UUIDs in the order they have on the air.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace BgApiDriver
{
    public class bd_addr
    {
        public byte[] Address = new byte[6];
    }

    public class BgApiEventResponse
    {
        public int result;
    }

    public class BgApi
    {
        public enum ble_error
        {
            Success = 0,
            /// <summary>The connection is not there (what 003 takes 0x186 from a disconnect for).</summary>
            NotConnected = 0x186,
        }

        public class ble_msg_attclient_write_command_rsp_t : BgApiEventResponse { }
        public class ble_msg_connect_direct_rsp_t : BgApiEventResponse { public int connection_handle; }

        public class ble_msg_attclient_procedure_completed_evt_t { public int connection; }
        public class ble_msg_attclient_find_information_found_evt_t { public int connection; public int chrhandle; public byte[] uuid; }
        public class ble_msg_attclient_group_found_evt_t { public int connection; public int start; public int end; public byte[] uuid; }
        public class ble_msg_connection_status_evt_t { public int connection; public int flags; public int result; public int conn_interval; public int latency; public int timeout; public int bonding; }
        public class ble_msg_connection_disconnected_evt_t { public int connection; public int reason; }
        public class ble_msg_attclient_attribute_value_evt_t { public int connection; public int atthandle; public int result; public int type; public byte[] value; }
        public class ble_msg_gap_scan_response_evt_t { public int rssi; public int packet_type; public bd_addr sender; public int address_type; public byte[] data; }

        /// <summary>connection_status flags of a connection made: connected, connection completed.</summary>
        const int ConnectedAndCompleted = 5;

        protected string ComPortName;

        UdpClient air;
        IPEndPoint locks;
        volatile bool scanning, closed;
        int scanActive;
        /// <summary>The connections by handle, with the interval, latency and supervision timeout they were made with.</summary>
        readonly Dictionary<int, int[]> connections = new Dictionary<int, int[]>();
        int connecting = -1;

        public BgApi(string comPort)
        {
            ComPortName = comPort;
        }

        public void Open(bool resetUsbDevice)
        {
            string port = Environment.GetEnvironmentVariable("BGAPI_RADIO_PORT");
            locks = new IPEndPoint(IPAddress.Loopback, string.IsNullOrEmpty(port) ? 47121 : int.Parse(port));
            air = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            log($"Dongle {ComPortName} opened, its radio on {locks}");
            new Thread(Receive) { IsBackground = true, Name = "BgApi " + ComPortName }.Start();
        }

        /// <summary>Closing the port ends the dongle's scanning.</summary>
        public virtual void Close()
        {
            if (scanning) ble_cmd_gap_end_procedure();
            closed = true;
            air?.Close();
        }

        protected virtual void log(string msg)
        {
        }

        T Command<T>(string text, params byte[] message) where T : BgApiEventResponse, new()
        {
            log("Command " + text);
            if (message.Length > 0) air.Send(message, message.Length, locks);
            return new T();
        }

        /// <summary>A command on a connection, refused when the connection is not there.</summary>
        T Command<T>(string text, int connection, char kind, params byte[] data) where T : BgApiEventResponse, new()
        {
            bool connected;
            lock (connections) connected = connections.ContainsKey(connection) && connection != connecting;
            if (!connected) return new T { result = (int)ble_error.NotConnected };
            return Command<T>(text, new[] { (byte)kind, (byte)connection }.Concat(data).ToArray());
        }

        static byte[] U16(params int[] values) => values.SelectMany(v => new[] { (byte)v, (byte)(v >> 8) }).ToArray();

        public BgApiEventResponse ble_cmd_hardware_set_txpower(byte power) => Command<BgApiEventResponse>($"hardware_set_txpower {power}");
        public BgApiEventResponse ble_cmd_system_hello() => Command<BgApiEventResponse>("system_hello");

        /// <summary>Ends scanning, or a connection attempt that the lock has not taken yet.</summary>
        public BgApiEventResponse ble_cmd_gap_end_procedure()
        {
            scanning = false;
            lock (connections)
            {
                connections.Remove(connecting);
                connecting = -1;
            }
            return Command<BgApiEventResponse>("gap_end_procedure", (byte)'E');
        }

        /// <summary>A connection that is there tells its status again.</summary>
        public BgApiEventResponse ble_cmd_connection_get_status(int connection)
        {
            int[] parameters = null;
            lock (connections) if (connection != connecting) connections.TryGetValue(connection, out parameters);
            if (parameters != null) ThreadPool.QueueUserWorkItem(_ => Status(connection, parameters));
            return Command<BgApiEventResponse>($"connection_get_status {connection}");
        }

        public BgApiEventResponse ble_cmd_gap_set_scan_parameters(int interval, int window, int active)
        {
            scanActive = active;
            return Command<BgApiEventResponse>($"gap_set_scan_parameters interval {interval} window {window} active {active}");
        }

        public BgApiEventResponse ble_cmd_gap_discover(int mode)
        {
            scanning = true;
            return Command<BgApiEventResponse>($"gap_discover {mode}", (byte)'S', (byte)scanActive);
        }

        /// <summary>Takes the lowest free connection handle; connection_status follows once the lock has taken it.</summary>
        public ble_msg_connect_direct_rsp_t ble_cmd_gap_connect_direct(bd_addr address, int addrType, int intervalMin, int intervalMax, int timeout, int latency)
        {
            int connection;
            lock (connections)
            {
                connection = Enumerable.Range(0, 8).First(c => !connections.ContainsKey(c));
                connections[connection] = new[] { intervalMin, latency, timeout };
                connecting = connection;
            }
            var rsp = Command<ble_msg_connect_direct_rsp_t>($"gap_connect_direct {BitConverter.ToString(address.Address)} connection {connection}",
                new[] { (byte)'C', (byte)connection }.Concat(address.Address).ToArray());
            rsp.connection_handle = connection;
            return rsp;
        }

        public BgApiEventResponse ble_cmd_attclient_read_by_group_type(int connection, int start, int end, byte[] uuid) => Command<BgApiEventResponse>($"attclient_read_by_group_type {connection}", connection, 'G', U16(start, end).Concat(uuid).ToArray());
        public BgApiEventResponse ble_cmd_attclient_find_information(int connection, int start, int end) => Command<BgApiEventResponse>($"attclient_find_information {connection}", connection, 'F', U16(start, end));
        public BgApiEventResponse ble_cmd_attclient_attribute_write(int connection, int atthandle, byte[] data) => Command<BgApiEventResponse>($"attclient_attribute_write {connection} {atthandle}", connection, 'W', U16(atthandle).Concat(data).ToArray());
        public ble_msg_attclient_write_command_rsp_t ble_cmd_attclient_write_command(int connection, int atthandle, byte[] data) => Command<ble_msg_attclient_write_command_rsp_t>($"attclient_write_command {connection} {atthandle}", connection, 'w', U16(atthandle).Concat(data).ToArray());
        public BgApiEventResponse ble_cmd_connection_disconnect(int connection) => Command<BgApiEventResponse>($"connection_disconnect {connection}", connection, 'D');

        protected virtual void ble_evt_attclient_procedure_completed(ble_msg_attclient_procedure_completed_evt_t arg) { }
        protected virtual void ble_evt_attclient_find_information_found(ble_msg_attclient_find_information_found_evt_t arg) { }
        protected virtual void ble_evt_attclient_group_found(ble_msg_attclient_group_found_evt_t arg) { }
        protected virtual void ble_evt_connection_status(ble_msg_connection_status_evt_t arg) { }
        protected virtual void ble_evt_connection_disconnected(ble_msg_connection_disconnected_evt_t arg) { }
        protected virtual void ble_evt_attclient_attribute_value(ble_msg_attclient_attribute_value_evt_t arg) { }
        protected virtual void ble_evt_gap_scan_response(ble_msg_gap_scan_response_evt_t arg) { }

        void Status(int connection, int[] parameters)
        {
            ble_evt_connection_status(new ble_msg_connection_status_evt_t
            {
                connection = connection, flags = ConnectedAndCompleted, conn_interval = parameters[0],
                latency = parameters[1], timeout = parameters[2], bonding = 0xFF,
            });
        }

        /// <summary>The receive thread: each message from the locks becomes its event.</summary>
        void Receive()
        {
            var from = new IPEndPoint(IPAddress.Any, 0);
            while (!closed)
            {
                byte[] m;
                try
                {
                    m = air.Receive(ref from);
                }
                catch (Exception) when (!closed)
                {
                    continue;
                }
                catch (Exception)
                {
                    return;
                }
                if (m.Length < 2) continue;
                int connection = m[1];
                int At(int i) => m[i] | m[i + 1] << 8;
                byte[] From(int i) => m.Skip(i).ToArray();
                try
                {
                    switch ((char)m[0])
                    {
                        case 'A':
                            if (scanning) ble_evt_gap_scan_response(new ble_msg_gap_scan_response_evt_t { packet_type = m[1], rssi = (sbyte)m[2], address_type = m[3], sender = new bd_addr { Address = m.Skip(4).Take(6).ToArray() }, data = From(10) });
                            break;
                        case 's':
                            int[] parameters = null;
                            lock (connections)
                            {
                                if (connection != connecting) break;
                                connecting = -1;
                                parameters = connections[connection];
                            }
                            Status(connection, parameters);
                            break;
                        case 'g':
                            ble_evt_attclient_group_found(new ble_msg_attclient_group_found_evt_t { connection = connection, start = At(2), end = At(4), uuid = From(6) });
                            break;
                        case 'f':
                            ble_evt_attclient_find_information_found(new ble_msg_attclient_find_information_found_evt_t { connection = connection, chrhandle = At(2), uuid = From(4) });
                            break;
                        case 'p':
                            ble_evt_attclient_procedure_completed(new ble_msg_attclient_procedure_completed_evt_t { connection = connection });
                            break;
                        case 'v':
                            ble_evt_attclient_attribute_value(new ble_msg_attclient_attribute_value_evt_t { connection = connection, atthandle = At(2), type = m[4], value = From(5) });
                            break;
                        case 'd':
                            lock (connections) connections.Remove(connection);
                            ble_evt_connection_disconnected(new ble_msg_connection_disconnected_evt_t { connection = connection, reason = At(2) });
                            break;
                    }
                }
                catch (Exception ex)
                {
                    log($"Event {(char)m[0]} failed: {ex.Message}");
                }
            }
        }
    }
}
