// Stand-in for the BLED112 dongle driver BgApiDriver (not served): the members, commands, events and message types
// that 003's SoltedorBluetoothDongle and SoltedorBluetoothConnection use, so that 002, 003 and SyteNo build. There is
// no dongle here, and WMI (which 003 asks for the dongle's port) is not there under Mono, so no BgApi is made in the
// jobs that run so far; the commands reach no device yet (each throws NotSupportedException). The simulated dongle,
// whose commands reach the simulated lock and whose events come back as the real dongle raises them, comes with
// SyteNo's Bluetooth mode.
using System;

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

        protected string ComPortName;

        public BgApi(string comPort)
        {
            ComPortName = comPort;
        }

        public void Open(bool resetUsbDevice)
        {
            Command<BgApiEventResponse>("open");
        }

        public virtual void Close()
        {
        }

        protected virtual void log(string msg)
        {
        }

        T Command<T>(string name) where T : BgApiEventResponse
        {
            throw new NotSupportedException($"BgApi {ComPortName}: no dongle for {name} (the simulated dongle comes with the Bluetooth mode)");
        }

        public BgApiEventResponse ble_cmd_hardware_set_txpower(byte power) => Command<BgApiEventResponse>("hardware_set_txpower");
        public BgApiEventResponse ble_cmd_system_hello() => Command<BgApiEventResponse>("system_hello");
        public BgApiEventResponse ble_cmd_gap_end_procedure() => Command<BgApiEventResponse>("gap_end_procedure");
        public BgApiEventResponse ble_cmd_connection_get_status(int connection) => Command<BgApiEventResponse>("connection_get_status");
        public BgApiEventResponse ble_cmd_gap_set_scan_parameters(int interval, int window, int active) => Command<BgApiEventResponse>("gap_set_scan_parameters");
        public BgApiEventResponse ble_cmd_gap_discover(int mode) => Command<BgApiEventResponse>("gap_discover");
        public ble_msg_connect_direct_rsp_t ble_cmd_gap_connect_direct(bd_addr address, int addrType, int intervalMin, int intervalMax, int timeout, int latency) => Command<ble_msg_connect_direct_rsp_t>("gap_connect_direct");
        public BgApiEventResponse ble_cmd_attclient_read_by_group_type(int connection, int start, int end, byte[] uuid) => Command<BgApiEventResponse>("attclient_read_by_group_type");
        public BgApiEventResponse ble_cmd_attclient_find_information(int connection, int start, int end) => Command<BgApiEventResponse>("attclient_find_information");
        public BgApiEventResponse ble_cmd_attclient_attribute_write(int connection, int atthandle, byte[] data) => Command<BgApiEventResponse>("attclient_attribute_write");
        public ble_msg_attclient_write_command_rsp_t ble_cmd_attclient_write_command(int connection, int atthandle, byte[] data) => Command<ble_msg_attclient_write_command_rsp_t>("attclient_write_command");
        public BgApiEventResponse ble_cmd_connection_disconnect(int connection) => Command<BgApiEventResponse>("connection_disconnect");

        protected virtual void ble_evt_attclient_procedure_completed(ble_msg_attclient_procedure_completed_evt_t arg) { }
        protected virtual void ble_evt_attclient_find_information_found(ble_msg_attclient_find_information_found_evt_t arg) { }
        protected virtual void ble_evt_attclient_group_found(ble_msg_attclient_group_found_evt_t arg) { }
        protected virtual void ble_evt_connection_status(ble_msg_connection_status_evt_t arg) { }
        protected virtual void ble_evt_connection_disconnected(ble_msg_connection_disconnected_evt_t arg) { }
        protected virtual void ble_evt_attclient_attribute_value(ble_msg_attclient_attribute_value_evt_t arg) { }
        protected virtual void ble_evt_gap_scan_response(ble_msg_gap_scan_response_evt_t arg) { }
    }
}
