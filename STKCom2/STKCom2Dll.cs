/*
 * Wraps the native STKCom.dll RF-stick driver. It opens and configures a serial (VCP) port,
 * programs the radio chip's registers, PA table and sync word, sends length-prefixed packets with
 * optional reply waits, and runs a background receive loop. Native calls return a uint status
 * where 0 means success, and most public methods hand that status back through ref dwRes beside a
 * bool. The constructor's STK_Init must succeed first, a port must be opened before sending, and
 * CleanUp ends the receive thread and calls STK_Exit. The RFStickTest flag, the cached sync word
 * and the two events are shared between caller code and the receive thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace STKCom2
{
    /// <summary>
    /// The STK_ imports are static and shared by every instance, while the open-port flag, cached
    /// sync word, receive thread and input buffer belong to each instance.
    /// </summary>
    public class STKCom2Dll
    {
        #region STKCom.dll Importe & Konstanten
        private const byte NOPARITY = 0;
        private const byte ONESTOPBIT = 0;
        /// <summary>
        /// Passed as dwMilliseconds by SendRawPacketWaitPhyAck; SendRawPacketWaitPhyAckAndData
        /// takes its timeout from the caller instead, and RF_Output supplies RF_WaitTimeout for it.
        /// </summary>
        private const uint WAIT_PHY_ACK_TIMEOUT = 100;
        #region Importe
        /// <summary>
        /// Computes a CRC32 from a string of hex digits rather than from raw bytes. Insert_CRC32
        /// and Check_CRC32 both build that string with two uppercase digits per byte, so the byte
        /// order and letter case must stay the same on both sides for the values to match.
        /// </summary>
        [DllImport("vbntsvc5.dll", EntryPoint = "CRC32")]
        public static extern Int32 CRC32(string strHexString);
        /// <summary>
        /// Must succeed before any other STK_ call. The constructor passes 0 for the window handle
        /// and null for the file name, and the class treats every import's uint result as success
        /// only when it is 0.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_Init(int hWnd, [MarshalAs(UnmanagedType.LPStr)] string szFileName);
        [DllImport("STKCom.dll")]
        public static extern uint STK_Exit();
        /// <summary>
        /// Parity, ByteSize and StopBits go across as raw bytes; both open paths in this class call
        /// it with 115200 baud and 0, 8, 0, which matches the RF_Settings string.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_OpenVCP([MarshalAs(UnmanagedType.LPStr)]string szPortName, uint dwBaudRate, byte Parity, byte ByteSize, byte StopBits);
        [DllImport("STKCom.dll")]
        public static extern uint STK_CloseVCP();
        [DllImport("STKCom.dll")]
        public static extern uint STK_WriteVCP(ref byte pData0, uint dwLength);
        /// <summary>
        /// Called after every successful open and before every rewrite of the full register set;
        /// the callers pause 4 ms after it before the next command.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_reset();
        [DllImport("STKCom.dll")]
        public static extern uint STK_getStateCC1101(ref byte bState);
        [DllImport("STKCom.dll")]
        public static extern uint STK_setStateCC1101(byte bCommandStrobe);
        /// <summary>
        /// The register address and the content are both passed by reference; ReadSyncWord sets the
        /// address and reads the content back from the second argument.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_getRegisterCC1101(ref byte bRegAddress

            , ref byte bRegContent);
        [DllImport("STKCom.dll")]
        public static extern uint STK_setRegisterCC1101(byte bRegAddress, byte bRegValue);
        [DllImport("STKCom.dll")]
        public static extern uint STK_getAllRegistersCC1101(ref byte pRegisterDump0);
        /// <summary>
        /// Each ref byte parameter here receives the first element of a managed byte array, so the
        /// native side gets a pointer to the array start and walks the following bytes. The array
        /// must be at least as long as the DLL expects; the built-in table passed here has 47
        /// bytes.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_setAllRegistersCC1101(ref byte pRegisterSet0);
        [DllImport("STKCom.dll")]
        public static extern uint STK_setFIFOCC1101(ref byte pFIFOContent0, byte bLength);
        [DllImport("STKCom.dll")]
        public static extern uint STK_sendPacketCC1101FIFO();
        /// <summary>
        /// Loads a length-prefixed packet for the next send; STK_sendPacketBuffer then transmits
        /// it, so SendRawPacket and SendPacketAnswer call the two in that order.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_setNextRFPacket(ref byte pData0, UInt16 wLength);
        [DllImport("STKCom.dll")]
        public static extern uint STK_sendPacketBuffer();
        [DllImport("STKCom.dll")]
        public static extern uint STK_startReceiveCC1101();
        /// <summary>
        /// Every caller of the two WOR burst imports passes 0x10 as address, 0x03 as header and
        /// 1800 as packet count; only the payload and its length vary.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_sendWORBurst(byte bAddress, byte bHeader, UInt16 wPacketCount, ref byte pData0, UInt16 wLength);
        /// <summary>
        /// Sends, then waits up to dwMilliseconds and writes any reply into pRecvData0.
        /// WaitForPhyAck and SetNextReceiveOk are forwarded from the caller's flags, and the
        /// callers provide a 300-byte receive buffer.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_sendWORBurstAndWait(byte bAddress, byte bHeader, UInt16 wPacketCount, ref byte pData0, UInt16 wLength, uint dwMilliseconds, ref byte pRecvData0, bool WaitForPhyAck, bool SetNextReceiveOk);
        /// <summary>
        /// Every call in this class passes 8 as wLength, so arrays given to SetPATableCC1101 or
        /// OpenPortNameAndInit need at least eight elements.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_setPATABLECC1101(ref byte pData0, UInt16 wLength);
        [DllImport("STKCom.dll")]
        public static extern uint STK_getPATABLECC1101(ref byte bRegContent0);
        /// <summary>
        /// Fills three bytes, which GetFWVersion formats as dotted decimal.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_getFWVersion(ref byte pVersion0);
        /// <summary>
        /// Fills sixteen bytes, which GetProductionData decodes.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_getProductionData(ref byte pData0);
        [DllImport("STKCom.dll")]
        public static extern uint STK_AutoSetNextReceive(bool AutoSetNextReceive);
        [DllImport("STKCom.dll")]
        public static extern uint STK_GetAutoSetNextReceive(ref bool AutoSetNextReceive);
        [DllImport("STKCom.dll")]
        public static extern uint STK_WaitingForReturnData(bool WaitingForReturnData);
        [DllImport("STKCom.dll")]
        public static extern uint STK_GetWaitingForReturnData(ref bool WaitingForReturnData);
        /// <summary>
        /// BeepModeOn discards this status.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_BeepModeOn(bool BeepModeOn);
        // für die CC1100 Firmware 1.5 und größer !
        [DllImport("STKCom.dll")]
        public static extern uint STK_GetWaitingForSTX(ref bool WaitingForSTX);
        /// <summary>
        /// GetReceiveErrCnt ignores the status and returns whatever count this call writes.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_GetReceiveErrCnt(ref UInt32 ReceiveErrCnt);
        [DllImport("STKCom.dll")]
        public static extern uint STK_SetRFPacketAndSendAndWait(ref byte pData0, UInt16 wLength, uint dwMilliseconds, ref byte pRecvData0, bool WaitForPhyAck, bool SetNextReceiveOk);
        /// <summary>
        /// Blocks up to dwMilliseconds for one packet and writes it into pRecvData0, length byte
        /// first. ReceiveThread passes a 256-byte buffer, which holds a length byte of up to 255
        /// plus that many bytes.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_startReceiveAndWait(uint dwMilliseconds, ref byte pRecvData0);
        /// <summary>
        /// CancelReceive forwards this status unchanged.
        /// </summary>
        [DllImport("STKCom.dll")]
        public static extern uint STK_CancelReceive();
        #endregion Importe
        #endregion STKCom.Dll Importe & Konstanten
        #region Delegates + Events

        /// <summary>
        /// Signature of DataReceived. ReceiveThread always passes 255 as bProCmd and echoes its
        /// HandleReceivedPackets flag. bRecvData1 is the length-prefixed received buffer, and
        /// bRecvData2 is a second 256-byte buffer that is cleared but never filled.
        /// </summary>
        public delegate void DataReceivedEventHandler(uint dwRes, byte bProCmd, bool HandleReceivedPackets, byte[] bRecvData1, byte[] bRecvData2);

        /// <summary>
        /// Raised on the receive thread, so a Windows Forms handler has to marshal to the UI thread
        /// itself. The arrays it receives are reused and cleared at the start of the next receive,
        /// so a handler that keeps them must copy their contents. StartReceiveThread refuses to
        /// start without a handler because ReceiveThread invokes it directly.
        /// </summary>
        public event DataReceivedEventHandler DataReceived;

        public delegate void DataSendEventHandler(uint dwRes, byte[] bSendData);

        /// <summary>
        /// Raised by SendPacketAnswer and SendPacketAnswer2 after each STK_sendPacketBuffer call,
        /// whether the call succeeded or not, with its status and the exact bytes sent. A failure
        /// in STK_setNextRFPacket returns before the event. Both helpers run on the receive thread
        /// and inside SendRawPacketWaitPhyAckAndData, so the event can come from either thread.
        /// </summary>
        public event DataSendEventHandler DataSend;

        #endregion Delegates + Events
        #region Attribute
        /// <summary>
        /// Acts as an initialised marker: it is set after STK_Init succeeds and cleared by CleanUp,
        /// which returns early when it is already null, so STK_Exit runs at most once per instance.
        /// </summary>
        private Microsoft.VisualBasic.Devices.Clock VBClock = null;
        /// <summary>
        /// Receive loop started by StartReceiveThread. CleanUp aborts it if it is still running,
        /// and StartReceiveThread allows a new one only when this is null or Stopped.
        /// </summary>
        private System.Threading.Thread RecvThread = null;
        /// <summary>
        /// Reply timeout used by the RF_Output setter and set through RF_WaitTimeout; it starts at
        /// 0.
        /// </summary>
        private UInt32 _RF_WaitTimeout;
        /// <summary>
        /// When false, both SendRawPacketWaitPhyAck methods return false without sending,
        /// ClipByteArrayData writes nothing, and ReceiveThread neither acknowledges nor answers
        /// packets.
        /// </summary>
        private bool _RFStickTest;
        /// <summary>
        /// Selects the WOR burst path for sends made through RF_Output.
        /// </summary>
        private bool _RF_SendWithWOR;
        /// <summary>
        /// Set to true only after a full successful open sequence and cleared by ClosePortName; the
        /// send methods do not check it before calling the DLL.
        /// </summary>
        private bool _RF_PortNameOpen;
        /// <summary>
        /// Forwarded as SetNextReceiveOk to the send-and-wait imports.
        /// </summary>
        private bool _RF_SetNextReceiveOk;
        #endregion Attribute

        /// <summary>
        /// Throws when STK_Init returns a non-zero status, so a constructed instance has an
        /// initialised driver; VBClock is set only after that call succeeds.
        /// </summary>
        public STKCom2Dll()
        {
            if (VBClock != null) return;
            uint dwRes = STKCom2Dll.STK_Init(0, null);
            if (dwRes != 0)
            {
                throw (new Exception("Error initialising STKCom.dll"));
            }
            VBClock = new Microsoft.VisualBasic.Devices.Clock();
        }
        /// <summary>
        /// Register block that FindPortNameAndOpenX writes to every candidate port during its
        /// probe. It has 47 bytes: the first is marked as length by its own comment, and the rest
        /// carry register-name annotations. OpenPortNameAndInit and SetAllRegisterCC1101 take the
        /// caller's array in its place.
        /// </summary>
        readonly Byte[] STK_CC1101_WRITE_REGISTERS_180k = new Byte[]
	    {
		    	6,		// Länge
		// 602
			46,		// IOCFG2	0x0B	
			0x00,		// IOCFG1	0x0C	
			0x01,		// IOCFG0	0x0D	
			0xD3,		// no use	0x0E	
			0x91,		// no use	0x0F	
			0xFF,		// FIFOTHR	0x10	
		// 609
			0xA4,		// SYNC1	0x11	
			0x45,		// SYNC0	0x12	
			0x00,		// PKTLEN	0x13	
		// 557			
			0x00,		// PKTCTRL1	0x14	
			0x0A,		// PKTCTRL0	0x15	
			0x00,		// ADDR		0x16	
			0x21,		// CHANNR	0x17	
		// 938									
			0x65,		// FSCTRL1	0x18	
			0x6A,		// FSCTRL0	0x19	
		// 868			
			0x3C,		// FREQ2	0x1A	
			0xC6,		// FREQ1	0x1B	
			0x16,		// FREQ0	0x1C	

			0x32,		// MDMCFG4	0x1D	
			0xF8,		// MDMCFG3	0x1E	
			0x56,		// MDMCFG2	0x1F	
			0x07,		// MDMCFG1	0x20	
			0x00,		// MDMCFG0	0x21	
		// 921						
			0x18,		// DEVIATN	0x22	
		// 779
			0x1D,		// MCSM2	0x23	
			0x1C,		// MCSM1	0x24	
			0x07,		// MCSM0	0x25	
		// 611			
			0x05,		// FOCCFG	0x26	
			0xB3,		// BSCFG	0x27	
			0x87,		// AGCTRL2	0x28	
			0x6B,		// AGCTRL1	0x29	
			0xF8,		// AGCTRL0	0x2A	
		// 625						
			0xB6,		// WOREVT1	0x2B	
			0x17,		// WOREVT0	0x2C	
			0xEA,		// WORCTRL	0x2D	
		// 618
			0x2A,		// FREND1	0x2E	
			0x00,		// FREND0	0x2F	
			0x1F,		// FSCAL3	0x30
			0x41,		// FSCAL2	0x31	
			0x00,		// FSCAL1	0x32	
			0x59,		// FSCAL0	0x33	
			0x7F,		// RCCTRL1	0x34	
			0x3F,		// RCCTRL0	0x35	
		// 
			0x88,		// FSTEST	0x36	
			0x31,		// PTEST	0x37	
        	0x09		// AGCTEST	0x38	
    	};
        /// <summary>
        /// Eight-byte PA table written by FindPortNameAndOpenX; its size matches the fixed wLength
        /// of 8 used by every PA-table call.
        /// </summary>
        readonly Byte[] STK_CC1101_PATABLE8_3 = new Byte[]
        {
            0x19, 0x23, 0x33,
            0x27, 0x8F, 0x3C,
            0x52, 0x8C
        };
        /// <summary>
        /// Cached sync word, seeded with 0xD391 and replaced after every successful ReadSyncWord or
        /// WriteSyncWord. SendPacketAnswer2 copies it into reply headers, low byte first.
        /// FindPortNameAndOpenX does not touch it, so after that open the cache keeps whatever it
        /// held before.
        /// </summary>
        UInt16 wSyncWord = 0xD391;

        /// <summary>
        /// Fixed description of the serial setup; the RF_Settings setter ignores assignments.
        /// </summary>
        string _RF_Settings = "115200,n,8,1";
        /// <summary>
        /// SendRawPacketWaitPhyAckAndData appends received bytes here as characters, and the
        /// RF_Input getter drains them.
        /// </summary>
        StringBuilder _RF_Input = new StringBuilder();
        /// <summary>
        /// Eight hex digits of the last RF_Output failure code, cleared when read through
        /// RF_ResultHexErrNr8.
        /// </summary>
        string _RF_ResultHexErrNr8 = "";

        /// <summary>
        /// A second call returns at once because VBClock is already null.
        /// </summary>
        public void CleanUp()
        {
            if (VBClock == null) return;
            if (RecvThread != null)
            {
                // A finished thread is left as is, and a running one gets Abort. Either way the
                // reference is then dropped, so a later StartReceiveThread can create a new
                // thread.
                if (RecvThread.ThreadState != System.Threading.ThreadState.Stopped)
                    RecvThread.Abort();
                RecvThread = null;
            }
            VBClock = null;
            // The STK_Exit status is discarded.
            uint dwRes = STK_Exit();
        }

        /// <summary>
        /// Returns false with the code 0x03005002 when this instance has no open port, without
        /// calling the DLL; otherwise the result reflects STK_CloseVCP.
        /// </summary>
        public bool ClosePortName(ref uint dwRes)
        {
            if (_RF_PortNameOpen == false)
            {
                dwRes = 0x03005002;
                return false;
            }
            dwRes = STK_CloseVCP();
            // The flag is cleared even when STK_CloseVCP reports an error, so a later call returns
            // the not-open code rather than trying the close again.
            _RF_PortNameOpen = false;
            return dwRes == 0 ? true : false;
        }

        /// <summary>
        /// Read-only in effect: the empty setter discards assignments.
        /// </summary>
        public bool PortNameOpen
        {
            get
            {
                return _RF_PortNameOpen;
            }
            set { }
        }

        /// <summary>
        /// Open sequence: STK_OpenVCP at 115200 baud, reset, the full register set from
        /// bRegValues47, eight PA-table bytes from bPATable8, then the sync word through
        /// WriteSyncWord. dwRes keeps the status of the first failing step, and once the port is
        /// open every later failure calls STK_CloseVCP before returning false. PortNameOpen becomes
        /// true only when every step succeeded.
        /// </summary>
        public bool OpenPortNameAndInit(string PortName, byte[] bRegValues47, byte[] bPATable8, ref uint dwRes, UInt16 SyncWord)
        {
            try
            {
                dwRes = STK_OpenVCP(PortName, 115200, 0, 8, 0);
                // Nothing is open yet at this point, so no close is needed.
                if (dwRes != 0) return false;
                                                
                // A 4 ms pause separates consecutive native commands here, repeated after the
                // reset and the register write.
                Thread.Sleep(4);

                dwRes = STK_reset();
                if (dwRes != 0)
                {
                    STK_CloseVCP();
                    return false;
                }

                Thread.Sleep(4);

                // bRegValues47 must be non-null and non-empty for the [0] access; otherwise the
                // exception becomes the code 0x03005001 in the catch below.
                dwRes = STK_setAllRegistersCC1101(ref bRegValues47[0]);
                if (dwRes != 0)
                {
                    STK_CloseVCP();
                    return false;
                }

                Thread.Sleep(4);

                dwRes = STK_setPATABLECC1101(ref bPATable8[0], 8);
                if (dwRes != 0)
                {
                    STK_CloseVCP();
                    return false;
                }

                // WriteSyncWord also updates the cached wSyncWord, which later replies put into
                // their headers.
                if (!WriteSyncWord(SyncWord, ref dwRes))
                {
                    STK_CloseVCP();
                    return false;
                }
            }
            catch (Exception ex)
            {
                string Error = ex.Message;
                // Any exception, including a bad array argument or a DllNotFoundException, ends
                // here with the code 0x03005001 and its message dropped.
                dwRes = 0x03005001;
                return false;
            }
            _RF_PortNameOpen = true;
            return true;
        }

        /// <summary>
        /// Runs the same search with no ports excluded.
        /// </summary>
        public bool FindPortNameAndOpen(ref string PortName)
        {
            return FindPortNameAndOpenX(ref PortName, null);
        }

        /// <summary>
        /// Searches the system's serial ports from the highest number down for one that accepts the
        /// init sequence and the probe packet, using the built-in register and PA tables. On
        /// success PortName holds the port, PortNameOpen is true and the stick has been reset after
        /// the probe. If no port passes, PortName becomes "COM?". A PA-table failure stops the
        /// search at once and leaves PortName at the port being tried.
        /// </summary>
        public bool FindPortNameAndOpenX(ref string PortName, string[] PortNamesToExclude)
        {
            string[] sp = SerialPort.GetPortNames();
            // With no ports at all the method returns before touching PortName.
            if (sp.Length < 1) return false;

            SerialPort spCs = new SerialPort();

            // Three-byte probe, a length byte of 2 followed by two bytes, sent through
            // STK_setNextRFPacket to confirm that the stick accepts packets.
            byte[] bSendData = new byte[] { 0x02, 0x7D, 0x7E };
            int xExcludeIndex;

            byte[] Porti = new byte[sp.Length];
            int i;
            for (i = 0; i < sp.Length; i++)
            {
                // The sort key is the number after the first three characters, parsed by Val; for
                // example "COM12" gives 12.
                Porti[i] = (byte)Conversion.Val(sp[i].Substring(3));
            }

            // Array.Sort reorders sp by the numeric keys, so {"COM3","COM10","COM4"} becomes COM3,
            // COM4, COM10; a plain string sort would put COM10 before COM3.
            Array.Sort(Porti, sp);

            if (PortNamesToExclude == null)
                xExcludeIndex = 0;
            else
                xExcludeIndex = PortNamesToExclude.Length;

            // Walks the sorted list from the end, so in that example COM10 is tried first.
            for (i = sp.Length; i > 0; i--)
            {
                PortName = sp[i - 1];

                bool bExclude = false;
                if (xExcludeIndex > 0)
                {
                    // Uses an exact, case-sensitive name match, and the first hit marks the port
                    // as excluded.
                    for (int x = 0; x < xExcludeIndex; x++)
                    {
                        bExclude = (PortName == PortNamesToExclude[x]);
                        if (bExclude) break;
                    }
                }
                if (!bExclude)
                {
                    try
                    {
                        // The port is opened and closed through SerialPort, with 10 ms pauses,
                        // before the native open. If that throws, for example because another
                        // program holds the port, the catch below moves on to the next port.
                        spCs.PortName = PortName;
                        spCs.Open();
                        Thread.Sleep(10);
                        spCs.Close();
                        Thread.Sleep(10);

                        uint dwRes = STK_OpenVCP(PortName, 115200, 0, 8, 0);
                        // A port the driver cannot open is skipped.
                        if (dwRes != 0) continue;
                        //open OK
                        Thread.Sleep(4);

                        dwRes = STK_reset();
                        if (dwRes != 0)
                        {
                            STK_CloseVCP();
                            continue;
                        }

                        Thread.Sleep(4);

                        dwRes = STK_setAllRegistersCC1101(ref STK_CC1101_WRITE_REGISTERS_180k[0]);
                        if (dwRes != 0)
                        {
                            STK_CloseVCP();
                            continue;
                        }

                        Thread.Sleep(4);

                        // Unlike the other steps, a PA-table failure closes the port and ends the
                        // whole search with false instead of trying the next port.
                        dwRes = STK_setPATABLECC1101(ref STK_CC1101_PATABLE8_3[0], 8);
                        if (dwRes != 0)
                        {
                            dwRes = STK_CloseVCP();
                            return false;
                        }

                        Thread.Sleep(4);

                        // A successful probe is the only way the search returns true; a failed
                        // probe falls through to the next port.
                        dwRes = STK_setNextRFPacket(ref bSendData[0], 3);
                        if (dwRes == 0)
                        {
                            // Packet To Send entsprechend dem RF_CCx1xx wurde verschickt
                            STK_reset();
                            _RF_PortNameOpen = true;
                            return true;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions are dropped so that one bad port does not stop the search.
                        string Erg = ex.Message;
                    }
                }
            }
            PortName = "COM?";
            return false;
        }

        /// <summary>
        /// Formats the three version bytes as decimal numbers joined by dots, so {1, 5, 3} gives
        /// "1.5.3". On a DLL error it returns false and leaves RFStickVersion unchanged.
        /// </summary>
        public bool GetFWVersion(ref string RFStickVersion)
        {
            uint dwRes;
            byte[] bData = new byte[3];
            dwRes = STK_getFWVersion(ref bData[0]);
            if (dwRes != 0) return false;
            RFStickVersion =
                string.Format("{0:D}.{1:D}.{2:D}",
                bData[0], bData[1], bData[2]);
            return true;
        }

        /// <summary>
        /// Turns the sixteen bytes into a labelled string after reducing each byte to one hex digit
        /// as below; on a DLL error it returns false and leaves RFStickProdData unchanged.
        /// </summary>
        public bool GetProductionData(ref string RFStickProdData)
        {
            uint dwRes;
            byte[] bData = new byte[16];
            dwRes = STK_getProductionData(ref bData[0]);
            if (dwRes != 0) return false;
            for (byte i = 0; i < 16; i++)
            {
                // Bytes 48 to 63 (characters '0' to '?') become 0 to 15 and print as one hex
                // digit; any other byte becomes 0xFF and prints as FF. For example, 0x31 and 0x3A
                // become 1 and A, so the first field reads HW:1.A.
                if (bData[i] < 48) { bData[i] = 0xFF; }
                else if (bData[i] > 63) { bData[i] = 0xFF; }
                else bData[i] -= 48;
            }
            // Two-digit fields print with no separator, so bytes 4 and 5 holding '2' and '4' give
            // YR:24.
            RFStickProdData =
                string.Format("HW:{0:X}.{1:X} - ", bData[0], bData[1]);
            RFStickProdData +=
                string.Format("FW:{0:X}.{1:X} - ", bData[2], bData[3]);
            RFStickProdData +=
                string.Format("YR:{0:X}{1:X} - ", bData[4], bData[5]);
            RFStickProdData +=
                string.Format("KW:{0:X}{1:X} - ", bData[6], bData[7]);
            RFStickProdData +=
                string.Format("NR:{0:X}{1:X} - ", bData[8], bData[9]);
            RFStickProdData +=
                string.Format("SNR:{0:X}{1:X}{2:X}{3:X}{4:X}{5:X}",
                bData[10], bData[11], bData[12], bData[13], bData[14], bData[15]);
            return true;
        }

        /// <summary>
        /// Thin wrapper that returns true exactly when STK_setRegisterCC1101 returns 0.
        /// </summary>
        public bool SetRegisterCC1101(byte bRegAddress, byte bRegValue, ref uint dwRes)
        {
            dwRes = STK_setRegisterCC1101(bRegAddress, bRegValue);
            return dwRes == 0 ? true : false;
        }

        /// <summary>
        /// Resets the stick, waits 4 ms and rewrites the whole register block from bRegValues47;
        /// this method does not resend the PA table or the sync word. On failure dwRes holds the
        /// status of the step that failed.
        /// </summary>
        public bool SetAllRegisterCC1101(byte[] bRegValues47, ref uint dwRes)
        {
            dwRes = STK_reset();
            if (dwRes != 0)
            {
                return false;
            }

            Thread.Sleep(4);

            dwRes = STK_setAllRegistersCC1101(ref bRegValues47[0]);
            if (dwRes != 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Writes eight bytes from bPATable8, which therefore needs at least eight elements.
        /// </summary>
        public bool SetPATableCC1101(byte[] bPATable8, ref uint dwRes)
        {
            dwRes = STK_setPATABLECC1101(ref bPATable8[0], 8);
            if (dwRes != 0)
            {
                return false;
            }

            return true;
        }

        #region Hilfsfunktionen 
        //--------------------------------------------------------------------------
        //          ALLE Funktionen die beim RF-EXE funktionieren
        //          aber nicht in der dll sind !!!
        //--------------------------------------------------------------------------
        private string hex0(int value, int Length)
        {
            // Pads the Conversion.Hex output with zeros and keeps the rightmost Length characters:
            // hex0(5, 2) gives "05" and hex0(255, 2) gives "FF". A negative int comes out in
            // eight-digit two's-complement form, so hex0(-1, 8) gives "FFFFFFFF". A number with
            // more digits than Length is cut from the left.
            if (Length < 1) { Length = 1; }
            String hStr = Conversion.Hex(value);
            return Strings.Right(new string('0', Length) + hStr, Length);
        }

        /// <summary>
        /// One-based substring via Strings.Mid; an exception, such as one for a Start below 1,
        /// returns "" instead of propagating.
        /// </summary>
        private String Mid(String str, int Start, int Length)
        {
            String res = "";
            try
            {
                res = Strings.Mid(str, Start, Length);
            }
            catch (Exception ex)
            {
                string errmsg = ex.Message;
            }
            return res;
        }

        /// <summary>
        /// Zero-pads a decimal number to count digits by keeping the last count characters: str0(7,
        /// 3) builds "0007" and returns "007", and str0(1234, 3) returns "234".
        /// </summary>
        private string str0(int v, int count)
        {
            if (count < 1) { count = 1; }
            string erg = new string('0', count) + v.ToString();
            int idx = erg.Length;
            return Mid(erg, idx - count + 1, count);
        }

        /// <summary>
        /// Parses hex digits through Val with an "&amp;H" prefix and keeps the low byte, so "1A"
        /// gives 26; any exception yields 0.
        /// </summary>
        private byte valHexStrB(string bytestr)
        {
            byte bres = 0;
            try
            {
                bres = (byte)((uint)(Conversion.Val("&H" + bytestr)) & 0xff);
            }
            catch (Exception ex)
            {
                string errmsg = ex.Message;
            }
            return bres;
        }

        /// <summary>
        /// Parses a hex string the same way into an Int32 for comparison with the CRC32 result; any
        /// exception yields 0.
        /// </summary>
        private Int32 valHexStrI(string hexstr)
        {
            int ires = 0;
            try
            {
                ires = (int)((int)(Conversion.Val("&H" + hexstr)) & 0xffffffff);
            }
            catch {
            }    
            return ires;
        }

        #region Methoden

        /// <summary>
        /// Copies a timestamped hex dump of a length-prefixed buffer to the clipboard, only when
        /// RFStickTest is on. A length byte n greater than 0 dumps n + 1 bytes, including the
        /// length byte itself; n = 0 dumps none. For {2, 0x25, 0x01} the data line reads "02 25
        /// 01", with a space after every byte but the last.
        /// </summary>
        private void ClipByteArrayData(byte[] bValue)
        {
            if (_RFStickTest == false) return;
            int dlgLen = bValue[0];
            if (dlgLen > 0) { dlgLen++; }

            StringBuilder sb = new StringBuilder();

            String lstr;
            DateTime dt = DateTime.Now;
            // The timestamp is the local DateTime text, then "::", then the milliseconds padded to
            // three digits by str0.
            lstr = dt.ToString() + "::" + str0(DateTime.Now.Millisecond, 3) + ": ";
            sb.Append(lstr); sb.AppendLine(dlgLen.ToString() + " Zeichen wurden empfangen");
            sb.Append(lstr); sb.Append("Data: ");
            int i;
            for (i = 0; i < dlgLen; i++)
            {
                sb.Append(hex0(bValue[i], 2));
                if (i < bValue[0]) sb.Append(" ");
            }
            sb.AppendLine("");
            try
            {
                // The clipboard contents are replaced, not appended to. Any exception, such as one
                // from a thread that is not STA, is swallowed.
                Clipboard.Clear();
                Clipboard.SetText(sb.ToString());

            }
            catch (Exception ex)
            {
                string errmsg = ex.Message;
            }
        }
        #endregion Methoden
        #endregion Hilfsfunktionen
        #region RF_ Eigenschaften
        /// <summary>
        /// Both send-and-wait methods forward this value as SetNextReceiveOk.
        /// </summary>
        public bool RF_SetNextReceiveOk
        {
            get
            {
                return _RF_SetNextReceiveOk;
            }
            set
            {
                _RF_SetNextReceiveOk = value;
            }
        }

        /// <summary>
        /// The setter discards assignments, so the value stays fixed.
        /// </summary>
        public string RF_Settings
        {
            get
            {
                return _RF_Settings;
            }
            set { }
        }

        /// <summary>
        /// Reading returns everything collected since the last read and empties the buffer, so two
        /// reads in a row give the data and then an empty string.
        /// </summary>
        public string RF_Input
        {
            get
            {
                string RF_Input = _RF_Input.ToString();
                _RF_Input.Remove(0, _RF_Input.Length);
                return RF_Input;
            }
            set { }
        }

        /// <summary>
        /// Stored as uint: assigning -1 stores 4294967295, which the getter casts back to -1.
        /// </summary>
        public int RF_WaitTimeout
        {
            get
            {
                return (int)_RF_WaitTimeout;
            }
            set
            {
                _RF_WaitTimeout = (uint)value;
            }
        }

        /// <summary>
        /// Read-and-clear: the first read after a failed RF_Output returns the code, and later
        /// reads return an empty string until another failure.
        /// </summary>
        public string RF_ResultHexErrNr8
        {
            get
            {
                string r = _RF_ResultHexErrNr8;
                _RF_ResultHexErrNr8 = "";
                return r;
            }
            set
            {
                _RF_ResultHexErrNr8 = value;
            }
        }

        public bool RF_SendWithWOR
        {
            get { return _RF_SendWithWOR; }
            set { _RF_SendWithWOR = value; }
        }

        /// <summary>
        /// Write-only in effect: the getter returns "" and assigning a string sends it. Each
        /// character becomes one byte through Strings.Asc masked to the low eight bits. The bytes
        /// go to SendRawPacketWaitPhyAckAndData with RF_WaitTimeout and RF_SendWithWOR. A reply
        /// appears in RF_Input, and a failure is stored as eight hex digits in RF_ResultHexErrNr8.
        /// </summary>
        public string RF_Output
        {
            get
            {
                return "";
            }
            set
            {
                byte[] bValue;
                string tmpstr = value;
                int tLen = tmpstr.Length;
                bValue = new byte[tLen];
                int x; int ofs = 1;
                for (x = 0; x < tLen; x++)
                {
                    // Mid is one-based, which is why ofs starts at 1.
                    bValue[x] = (byte)((Strings.Asc(Mid(tmpstr, ofs++, 1))) & 0xff);
                }
                // The value stays 0xFFFFFFFF when the send method returns before calling the DLL,
                // as it does with RFStickTest off, and that case is reported as "FFFFFFFF".
                uint dwRes = 0xFFFFFFFF;

                if (!SendRawPacketWaitPhyAckAndData(bValue, bValue.Length, ref dwRes, _RF_WaitTimeout, _RF_SendWithWOR))
                {
                    // For example, a status of 0x1A is stored as "0000001A".
                    _RF_ResultHexErrNr8 = hex0((int)dwRes, 8);
                }
            }
        }

        public bool RFStickTest
        {
            get
            {
                return _RFStickTest;
            }
            set
            {
                _RFStickTest = value;
            }
        }

        #endregion RF_ Eigenschaften
        #region RF Funktionen
        /// <summary>
        /// The DLL status is discarded.
        /// </summary>
        public void BeepModeOn(bool xbool)
        {
            STK_BeepModeOn(xbool);
        }

        /// <summary>
        /// Reads register 0x04 as the high byte and 0x05 as the low byte and combines them, so 0xD3
        /// and 0x91 give 0xD391. SyncWord and the cache change only when both reads succeed; on
        /// failure dwRes holds the failing status.
        /// </summary>
        public bool ReadSyncWord(ref UInt16 SyncWord, ref uint dwRes)
        {
            byte RegAdr = 0x04;
            byte RegCon = 0xFF;
            dwRes = STK_getRegisterCC1101(ref RegAdr, ref RegCon);
            if (dwRes != 0)
            {
                return false;
            }
            RegAdr = 0x05;
            byte RegCon5 = 0xFF;
            dwRes = STK_getRegisterCC1101(ref RegAdr, ref RegCon5);
            if (dwRes != 0)
            {
                return false;
            }
            // Shifts the high byte up by eight and adds the low byte; the UInt16 casts keep the
            // result within 16 bits.
            SyncWord = RegCon;
            SyncWord = (UInt16)(SyncWord << 8);
            SyncWord = (UInt16)(SyncWord + RegCon5);
            wSyncWord = SyncWord;
            return true;
        }

        /// <summary>
        /// Writes the high byte to register 0x04 and then the low byte to 0x05, so 0xD391 goes out
        /// as 0xD3 and then 0x91. If the second write fails, the first has already been applied but
        /// wSyncWord keeps its old value.
        /// </summary>
        public bool WriteSyncWord(UInt16 SyncWord, ref uint dwRes)
        {
            byte RegAdr = 0x04; // SyncWord High
            byte RegCon = (byte)((SyncWord >> 8) & 0xff);
            dwRes = STK_setRegisterCC1101(RegAdr, RegCon);
            if (dwRes != 0)
            {
                return false;
            }
            RegAdr = 0x05;      // SyncWord Low
            byte RegCon5 = (byte)(SyncWord & 0xff);
            dwRes = STK_setRegisterCC1101(RegAdr, RegCon5);
            if (dwRes != 0)
            {
                return false;
            }
            wSyncWord = SyncWord;
            return true;
        }

        /// <summary>
        /// Sends bSendData with a length prefix and waits WAIT_PHY_ACK_TIMEOUT for a short reply,
        /// which CheckForPhyAck then validates; WaitForPhyAck goes to the DLL as false. It works
        /// only with RFStickTest on, and the payload needs at least four bytes because bValue[4] is
        /// read as the expected source address.
        /// </summary>
        public bool SendRawPacketWaitPhyAck(byte[] bSendData, int Length, ref uint dwRes, bool SendViaWOR)
        {
            if (_RFStickTest == false) return false;

            // + 1 für Länge !
            byte[] bValue = new byte[(Length + 1)];
            // + 1 weil auch Länge enthalten
            Array.Copy(bSendData, 0, bValue, 1, Length);

            // Framing shared by all raw senders: byte 0 holds the payload length and the payload
            // follows. A 5-byte payload becomes the 6 bytes {5, p0..p4} with wLength 6. A length
            // over 255 keeps only its low byte in the prefix.
            bValue[0] = (byte)(Length & 0xFF);

            byte[] bRecvBuf = new byte[300];
            UInt16 wLength = (UInt16)(Length + 1);
            bool WaitForPhyAck = false;
            if (SendViaWOR)
            {
                dwRes = STK_sendWORBurstAndWait(0x10, 0x03, 1800, ref bValue[0], wLength, WAIT_PHY_ACK_TIMEOUT, ref bRecvBuf[0], WaitForPhyAck, _RF_SetNextReceiveOk);
            }
            else
            {
                dwRes = STK_SetRFPacketAndSendAndWait(ref bValue[0], wLength, WAIT_PHY_ACK_TIMEOUT, ref bRecvBuf[0], WaitForPhyAck, _RF_SetNextReceiveOk);
            }

            // bValue[4] is payload byte 3, and the acknowledgement must echo it in its second
            // byte.
            byte SourceAddr = bValue[4];
            CheckForPhyAck(bRecvBuf, SourceAddr, ref dwRes);
            if (dwRes != 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Sends a framed packet and waits up to WaitTimeout for a reply, which it appends to
        /// RF_Input. Unless the reply is marked as an answer, it then sends a PHY acknowledgement
        /// back. Requires RFStickTest and a payload of at least four bytes for the source address
        /// at bValue[4].
        /// </summary>
        public bool SendRawPacketWaitPhyAckAndData(byte[] bSendData, int Length, ref uint dwRes, uint WaitTimeout, bool SendViaWOR)
        {
            if (_RFStickTest == false) return false;

            // + 1 für Länge !
            byte[] bValue = new byte[(Length + 1)];
            // + 1 weil auch Länge enthalten
            Array.Copy(bSendData, 0, bValue, 1, Length);

            bValue[0] = (byte)(Length & 0xFF);

            byte[] bRecvBuf = new byte[300];
            UInt16 wLength = (UInt16)(Length + 1);
            bool WaitForPhyAck = true;
            // Bit 0x04 of payload byte 1 turns off the wait for a PHY acknowledgement: a byte of
            // 0x44 gives 0x44 & 0x04 = 4, so WaitForPhyAck becomes false.
            if ((bValue[2] & 0x04) == 0x04) WaitForPhyAck = false;
            if (SendViaWOR)
            {
                dwRes = STK_sendWORBurstAndWait(0x10, 0x03, 1800, ref bValue[0], wLength, WaitTimeout, ref bRecvBuf[0], WaitForPhyAck, _RF_SetNextReceiveOk);
            }
            else
            {
                dwRes = STK_SetRFPacketAndSendAndWait(ref bValue[0], wLength, WaitTimeout, ref bRecvBuf[0], WaitForPhyAck, _RF_SetNextReceiveOk);
            }
            if (dwRes != 0)
            {
                return false;
            }
            int i;
            // The reply's length byte and then that many bytes are appended as characters via
            // Strings.Chr, so RF_Input holds the framed reply including its prefix.
            int le = bRecvBuf[0];
            _RF_Input.Append(Strings.Chr(bRecvBuf[0]));
            for (i = 1; i <= le; i++)
            {
                _RF_Input.Append(Strings.Chr(bRecvBuf[i]));
            }

            bool bAnswer = false;
            // The same 0x04 bit, here in byte 2 of the reply, marks a reply that needs no
            // acknowledgement. Otherwise a PHY ack goes, without the 8 ms delay, to the source
            // address taken from the sent packet.
            if ((bRecvBuf[2] & 0x04) == 0x04) bAnswer = true;
            if (!bAnswer)
            {
                byte SourceAddr = bValue[4];
                // A failed ack makes the whole call fail, even though the reply has already been
                // added to RF_Input.
                SendPhyAck(SourceAddr, ref dwRes, false);
                if (dwRes != 0)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Sends a framed packet without waiting, either as a WOR burst or by loading the packet
        /// buffer and transmitting it. Unlike the waiting variants, it does not check RFStickTest
        /// and reads no payload bytes.
        /// </summary>
        public bool SendRawPacket(byte[] bSendData, int Length, ref uint dwRes, bool SendViaWOR)
        {
            // + 1 für Länge !
            byte[] bValue = new byte[(Length + 1)];
            // + 1 weil auch Länge enthalten
            Array.Copy(bSendData, 0, bValue, 1, Length);

            bValue[0] = (byte)(Length & 0xFF);

            UInt16 wLength = (UInt16)(Length + 1);
            if (SendViaWOR)
            {
                dwRes = STK_sendWORBurst(0x10, 0x03, 1800, ref bValue[0], wLength);
            }
            else
            {
                // A load failure returns its own status without transmitting.
                dwRes = STK_setNextRFPacket(ref bValue[0], wLength);
                if (dwRes != 0)
                {
                    return false;
                }
                dwRes = STK_sendPacketBuffer();
            }
            if (dwRes != 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Sends an already framed packet unchanged, so its first byte must be its length. A load
        /// failure is returned with 0xA000 ORed in and raises no DataSend. Otherwise DataSend
        /// reports the transmit status, and a transmit failure gets 0xB000 ORed in, so status 5
        /// becomes 0xB005.
        /// </summary>
        private bool SendPacketAnswer(byte[] bSendData, ref uint dwRes)
        {
            UInt16 Length = (UInt16)(bSendData.Length);
            dwRes = STK_setNextRFPacket(ref bSendData[0], Length);
            if (dwRes != 0)
            {
                dwRes |= 0xA000;
                return false;
            }
            dwRes = STK_sendPacketBuffer();
            bool Erg = (dwRes == 0);
            if (DataSend != null)
            {
                DataSend(dwRes, bSendData);
            }
            if (Erg) return true;
            dwRes |= 0xB000;
            return false;
        }

        /// <summary>
        /// Wraps an answer body in an eight-byte reply header. bSendData arrives in the
        /// canned-reply layout (length byte, then a body ending in a CRC and 13). Its length byte
        /// is dropped, the rest is copied to start at dOfs + 1, and bytes 0 to 7 are then written
        /// as the header. dOfs must be at least 7 so the header does not overwrite copied data;
        /// ReceiveThread passes 7.
        /// </summary>
        private bool SendPacketAnswer2(int dOfs, byte RFSequenceNo, byte[] bSendData, ref uint dwRes)
        {
            UInt16 Length = (UInt16)(bSendData.Length);
            byte[] bData = new byte[(dOfs + Length)];
            // With dOfs 7 and a 10-byte bSendData, bData has 17 bytes, and body bytes 1 to 9 land
            // at indices 8 to 16.
            Array.Copy(bSendData, 1, bData, dOfs + 1, Length - 1);

            // The new length byte counts everything after itself, which is 16 in that example.
            bData[0] = (byte)(((bData.Length) - 1) & 0xff);
            bData[1] = 0x80;  // Reply
            bData[2] = 0xC0;  // unicast + ackreq
            bData[3] = RFSequenceNo;  // Sequenz +1 vom Request
            bData[4] = 0x30;  // address Type
            // The sync word goes out low byte first, so the default 0xD391 gives 0x91 and then
            // 0xD3.
            bData[5] = (byte)(wSyncWord & 0xff);   // Low Address
            bData[6] = (byte)((wSyncWord >> 8) & 0xff);   // High address
            bData[7] = 0x00;  // Telegram Type

            // The whole bData array is sent, because dOfs + Length equals its size.
            dwRes = STK_setNextRFPacket(ref bData[0], (UInt16)(dOfs + Length));
            if (dwRes != 0)
            {
                dwRes |= 0xA000;
                return false;
            }
            // Error codes and DataSend reporting follow the same scheme as SendPacketAnswer.
            dwRes = STK_sendPacketBuffer();
            {
                bool Erg = (dwRes == 0);
                if (DataSend != null)
                {
                    DataSend(dwRes, bData);
                }
                if (Erg) return true;
            }
            dwRes |= 0xB000;
            return false;
        }

        /// <summary>
        /// Builds the three-byte acknowledgement {2, SourceAddr, 1} that CheckForPhyAck also
        /// accepts: length 2, the address, and a byte whose low two bits are 1. The optional 8 ms
        /// sleep comes before sending, and dwRes is reset to 0 first so that it reflects only this
        /// send.
        /// </summary>
        private bool SendPhyAck(byte SourceAddr, ref uint dwRes, bool SleepBefore)
        {
            if (SleepBefore)
            {
                Thread.Sleep(8);
            }
            byte[] bValue = new byte[] { 2, SourceAddr, 1 };
            dwRes = 0;
            bool Erg = SendPacketAnswer(bValue, ref dwRes);
            return Erg;
        }

        /// <summary>
        /// Sends a fixed three-byte frame through SendPacketAnswer after an optional 8 ms sleep;
        /// its status stays in a local variable and only the bool result reaches the caller.
        /// </summary>
        private bool SendPhyNAck(bool SleepBefore)
        {
            if (SleepBefore)
            {
                Thread.Sleep(8);
            }
            byte[] bValue = new byte[] { 2, (byte)32, (byte)194 };
            uint dwRes = 0;
            bool Erg = SendPacketAnswer(bValue, ref dwRes);
            return Erg;
        }

        /// <summary>
        /// The DLL status is discarded; the count is set to 0 before the call.
        /// </summary>
        public uint GetReceiveErrCnt()
        {
            uint n = 0;
            STK_GetReceiveErrCnt(ref n);
            return n;
        }

        #region PhyAck / Telegram Check

        /// <summary>
        /// A non-zero DLL status is left unchanged, and the buffer is only dumped. With status 0,
        /// the reply must be {2, SourceAddr, x} with x &amp; 0x03 == 1. Any other reply sets dwRes
        /// to 0x3000FF00 | SourceAddr, for example 0x3000FF25 for address 0x25, and is dumped to
        /// the clipboard when RFStickTest is on.
        /// </summary>
        private void CheckForPhyAck(byte[] bRecvBuf, byte SourceAddr, ref uint dwRes)
        {
            if (dwRes != 0)
            {
                ClipByteArrayData(bRecvBuf);
                return;
            }
            if ((bRecvBuf[0] != 2) || (bRecvBuf[1] != SourceAddr) || ((bRecvBuf[2] & 0x03) != 1))
            {
                ClipByteArrayData(bRecvBuf);
                dwRes = 0x3000FF00u | SourceAddr;
            }
        }
        /// <summary>
        /// Computes the CRC32 over bytes 2 to dlgLen - 5 and stores it little-endian in bytes
        /// dlgLen - 4 to dlgLen - 1. With dlgLen 9 the CRC covers bytes 2 to 4 and fills bytes 5 to
        /// 8. The caller then writes 13 at index dlgLen, so bValue needs dlgLen + 1 elements.
        /// </summary>
        private void Insert_CRC32(ref byte[] bValue, int dlgLen)
        {
            String crcStr = "";
            int i; int h = dlgLen - 5;
            for (i = 2; i <= h; i++)
            {
                crcStr += hex0(bValue[i], 2);
            }
            // The bytes reach CRC32 as a string of uppercase hex pairs; for example 0x42, 0x01,
            // 0x00 become "420100".
            Int32 crc32 = CRC32(crcStr);
            // hex0 with 8 digits gives the full two's-complement form, even for a negative CRC.
            crcStr = hex0(crc32, 8);
            h += 1;
            // Mid(crcStr, 7, 2) is the last hex pair, the lowest byte, so the lowest byte is
            // stored first.
            bValue[h++] = (byte)(valHexStrB(Mid(crcStr, 7, 2)) & 0xff);
            bValue[h++] = (byte)(valHexStrB(Mid(crcStr, 5, 2)) & 0xff);
            bValue[h++] = (byte)(valHexStrB(Mid(crcStr, 3, 2)) & 0xff);
            bValue[h] = (byte)(valHexStrB(Mid(crcStr, 1, 2)) & 0xff);
        }

        /// <summary>
        /// Checks the CRC of a received telegram whose body starts at ofs. Bytes ofs + 2 to ofs +
        /// dlgLen - 5 are hashed, and the four bytes ending at ofs + dlgLen - 1 hold the CRC,
        /// lowest byte first. With ofs 7 and dlgLen 8, it hashes bytes 9 and 10 and compares them
        /// against bytes 11 to 14, the same layout Insert_CRC32 writes.
        /// </summary>
        private bool Check_CRC32(int ofs, byte[] bValue, int dlgLen)
        {
            String crcStr = "";
            int i; int h = ofs + (dlgLen - 5);
            for (i = ofs + 2; i <= h; i++)
            {
                crcStr += hex0(bValue[i], 2);
            }
            Int32 crc32, intVal;
            crc32 = CRC32(crcStr);
            // h now points at the last CRC byte, the highest one; reading downwards rebuilds the
            // big-endian hex string.
            h = h + 4;
            crcStr = hex0(bValue[h--], 2);
            crcStr += hex0(bValue[h--], 2);
            crcStr += hex0(bValue[h--], 2);
            crcStr += hex0(bValue[h], 2);
            // The comparison is on Int32, so a parse that yields 0 matches only a computed CRC of
            // 0.
            intVal = valHexStrI(crcStr);
            if (intVal == crc32)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Converts a raw two's-complement reading. Values of 128 and up are taken as raw - 256;
        /// the value is halved with truncation toward zero, offset by -72, and the sign is flipped
        /// into a byte. Raw 200 gives (-56)/2 - 72 = -100, returned as 100; raw 20 gives 10 - 72 =
        /// -62, returned as 62. Results range from 9 (raw 127) to 136 (raw 128).
        /// </summary>
        private byte IMST_CC1100_CalcRssiValueDbm(byte RSSI_dec)
        {
            // aus dem Manual vom CC1101, Table 48
            Int32 tmp;
            if (RSSI_dec >= 128)
            {
                tmp = ((-256 + RSSI_dec) / 2 - 72);
            }
            else
            {
                tmp = (RSSI_dec / 2 - 72);
            }
            byte result = (byte)((tmp * (-1)) & 0xff);
            return result;
        }
        #endregion PhyAck / Telegram Check
        #region ReceiveThread
        /// <summary>
        /// Settings boxed into the thread start argument and unpacked at the top of ReceiveThread.
        /// </summary>
        private struct ReceiveThreadParams
        {
            public uint dwMilliseconds;
            public bool HandleReceivedPackets;
            public bool ReSendRecvData;
        }
        /// <summary>
        /// Receives one packet at a time and reports it. With RFStickTest and HandleReceivedPackets
        /// on, it also sends a PHY acknowledgement. With ReSendRecvData also on, it then echoes the
        /// frame back unchanged or answers it, using canned replies for a fixed set of command
        /// telegrams and an RSSI report for new bodiless frames. LastSenderAddress and
        /// LastRFSequenceNumber persist across packets to tell new telegrams from repeats. The loop
        /// ends only when STK_startReceiveAndWait returns non-zero.
        /// </summary>
        private void ReceiveThread(object xpara)
        {
            ReceiveThreadParams para = (ReceiveThreadParams)xpara;
            uint dwMilliseconds = para.dwMilliseconds;
            bool HandleReceivedPackets = para.HandleReceivedPackets;
            bool ReSendRecvData = para.ReSendRecvData;

            byte[] BRecvBuf = new byte[256];
            byte[] ARecvBuf = new byte[256];
            uint dwRes;
            byte xProCmd;
            byte LastSenderAddress = 0;
            byte LastRFSequenceNumber = 0;
            byte SourceAddr;
            while (true)
            {
                // Both buffers are cleared before every receive, so bytes from a longer earlier
                // packet do not linger. ARecvBuf is never written and stays zero.
                Array.Clear(BRecvBuf, 0, BRecvBuf.Length);
                Array.Clear(ARecvBuf, 0, BRecvBuf.Length);
                xProCmd = 255;
                dwRes = 0;

                // Blocks up to dwMilliseconds; BRecvBuf receives the length byte and then the
                // packet.
                dwRes = STK_startReceiveAndWait(dwMilliseconds, ref BRecvBuf[0]);
                if (dwRes != 0)
                {
                    // A non-zero status is reported with the cleared buffers and ends the thread,
                    // after which StartReceiveThread can start a new one.
                    DataReceived(dwRes, xProCmd, HandleReceivedPackets, BRecvBuf, ARecvBuf);

                    return;
                }

                if (_RFStickTest == true)
                {
                    // In test mode every packet is reported before any acknowledgement or answer
                    // is sent.
                    DataReceived(dwRes, xProCmd, HandleReceivedPackets, BRecvBuf, ARecvBuf);

                    if (HandleReceivedPackets == true)
                    {
                        // Byte 4 of the frame is the address the acknowledgement goes to.
                        SourceAddr = BRecvBuf[4];

                        //** Architekturanpassung durch Nagware-Funktionalität für Sender 32er-Sind */
                        if ((BRecvBuf[0] == 7) & ((BRecvBuf[1] == 32) | (BRecvBuf[1] == 128)))
                        {
                            // A frame with a length byte of 7 that starts with 32 or 128 gets no
                            // PHY acknowledgement. SourceAddr 63, whether set here or received,
                            // skips the 10 ms pause below.
                            SourceAddr = 63;
                            Thread.Sleep(2);
                            dwRes = 0;
                        }
                        else
                        {
                            // Pauses 8 ms and then sends the acknowledgement; its status decides
                            // whether the frame is processed further.
                            SendPhyAck(SourceAddr, ref dwRes, true);
                        }

                        // With ReSendRecvData set, a frame is echoed or answered only after a
                        // successful acknowledgement (or the no-ack case above) and only when its
                        // length byte is non-zero.
                        if (ReSendRecvData == true)
                        {
                            if (dwRes == 0)
                            {
                                int Length = BRecvBuf[0];
                                if (Length > 0)
                                {
                                    if (SourceAddr != 63)
                                    {
                                        Thread.Sleep(10);
                                    }

                                    //** Telegrammverarbeitung */
                                    byte[] bValue = new byte[(Length + 1)];
                                    int j;
                                    // Copies the length byte plus Length bytes; Length is at most
                                    // 255, which fits the 256-byte buffer.
                                    for (j = 0; j <= Length; j++)
                                    {
                                        bValue[j] = BRecvBuf[j];
                                    }

                                    // The default is to echo the frame back unchanged; the command
                                    // branches clear this flag when they send their own reply or
                                    // decide to send nothing.
                                    bool ReSendTelegram = true;

                                    // Seven header bytes precede the telegram body, so after
                                    // subtracting them Length counts only body bytes; a length
                                    // byte of 15 leaves 8.
                                    const Byte xoffset = 7;
                                    Length -= xoffset;
                                    if (Length == 0)
                                    {
                                        // A frame with no body is new only if byte 1 is 0x80 or
                                        // 0x20, its sequence byte 3 differs from the last one
                                        // seen, and its sender byte 5 differs from the last
                                        // sender. Each stored value is updated as soon as its own
                                        // test passes: with last sequence 5 and sender 9, a frame
                                        // with sequence 6 from sender 9 stores 6 but still counts
                                        // as not new.
                                        bool bNewTelegram = (bValue[1] == 0x80) || (bValue[1] == 0x20);
                                        if (bNewTelegram) bNewTelegram = (bValue[3] != LastRFSequenceNumber);
                                        if (bNewTelegram) LastRFSequenceNumber = bValue[3];
                                        if (bNewTelegram) bNewTelegram = (bValue[5] != LastSenderAddress);
                                        if (bNewTelegram) LastSenderAddress = bValue[5];

                                        // Repeats and non-matching frames are sent back unchanged.
                                        if (!bNewTelegram)
                                        {
                                            dwRes = 0;
                                            SendPacketAnswer(bValue, ref dwRes);
                                        }
                                        else
                                        {
                                            // Reads register 0xF4 to get the raw value that
                                            // IMST_CC1100_CalcRssiValueDbm converts; if the read
                                            // fails, nothing is sent.
                                            byte REGADR = 0xF4;
                                            byte REGCON = 0;
                                            dwRes = STK_getRegisterCC1101(ref REGADR, ref REGCON);
                                            if (dwRes == 0)
                                            {
                                                byte bRSSIDESC = IMST_CC1100_CalcRssiValueDbm(REGCON);
                                                // The 9-byte report holds length 8, 0x30, the raw
                                                // register value, the frame's sequence byte, the
                                                // converted value, and then frame bytes 4 to 7.
                                                byte[] bValue2 = new byte[9];
                                                bValue2[0] = 8;
                                                bValue2[1] = 0x30;
                                                bValue2[2] = REGCON;
                                                bValue2[3] = bValue[3];
                                                bValue2[4] = bRSSIDESC;
                                                bValue2[5] = bValue[4];
                                                bValue2[6] = bValue[5];
                                                bValue2[7] = bValue[6];
                                                bValue2[8] = bValue[7];
                                                SendPacketAnswer(bValue2, ref dwRes);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // A frame with a body is new only if it has at least 8
                                        // body bytes, byte 1 is 0x30, the low two bits of byte 2
                                        // are clear, sequence byte 3 differs from the last one
                                        // (stored as soon as it does), and byte 4 is 0x80. The
                                        // sender address is not tracked on this path.
                                        bool bNewTelegram = (Length >= 8) && (bValue[1] == 0x30) && ((bValue[2] & 0x03) == 0);
                                        if (bNewTelegram) bNewTelegram = (bValue[3] != LastRFSequenceNumber);
                                        if (bNewTelegram) LastRFSequenceNumber = bValue[3];
                                        if (bNewTelegram) bNewTelegram = (bValue[4] == 0x80);

                                        if (!bNewTelegram)
                                        {
                                            dwRes = 0;
                                            SendPacketAnswer(bValue, ref dwRes);
                                        }
                                        else
                                        {
                                            // Command telegrams have 0x41 as the first body byte
                                            // and a command character as the second; the body
                                            // length decides which commands are accepted, and the
                                            // last body byte must be 13. Any other frame keeps
                                            // ReSendTelegram set and is echoed back.
                                            if (bValue[xoffset + 1] == 0x41)
                                            {
                                                if (Length == 8)
                                                {
                                                    if (bValue[xoffset + 8] == 13)
                                                    {
                                                        // Simulation Komandos
                                                        switch ((char)bValue[xoffset + 2])
                                                        {
                                                            // Each case first checks the telegram CRC and sends
                                                            // nothing at all if it fails. Otherwise it builds
                                                            // the reply from 0x61, the echoed command character,
                                                            // a fixed payload, the CRC from Insert_CRC32 and a
                                                            // closing 13, and sends it through SendPacketAnswer2
                                                            // with the sequence number just stored from the
                                                            // request.
                                                            case (char)0x42: // 'B' GetStatus Call  9
                                                            case (char)0x54: // 'T'
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    // dlgLen 9 gives a 10-byte reply: indices 0 to 4 as
                                                                    // set here, the CRC over bytes 2 to 4 in indices 5
                                                                    // to 8, and 13 at index 9.
                                                                    byte dlgLen = 9;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x01;
                                                                    bValue2[4] = 0x00;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            // Same scheme with dlgLen 11: the CRC covers bytes 2
                                                            // to 6 and is stored in 7 to 10.
                                                            case (char)0x45: // 'E' 11
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 11;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x03;
                                                                    bValue2[4] = 0x00;
                                                                    bValue2[5] = 0x03;
                                                                    bValue2[6] = 0x84;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            // dlgLen 14 leaves bytes 10 to 13 for the CRC, which
                                                            // is computed over bytes 2 to 9.
                                                            case (char)0x53: // 'S' 10
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 14;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x06;
                                                                    bValue2[4] = 0x00;
                                                                    bValue2[5] = 0x00;
                                                                    bValue2[6] = 0x01;
                                                                    bValue2[7] = 0x02;
                                                                    bValue2[8] = 0x03;
                                                                    bValue2[9] = 0x04;

                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            // 'L' and 'M' share one reply, with the CRC over
                                                            // bytes 2 to 11 stored in 12 to 15.
                                                            case (char)0x4C: // 'L' 13
                                                            case (char)0x4D: // 'M' 13
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 16;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x08;
                                                                    bValue2[4] = 0x00;
                                                                    bValue2[5] = 0x01;
                                                                    bValue2[6] = 0x02;
                                                                    bValue2[7] = 0x03;
                                                                    bValue2[8] = 0x04;
                                                                    bValue2[9] = 0x05;
                                                                    bValue2[10] = 0x06;
                                                                    bValue2[11] = 0x07;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            // The CRC covers bytes 2 to 8 and is stored in 9 to
                                                            // 12.
                                                            case (char)0x55: // 'U' 12
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 13;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x05;
                                                                    bValue2[4] = 0x00;
                                                                    bValue2[5] = 0x01;
                                                                    bValue2[6] = 0x02;
                                                                    bValue2[7] = 0x03;
                                                                    bValue2[8] = 0x04;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            // Unknown commands of this length get no reply at
                                                            // all, not an echo.
                                                            default:
                                                                ReSendTelegram = false;
                                                                break;
                                                        }
                                                    }
                                                }
                                                else if (Length == 9)
                                                {
                                                    // With nine body bytes the terminator sits at
                                                    // xoffset + 9.
                                                    if (bValue[xoffset + 9] == 13)
                                                    {
                                                        switch ((char)bValue[xoffset + 2])
                                                        {
                                                            case (char)0x43: // 'C'
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 15;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x07;
                                                                    bValue2[4] = 0x00;
                                                                    bValue2[5] = 0x03;
                                                                    bValue2[6] = 0x1F;
                                                                    bValue2[7] = 0x03;
                                                                    bValue2[8] = 0x20;
                                                                    bValue2[9] = 0x03;
                                                                    bValue2[10] = 0x21;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            // 'D' and 'F' get the same short reply; 'F' delays
                                                            // it first.
                                                            case (char)0x44: // 'D' SetPowerDown       9
                                                            case (char)0x46: // 'F' SetPowerDown       9
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                // 0x46 'F' ist für den Mode-Test im RF-Kanal
                                                                if ((char)bValue[xoffset + 2] == (char)0x46)
                                                                {
                                                                    // The delay is body byte 4 times 15 ms, so 4 gives
                                                                    // 60 ms and the maximum of 255 gives 3825 ms; the
                                                                    // receive loop is blocked during the delay.
                                                                    Thread.Sleep(bValue[xoffset + 4] * 15);
                                                                }
                                                                {

                                                                    byte dlgLen = 9;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x01;
                                                                    bValue2[4] = 0x00;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            default:
                                                                ReSendTelegram = false;
                                                                break;
                                                        }
                                                    }
                                                }
                                                else if (Length == 10)
                                                {
                                                    // With ten body bytes, 'G' replies with dlgLen 17
                                                    // (CRC over bytes 2 to 12, stored in 13 to 16) and
                                                    // 'K' with dlgLen 15.
                                                    if (bValue[xoffset + 10] == 13)
                                                    {
                                                        switch ((char)bValue[xoffset + 2])
                                                        {
                                                            case (char)0x47: // 'G' 15
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 17;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x08;
                                                                    bValue2[4] = 0x00;
                                                                    bValue2[5] = 0x00;
                                                                    bValue2[6] = 0x01;
                                                                    bValue2[7] = 0x02;
                                                                    bValue2[8] = 0x03;
                                                                    bValue2[9] = 0x04;
                                                                    bValue2[10] = 0x05;
                                                                    bValue2[11] = 0x06;
                                                                    bValue2[12] = 0x07;

                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            case (char)0x4B: // 'K' 14
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 15;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x07;
                                                                    bValue2[4] = 0x00;
                                                                    bValue2[5] = 0x01;
                                                                    bValue2[6] = 0x02;
                                                                    bValue2[7] = 0x03;
                                                                    bValue2[8] = 0x04;
                                                                    bValue2[9] = 0x05;
                                                                    bValue2[10] = 0x06;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            default:
                                                                ReSendTelegram = false;
                                                                break;
                                                        }
                                                    }
                                                }
                                                else if (Length == 11)
                                                {
                                                    // With eleven body bytes, 'A' and 'H' share the
                                                    // short dlgLen 9 reply.
                                                    if (bValue[xoffset + 11] == 13)
                                                    {
                                                        switch ((char)bValue[xoffset + 2])
                                                        {
                                                            case (char)0x41: // 'A' SetTxMode          9
                                                            case (char)0x48: // 'H' SetRxMode          9
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 9;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x01;
                                                                    bValue2[4] = 0x00;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            default:
                                                                ReSendTelegram = false;
                                                                break;
                                                        }
                                                    }
                                                }
                                                else if (Length == 12)
                                                {
                                                    // With twelve body bytes, only 'I' is answered.
                                                    if (bValue[xoffset + 12] == 13)
                                                    {
                                                        switch ((char)bValue[xoffset + 2])
                                                        {
                                                            case (char)0x49: // 'I' NeighbourhoodMode  9
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 9;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x01;
                                                                    bValue2[4] = 0x00;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            default:
                                                                ReSendTelegram = false;
                                                                break;
                                                        }
                                                    }
                                                }
                                                else if (Length == 13)
                                                {
                                                    // With thirteen body bytes, only 'R' is answered.
                                                    if (bValue[xoffset + 13] == 13)
                                                    {
                                                        switch ((char)bValue[xoffset + 2])
                                                        {
                                                            case (char)0x52: // 'R' SendReferenceMessage 9
                                                                if (!Check_CRC32(xoffset, bValue, Length))
                                                                {
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                                {
                                                                    byte dlgLen = 9;
                                                                    byte[] bValue2 = new byte[(dlgLen + 1)];
                                                                    bValue2[0] = dlgLen;
                                                                    bValue2[1] = 0x61;
                                                                    bValue2[2] = bValue[xoffset + 2];
                                                                    bValue2[3] = 0x01;
                                                                    bValue2[4] = 0x00;
                                                                    Insert_CRC32(ref bValue2, dlgLen);
                                                                    bValue2[dlgLen] = 13;
                                                                    dwRes = 0;
                                                                    SendPacketAnswer2(xoffset, LastRFSequenceNumber, bValue2, ref dwRes);
                                                                    ReSendTelegram = false;
                                                                    break;
                                                                }
                                                            default:
                                                                ReSendTelegram = false;
                                                                break;
                                                        }
                                                    }
                                                }
                                            }

                                            // Reached with ReSendTelegram still true when the
                                            // frame was not a recognised command telegram; the
                                            // whole frame goes back unchanged.
                                            if (ReSendTelegram)
                                            {
                                                dwRes = 0;
                                                SendPacketAnswer(bValue, ref dwRes);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                else if (HandleReceivedPackets == false)
                {
                    // Outside test mode, packets are reported only when HandleReceivedPackets is
                    // false; with it true they are received and dropped without an event.
                    DataReceived(dwRes, xProCmd, HandleReceivedPackets, BRecvBuf, ARecvBuf);
                }
            }
        }
        /// <summary>
        /// StartReceiveThread
        /// </summary>
        public bool StartReceiveThread(uint dwMilliseconds, bool HandleReceivedPackets, bool ReSendRecvData, ref uint dwRes)
        {
            // Both events must have handlers before the thread starts: 0x7DDDDDDD signals a
            // missing DataSend handler and 0x7EEEEEEE a missing DataReceived handler.
            if (DataSend == null)
            {
                dwRes = 0x7DDDDDDD;
                return false;
            }

            if (DataReceived == null)
            {
                dwRes = 0x7EEEEEEE;
                return false;
            }

            // Only one receive loop runs at a time: a previous thread in any state other than
            // Stopped yields Int32.MaxValue.
            if ((RecvThread != null) && (RecvThread.ThreadState != System.Threading.ThreadState.Stopped))
            {
                dwRes = Int32.MaxValue;
                return false;
            }

            // IsBackground is not set, so this foreground thread keeps the process alive until the
            // loop ends or CleanUp aborts it.
            RecvThread = new System.Threading.Thread(new ParameterizedThreadStart(ReceiveThread));

            ReceiveThreadParams para;
            para.dwMilliseconds = dwMilliseconds;
            para.HandleReceivedPackets = HandleReceivedPackets;
            para.ReSendRecvData = ReSendRecvData;

            // The struct is boxed as the start argument, and the method returns true as soon as
            // the thread has started, before any packet arrives.
            RecvThread.Start(para);
            return true;
        }
        #endregion ReceiveThread

        /// <summary>
        /// Forwards the STK_CancelReceive status and returns true only when it is 0.
        /// </summary>
        public bool CancelReceive(ref uint dwRes)
        {
            dwRes = STK_CancelReceive();
            if (dwRes != 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// The DLL status is discarded; ok is set to false before the call.
        /// </summary>
        public bool GetAutoSetNextReceive()
        {
            bool ok = false;
            STK_GetAutoSetNextReceive(ref ok);
            return ok;
        }
        #endregion RF Funktionen
    }
}
