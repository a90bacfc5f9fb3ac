' Wraps a dalbevio5.dalbevio engine and attaches to it a serial object, a UDP socket, an STKCom2
' RF stick and a DOMHID USB device, logging each call and forwarding it to the engine. IP-only
' mode leaves the serial and RF objects Nothing. Send_Packet checks the chosen interface,
' reprograms the stick's register set and sync word when they differ from the cached
' _DestRFChannel and _DestSyncWord, then hands the hex data to dalbevio5. Wait_BroadcastPacket
' starts the stick's receive thread and polls flags set by the DataReceived handler; both share
' bBroadcastData, RF_SourceSyncWord, RF_Command and RF_DataChannel. After CleanUp, every logging
' member raises error 5.
Imports STKCom2
Imports DOMHID

Public Class dalbevio52
    Private dalbevio5 As dalbevio5.dalbevio
    Private xcomm As IO.Ports.SerialPort
    Private xcomm1 As talteria.xcomm
    Private xsock1 As sylevio.xsock
    ''' <summary>
    ''' Declared WithEvents so STKCom_DataReceived and STKCom_DataSend attach to it. In IP-only mode
    ''' it stays Nothing, and RF_Stick_Available raises error 5 before any RF member uses it.
    ''' </summary>
    Private WithEvents STKCom As STKCom2.STKCom2Dll
    Private mDevComm As DOMHID.DeviceComm
    Private mFindDev As DOMHID.FindDevices
    ''' <summary>
    ''' Caches the sync word last programmed into the stick. Set_RF_RegSet and Send_Packet compare
    ''' against it to skip writes that are not needed.
    ''' </summary>
    Private _DestSyncWord As Integer
    ''' <summary>
    ''' Caches the channel whose register set was last written. A value of -1 never matches a real
    ''' channel, so it forces the next Set_RF_RegSet to reprogram.
    ''' </summary>
    Private _DestRFChannel As Integer
    ''' <summary>
    ''' Index into PATABLE8. It is stored as given and clamped to 0..7 only when Set_RF_RegSet
    ''' programs the stick.
    ''' </summary>
    Private _RF_PowerTx As Integer
    ''' <summary>
    ''' Only RF_Stick_Available sets this flag, and nothing in this class clears it, so later calls
    ''' skip the port search.
    ''' </summary>
    Private RF_STICK_OK As Boolean

    ''' <summary>
    ''' Filled by STKCom_DataReceived and returned or reshaped by Wait_BroadcastPacket.
    ''' </summary>
    Private bBroadcastData() As Byte
    ''' <summary>
    ''' Handshake with the wait loop. The receive handler or Cancel_Wait_Broadcast sets it to True,
    ''' and Wait_BroadcastPacket then reads RF_DataReceivedError to choose the outcome.
    ''' </summary>
    Private RF_DataReceived As Boolean
    ''' <summary>
    ''' When this holds 24 characters that are not all "0", the receive handler drops packets whose
    ''' CPU id differs from it.
    ''' </summary>
    Private RF_BroadcastCPUid As String
    ''' <summary>
    ''' An empty value means success. "20000005" means cancelled, "3000FFFF" a rejected packet, and
    ''' "3000EEEE" a full broadcast that needs extraction. Any other value is the 8-digit hex of a
    ''' nonzero dwRes from the stick.
    ''' </summary>
    Private RF_DataReceivedError As String
    Private RF_SourceSyncWord As Integer
    Private RF_Command As Byte
    ''' <summary>
    ''' Channel that Send_Packet programs before sending. The constructor sets it to 1, each wait
    ''' resets it to 0, and received packets that carry a channel byte update it.
    ''' </summary>
    Private RF_DataChannel As Integer
    Private LogDllData As Boolean
    Private Logfile As String
    Private LogSerialPort As Boolean
    ''' <summary>
    ''' True when the current directory ends in "inetsrv", compared case-insensitively. It blocks
    ''' file logging and suppresses message boxes for serial logging errors.
    ''' </summary>
    Private IsInetSrv As Boolean
    Private _Use_IP_only As Boolean
    ''' <summary>
    ''' Holds the port name that STKCom reported when RF_Stick_Available opened the stick.
    ''' </summary>
    Public Property RfComPort As String = ""

    ''' <summary>
    ''' Thirteen rows, one per RF channel index 0 to 12. Each row holds 47 dot-separated hex bytes.
    ''' Set_RF_RegSet parses the row for the requested channel and overwrites bytes 4 and 5 with the
    ''' sync word.
    ''' </summary>
    Private REGSETTABLE47() As String = { _
    "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.65.6A.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                                        "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.74.AD.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.4A.4A.FF.A4.45.00.00.06.00.21.65.6A.CA.83.16.33.3B.35.07.30.18.16.6C.43.40.91.87.6B.F8.B6.17.E9.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.66.E5.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.36.28.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.3B.14.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.40.00.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.49.D9.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.4E.C5.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.53.B1.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.58.9E.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.D3.91.FF.A4.45.00.00.0A.00.21.5D.8A.3C.C6.16.32.F8.56.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09", _
                   "06.2E.00.01.4A.4A.FF.A4.45.00.00.0A.00.21.36.2A.0D.15.16.33.3B.61.07.00.18.1D.1C.07.05.B3.87.6B.F8.B6.17.EA.2A.00.1F.41.00.59.7F.3F.88.31.09"}
    ''' <summary>
    ''' Eight rows of eight hex bytes. Set_RF_RegSet selects a row by the clamped _RF_PowerTx.
    ''' </summary>
    Private PATABLE8() As String = { _
              "19.33.36.3F.8C.84.CA.C0", _
              "19.33.36.3F.50.8A.85.CA", _
              "19.33.36.57.3C.8C.88.85", _
              "19.23.33.27.8F.3C.52.8C", _
              "19.23.33.26.27.8F.57.53", _
              "19.1A.1E.33.26.27.8F.57", _
              "00.6E.20.03.21.0E.1E.26", _
              "6F.00.6E.20.03.21.0E.1E"}


    ''' <summary>
    ''' Passing True builds the object without serial or RF support, so only the UDP socket and
    ''' logging are usable.
    ''' </summary>
    Public Sub New(Use_IP_only As Boolean)
        _Use_IP_only = Use_IP_only
        Initialize_Class()

    End Sub
    Public Sub New()
        _Use_IP_only = False
        Initialize_Class()

    End Sub

    ''' <summary>
    ''' Creates the engine first, because every later step attaches objects to it and logging
    ''' requires it to exist. In full mode the RF defaults are channel unset (-1), power index 3 and
    ''' data channel 1.
    ''' </summary>
    Private Sub Initialize_Class()

        dalbevio5 = New dalbevio5.dalbevio
        dalbevio5.DLL_Mode = 2

        If _Use_IP_only Then
            xcomm1 = Nothing
        Else
            xcomm1 = New talteria.xcomm
            dalbevio5.Comm_Object = xcomm1
        End If

        xsock1 = New sylevio.xsock
        xsock1.xProtocol = sylevio.xsock.ProtocolEnum.sckUDPProtocol
        dalbevio5.Socket_Object = xsock1

        If _Use_IP_only Then
            STKCom = Nothing
        Else

            STKCom = New STKCom2Dll
            dalbevio5.RF_Object = STKCom
            _DestRFChannel = -1
            _DestSyncWord = 54161
            _RF_PowerTx = 3
            RF_DataChannel = 1
        End If

        mFindDev = Nothing
        mDevComm = Nothing

        LogDllData = False
        Logfile = ""
        LogSerialPort = False
        xcomm = Nothing

        Dim sCDIR As String
        Dim sTmp1 As String

        sCDIR = My.Computer.FileSystem.CurrentDirectory
        ' For example, a current directory ending in "\InetSrv" gives Right(...,7) = "InetSrv",
        ' which lowercased matches.
        IsInetSrv = LCase(Right(sCDIR, 7)) = "inetsrv"

        ' Only the first three letters of DC52_LOG_DLL_DATA matter for choosing the mode. For
        ' "com3", serial logging is enabled and the whole value, uppercased to "COM3", becomes the
        ' port name. An unset or unmatched value leaves logging off.
        sTmp1 = Environ("DC52_LOG_DLL_DATA")
        If Not sTmp1 Is Nothing Then
            Select Case LCase(Mid(sTmp1, 1, 3))
                Case "txt"
                    If Not IsInetSrv Then 'if not InetSrv, log to disk
                        LogDllData = True
                    End If
                Case "com"
                    LogDllData = True
                    LogSerialPort = True
                    Logfile = UCase(sTmp1)
            End Select
        End If

        If LogDllData Then
            WriteLogFile("Initialze")
        End If
    End Sub


    ''' <summary>
    ''' Logs first, while dalbevio5 still exists. It then closes the log port, the HID device, the
    ''' RF stick, the serial object and the socket, detaching each from dalbevio5 before releasing
    ''' it.
    ''' </summary>
    Public Sub CleanUp()
        WriteLogFile("CleanUp")
        If LogDllData OrElse LogSerialPort Then
            If LogSerialPort Then
                If Not xcomm Is Nothing Then
                    ' A failure while closing the log port is ignored so that the remaining
                    ' resources are still released.
                    Try
                        If xcomm.IsOpen Then
                            xcomm.Close()
                        End If
                    Catch ex As Exception
                    End Try
                    xcomm = Nothing
                End If
            End If
        End If

        ' mDevComm is only looked at when mFindDev is set, because USB_Available always assigns
        ' the two together.
        If Not mFindDev Is Nothing Then
            If Not mDevComm Is Nothing Then
                mDevComm.Close()
                mDevComm = Nothing
            End If

            mFindDev = Nothing
        End If

        If Not (STKCom Is Nothing) Then
            STKCom.CleanUp()

            STKCom = Nothing
            dalbevio5.RF_Object = Nothing
        End If

        If Not (xcomm1 Is Nothing) Then
            If xcomm1.PortOpen Then xcomm1.PortOpen = False
            xcomm1 = Nothing
            dalbevio5.Comm_Object = Nothing
        End If

        If Not (xsock1 Is Nothing) Then
            If xsock1.PortOpen Then xsock1.PortOpen = False
            xsock1 = Nothing
            dalbevio5.Socket_Object = Nothing
        End If

        ' dalbevio5 is released last, so the logging above still runs.
        dalbevio5 = Nothing
    End Sub

    ''' <summary>
    ''' After CleanUp, dalbevio5 is Nothing, so every member that logs raises error 5. This includes a
    ''' second CleanUp.
    ''' </summary>
    Private Sub WriteLogFile(ByVal txt As String)
        If dalbevio5 Is Nothing Then
            Dim etext As String = "dalbevio52 not initialzed.!"
            WriteLogFile2(etext)
            Err.Raise(5, , etext)
        End If
        If txt = "" Then Exit Sub
        WriteLogFile2(txt)
    End Sub

    ''' <summary>
    ''' Returns at once once logging is off, and every failure below turns it off. In file mode the
    ''' file is opened, appended to and closed on each call. In serial mode the port is opened at
    ''' 9600 baud, 8N1, on the first message and kept open until CleanUp.
    ''' </summary>
    Private Sub WriteLogFile2(ByVal txt As String)
        If LogDllData = False Then Exit Sub
        Dim s As String
        s = TimeString & " " & txt & vbNewLine
        If Not LogSerialPort Then
            If Logfile Is Nothing OrElse Logfile = "" Then
                Logfile = My.Application.Info.DirectoryPath & "\dalbevio52_LogDllData.txt"
            End If

            Try
                Dim f As Integer = FreeFile()
                FileOpen(f, Logfile, OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
                Print(f, s)
                FileClose(f)
            Catch ex As Exception
                ' File mode is only reached with "txt" logging, which is never enabled under
                ' inetsrv, so this message box needs no IsInetSrv check.
                MsgBox(ex.Message, vbExclamation)
                LogDllData = False
            End Try
        Else
            Try
                If xcomm Is Nothing Then
                    xcomm = New IO.Ports.SerialPort(Logfile, 9600, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
                    xcomm.RtsEnable = False
                    xcomm.DtrEnable = False
                    xcomm.Handshake = IO.Ports.Handshake.None
                    xcomm.Open()
                End If
                xcomm.Write(StringToByteArray(s), 0, s.Length)
            Catch ex As Exception
                If Not IsInetSrv Then
                    MsgBox(ex.Message, vbExclamation)
                End If
                LogDllData = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closes the socket before changing it, so the next use reopens it with the new values. An
    ''' empty IP or a zero port leaves that part unchanged, which lets each property setter change
    ''' one value alone.
    ''' </summary>
    Public Sub SetUdpSocket(xIP As String, xPort As Integer)
        If xsock1.Settings <> xIP OrElse xsock1.CommPort <> xPort Then
            If xsock1.PortOpen Then xsock1.PortOpen = False
            If xIP <> "" Then xsock1.Settings = xIP
            If xPort <> 0 Then xsock1.CommPort = xPort
        End If
    End Sub

    ''' <summary>
    ''' Reads and writes the socket's Settings, which SetUdpSocket treats as the IP address.
    ''' </summary>
    Public Property IP_Address() As String
        Get
            WriteLogFile("IP_Address (Get: " & xsock1.Settings & ")")
            Return xsock1.Settings
        End Get
        Set(value As String)
            WriteLogFile("IP_Address (Set: " & value & ")")
            SetUdpSocket(value, 0)
        End Set
    End Property

    Public Property IP_Port() As Integer
        Get
            WriteLogFile("IP_Port (Get: " & xsock1.CommPort & ")")
            Return xsock1.CommPort
        End Get
        Set(value As Integer)
            WriteLogFile("IP_Port (Set: " & value & ")")
            SetUdpSocket("", value)
        End Set
    End Property


    ''' <summary>
    ''' Changing the power sets _DestRFChannel to -1, because the power table is only written by
    ''' Set_RF_RegSet. This forces the next send to reprogram the stick with the new power.
    ''' </summary>
    Public Property RF_PowerTx() As Integer
        Get
            WriteLogFile("RF_PowerTx (Get: " & _RF_PowerTx & ")")
            Return _RF_PowerTx
        End Get
        Set(value As Integer)
            WriteLogFile("RF_PowerTx (Set: " & value & ")")
            If _RF_PowerTx <> value Then
                _DestRFChannel = -1
            End If
            _RF_PowerTx = value
        End Set
    End Property


    Public Property ScrollLockEnabled() As Boolean
        Get
            WriteLogFile("ScrollLockEnabled - (Get: " & dalbevio5.ScrollLockEnabled & ")")
            Return dalbevio5.ScrollLockEnabled
        End Get
        Set(Value As Boolean)
            WriteLogFile("ScrollLockEnabled - (Set: " & Value & ")")
            dalbevio5.ScrollLockEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses xcomm1, which is Nothing in IP-only mode. A changed port number first closes an open
    ''' port so the engine reopens it on the new number.
    ''' </summary>
    Public Property COMPort() As Integer
        Get
            WriteLogFile("COMPort - (Get: " & xcomm1.CommPort & ")")
            Return xcomm1.CommPort
        End Get
        Set(Value As Integer)
            WriteLogFile("COMPort - (Set: " & Value & ")")
            If xcomm1.CommPort <> Value Then
                If xcomm1.PortOpen Then
                    xcomm1.PortOpen = False
                End If
                xcomm1.CommPort = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Drops both the device and the finder so the next USB_Available searches for the device
    ''' again.
    ''' </summary>
    Public Sub USB_Reset()
        WriteLogFile("USB_Reset")
        If mFindDev Is Nothing Then
            WriteLogFile("  -> mFindDev Is Nothing")
            Exit Sub
        End If

        If mDevComm Is Nothing Then
            WriteLogFile("  -> mDevComm Is Nothing")
        Else
            WriteLogFile("  mDevComm.Close()")
            mDevComm.Close()
            mDevComm = Nothing
        End If

        mFindDev = Nothing
    End Sub

    ''' <summary>
    ''' Returns at once while a device is cached. Otherwise it searches and accepts exactly one
    ''' device. With zero or several devices, or a device with no name, it clears mFindDev and
    ''' raises error 5, so the next call searches again.
    ''' </summary>
    Public Function USB_Available() As Boolean
        If Not mFindDev Is Nothing Then
            WriteLogFile("  USB_Available -> ok")
            Return True
        End If

        WriteLogFile("USB_Available()")

        Dim etext As String
        Dim LIST() As String
        Dim cnt As Integer

        If _Use_IP_only Then
            etext = "USB is not available.! (IP-Mode only)"
            WriteLogFile(etext)
            Err.Raise(5, , etext)
        End If

        mFindDev = New DOMHID.FindDevices(8801, 4865)
        cnt = mFindDev.GetFoundCount()
        LIST = mFindDev.GetFoundNames()
        If cnt = 1 Then
            If LIST(0) Is Nothing Then
                mFindDev = Nothing
                etext = "USB Device found - Error: DeviceName Is Nothing.!"
                WriteLogFile(etext)
                Err.Raise(5, , etext)
            End If
            ' Opens the only device found, at index 0, and gives the handle to the engine for USB
            ' sends.
            mDevComm = mFindDev.OpenDevice(0)
            dalbevio5.USB_Object = mDevComm
            WriteLogFile("  USB_Available -> ok")
            Return True
        Else
            mFindDev = Nothing
            If cnt = 0 Then
                etext = "No USB Devices found.!"
            Else
                etext = "USB Devices found: " & cnt & " - Error: More than one found.!"
            End If
            WriteLogFile(etext)
            Err.Raise(5, , etext)
        End If
        Return False
    End Function

    ''' <summary>
    ''' ExcludePorts is forwarded unchanged to STKCom's port search. A failed search raises error 5
    ''' and leaves RF_STICK_OK False, so the next call searches again.
    ''' </summary>
    Public Function RF_Stick_Available(Optional ExcludePorts() As String = Nothing) As Boolean
        Dim etext As String
        Dim ComPortName As String

        If RF_STICK_OK Then
            WriteLogFile("  RF_Stick_Available -> ok")
            Return True
        End If

        WriteLogFile("RF_Stick_Available()")

        If _Use_IP_only Then
            etext = "USB RF-Stick is not available.! (IP-Mode only)"
            WriteLogFile(etext)
            Err.Raise(5, , etext)
        End If

        ComPortName = ""
        If Not STKCom.FindPortNameAndOpenX(ComPortName, ExcludePorts) Then
            etext = "USB RF-Stick has not been found.!"
            WriteLogFile(etext)
            Err.Raise(5, , etext)
        End If
        RfComPort = ComPortName

        WriteLogFile("  RF_Stick_Available -> ok")
        RF_STICK_OK = True
        Return True
    End Function

    ''' <summary>
    ''' Stops any active automatic receive, then reads the stick's current sync word. It writes the
    ''' new value only when it differs, then pauses 400 ms. Read or write failures raise error
    ''' 20000.
    ''' </summary>
    Private Function GetSet_Syncword(NewSyncWord As Integer) As Boolean

        Dim etext As String
        Dim dwRes As UInteger = &H7FFFFFFF
        Dim OldSyncWord As UShort

        WriteLogFile("GetSet_Syncword - " & hex0(NewSyncWord, 4))
        If STKCom.GetAutoSetNextReceive Then
            STKCom.CancelReceive(dwRes)
        End If

        If Not STKCom.ReadSyncWord(OldSyncWord, dwRes) Then
            etext = "Error reading sync word from USB RF-Stick.!"
            WriteLogFile(etext)
            Err.Raise(20000, , etext)
        End If
        ' dalbevio5 gets the new sync word even when the stick already holds it.
        dalbevio5.RF_SyncWord16 = NewSyncWord

        If OldSyncWord = NewSyncWord Then Return True

        ' Only the low 16 bits are written. For example, &HD554 is written as 54612 and &HFFFF as
        ' 65535.
        If Not STKCom.WriteSyncWord(CUShort(NewSyncWord And 65535), dwRes) Then
            etext = "Error writing sync word to USB RF-Stick.!"
            WriteLogFile(etext)
            Err.Raise(20000, , etext)
        End If
        Threading.Thread.Sleep(400)
        Return True
    End Function

    ''' <summary>
    ''' Returns early when the channel and sync word already match the cache. Otherwise it writes
    ''' the full register set and then the power table, with a 50 ms pause after each. The cache and
    ''' the engine's sync word are updated only after both writes succeed; any failure raises error
    ''' 20000 first.
    ''' </summary>
    Private Function Set_RF_RegSet(RFChannel As Integer, SyncWord As Integer) As Boolean

        Dim PATABLE(0 To 7) As Byte
        Dim REGSETT(0 To 46) As Byte
        Dim s1 As String
        Dim s2 As String
        Dim dwRes As UInteger
        Dim PowTabledef As String

        If STKCom.GetAutoSetNextReceive Then
            STKCom.CancelReceive(dwRes)
        End If

        If _DestRFChannel = RFChannel AndAlso _DestSyncWord = SyncWord Then
            Return True
        End If


        If _RF_PowerTx < 0 Then
            _RF_PowerTx = 0
        ElseIf _RF_PowerTx > 7 Then
            _RF_PowerTx = 7
        End If

        PowTabledef = PATABLE8(_RF_PowerTx)
        ' Power index 0 on channel 2 replaces the table row with its own byte string.
        If _RF_PowerTx = 0 AndAlso RFChannel = 2 Then
            PowTabledef = "00.03.0F.27.50.C8.C5.C0"
        End If


        ' Each byte takes two hex characters plus a dot, so byte j starts at character 1+3j. For
        ' example, j=2 reads characters 7 and 8.
        Dim ii, j As Integer
        ii = 1
        For j = 0 To 7
            s1 = Mid(PowTabledef, ii, 2)
            PATABLE(j) = valHexStrB(s1)
            ii = ii + 3
        Next


        ii = 1
        For j = 0 To 46
            s1 = Mid(REGSETTABLE47(RFChannel), ii, 2)
            REGSETT(j) = valHexStrB(s1)
            ii = ii + 3
        Next


        ' hex0 gives four hex digits, high byte first. For example, &H2AA9 becomes "2AA9", so
        ' REGSETT(4)=&H2A and REGSETT(5)=&HA9.
        s1 = hex0(SyncWord, 4)
        REGSETT(4) = valHexStrB(Mid(s1, 1, 2))
        REGSETT(5) = valHexStrB(Mid(s1, 3, 2))
        dwRes = &H7FFFFFFF
        If Not STKCom.SetAllRegisterCC1101(REGSETT, dwRes) Then
            s2 = "Internal error: SetAllRegisterCC1101(...) returned error code: 0x" & hex0(CUInt32Int(dwRes), 8) & ".!"
            WriteLogFile(s2)
            Err.Raise(20000, , s2)
        End If

        Threading.Thread.Sleep(50)
        dwRes = &H7FFFFFFF
        If Not STKCom.SetPATableCC1101(PATABLE, dwRes) Then
            s2 = "Internal error: SetPATableCC1101 returned error code: 0x" & hex0(CUInt32Int(dwRes), 8) & ".!"
            WriteLogFile(s2)
            Err.Raise(20000, , s2)
        End If

        Threading.Thread.Sleep(50)

        _DestRFChannel = RFChannel
        _DestSyncWord = SyncWord
        dalbevio5.RF_SyncWord16 = SyncWord

        Return True
    End Function

    ''' <summary>
    ''' Returns the engine's result, and sRetinfo receives its return information. For RF it
    ''' programs RF_DataChannel and the sync word taken from the packet before handing the data to
    ''' dalbevio5.
    ''' </summary>
    Public Function Send_Packet(sHexData As String, bInterface As Byte, ByRef sRetinfo As String) As Integer
        WriteLogFile("Send_Packet - sHexData = " & sHexData & " - bInterface = " & bInterface)

        Dim iDatalen As Integer
        Dim iRes As Integer
        Dim UseUSB As Boolean
        Dim UseRF01 As Boolean

        ' An interface of 1 means USB and 2 means the RF stick. Other values go straight to
        ' dalbevio5 without these checks.
        UseUSB = bInterface = 1
        UseRF01 = bInterface = 2

        If UseUSB Then
            USB_Available()
        End If

        If UseRF01 Then
            RF_Stick_Available(Nothing)

            Dim iSyncW As Integer, ss As String
            ' Characters 7–10, the packet's third and fourth bytes, hold the target sync word.
            ' Three special patterns are remapped: for example, "AAAA" becomes &H2AA9 rather than
            ' &HAAAA.
            ss = Mid(sHexData, 7, 4)
            Select Case ss
                Case "0000"
                    iSyncW = &H7FFF
                Case "5555"
                    iSyncW = &HD554
                Case "AAAA"
                    iSyncW = &H2AA9
                Case Else
                    iSyncW = valHexStrI(ss)
            End Select
            ' When the channel is reprogrammed, Set_RF_RegSet also stores iSyncW in _DestSyncWord,
            ' so the sync word step below is skipped.
            If _DestRFChannel <> RF_DataChannel Then
                Set_RF_RegSet(RF_DataChannel, iSyncW)
            End If
            If iSyncW <> _DestSyncWord Then
                GetSet_Syncword(iSyncW)
                _DestSyncWord = iSyncW
            End If
        End If  'UseRF01 Block

        ' Two hex characters make one byte, and only the low 8 bits reach the engine. For example,
        ' 300 characters gives 150, while 600 characters gives 300 And 255 = 44.
        iDatalen = Len(sHexData) \ 2
        dalbevio5.Set_DataAddr(CByte(iDatalen And 255), -1)
        dalbevio5.Set_DataHexBuf(sHexData) '  'Copy all DATA to a special Memory Segment


        sRetinfo = ""
        iRes = dalbevio5.Send_PacketData(sHexData, bInterface, sRetinfo)

        WriteLogFile("  sRetinfo = " & sRetinfo)

        Return iRes
    End Function
    ''' <summary>
    ''' Reshapes a 116-byte (&amp;H74) or 117-byte (&amp;H75) broadcast into 71 bytes: bytes 0–9,
    ''' then the 61 bytes from offsets 39–99. These sizes are the receive handler's lengths 123 and
    ''' 124 minus the 7 header bytes. Any other length is returned as is, and bPacketCommand is left
    ''' unchanged.
    ''' </summary>
    Private Function Extract_BroadcastData(ByRef bPacketCommand As Byte) As Byte()
        Dim Broadcast() As Byte
        Dim NonceSet As Boolean
        Dim arrLen As Integer

        ReDim Broadcast(0 To 70)
        arrLen = bBroadcastData.Length
        Select Case arrLen
            Case &H74 'Data From CPUID
            Case &H75 'includes RFDataChannel-Byte
                NonceSet = True
            Case Else
                Return bBroadcastData
        End Select

        Array.Copy(bBroadcastData, 0, Broadcast, 0, 10)
        Array.Copy(bBroadcastData, 39, Broadcast, 10, &H3D)

        If NonceSet Then
            ' Only the 117-byte form carries the data channel byte at offset 100.
            RF_DataChannel = bBroadcastData(100)
        End If
        bPacketCommand = bBroadcastData(37)
        Return Broadcast

    End Function

    ''' <summary>
    ''' Because the wait loop pumps events, this can be called from a UI event on the same thread.
    ''' The loop then stops the receive and returns what it has.
    ''' </summary>
    Public Sub Cancel_Wait_Broadcast()
        RF_DataReceived = True
        RF_DataReceivedError = "20000005" 'Cancelled!
    End Sub

    ''' <summary>
    ''' Programs channel 0 with sync word &amp;HFFFF, starts the stick's receive thread for
    ''' iMilliSeconds, and polls every 50 ms. It stops when a packet or error flag arrives or when
    ''' xTimer1 reports that the period plus 100 ms is over. Cancel and timeout return at once. A
    ''' rejected packet sets PacketDataError and returns the raw bytes. A full broadcast is reshaped
    ''' by Extract_BroadcastData.
    ''' </summary>
    Public Function Wait_BroadcastPacket(iMilliSeconds As Integer, CPU_ID As String, ByRef PacketDataError As Boolean, ByRef iPacketSyncWord As Integer, ByRef bPacketCommand As Byte) As Byte()
        Dim xText As String
        Dim dwRes As UInteger
        Dim NonceSet As Boolean

        xText = "Wait_BroadcastPacket - CPU_ID = " & CPU_ID
        WriteLogFile(xText)

        RF_Stick_Available(Nothing)

        If Not Set_RF_RegSet(0, &HFFFF) Then
            Return Nothing
        End If
        Dim iMilliSec As UInteger
        iMilliSec = CIntUInt32(iMilliSeconds)
        If Not STKCom.StartReceiveThread(iMilliSec, False, False, dwRes) Then
            xText = "STKCom_StartReceiveThread() returned Error: 0x" & hex0(CUInt32Int(dwRes), 8) & ".!"
            WriteLogFile(xText)
            Err.Raise(20000, , xText)
        End If
        RF_DataReceived = False
        PacketDataError = False
        iPacketSyncWord = -1
        RF_DataReceivedError = ""
        RF_DataChannel = 0
        ' Leaves a one-byte buffer, so a wait that ends with no packet returns a single zero byte,
        ' and iPacketSyncWord stays -1.
        ReDim bBroadcastData(0)


        RF_BroadcastCPUid = CPU_ID
        RF_SourceSyncWord = -1
        RF_Command = 255

        xTimer1(iMilliSeconds + 100, 1)
        Do Until xTimer1(0, 2)
            Threading.Thread.Sleep(50)
            ' Pumping messages lets the stick's events and Cancel_Wait_Broadcast run while this
            ' thread loops.
            System.Windows.Forms.Application.DoEvents()
            If RF_DataReceived Then
                If RF_DataReceivedError = "" Then
                    Exit Do
                ElseIf RF_DataReceivedError = "20000005" Then
                    STKCom.CancelReceive(dwRes)
                    WriteLogFile("  -> Cancelled!")
                    Return bBroadcastData
                ElseIf RF_DataReceivedError = "20000006" Then
                    STKCom.CancelReceive(dwRes)
                    WriteLogFile("  -> Timeout!")
                    Return bBroadcastData
                ElseIf RF_DataReceivedError = "3000FFFF" Then
                    PacketDataError = True
                    Exit Do
                ElseIf RF_DataReceivedError = "3000EEEE" Then
                    NonceSet = True
                    Exit Do
                Else

                    xText = "STKCom_DataReceived() returned Error: 0x" & RF_DataReceivedError & ".!"
                    WriteLogFile("  -> " & xText)
                    Err.Raise(20000, , xText)
                    Exit Do
                End If
            End If
        Loop

        ' Reached after a packet or when the timer expires. Both paths stop the receive thread,
        ' and a failure raises error 20000.
        If Not STKCom.CancelReceive(dwRes) Then
            xText = "STKCom_CancelReceive() returned Error: 0x" & hex0(CUInt32Int(dwRes), 8) & ".!"
            WriteLogFile("  -> " & xText)
            Err.Raise(20000, , xText)
        End If

        iPacketSyncWord = RF_SourceSyncWord

        If NonceSet Then
            Dim tByteB() As Byte
            tByteB = Extract_BroadcastData(bPacketCommand)
            If LogDllData = True Then
                xText = ByteArrayToHexAscii(tByteB, False)
                WriteLogFile("  BroadcastData (Extracted from Nonce) = " & xText)
            End If
            Return tByteB
        End If

        bPacketCommand = RF_Command
        If LogDllData = True Then
            xText = ByteArrayToHexAscii(bBroadcastData, False)
            WriteLogFile("  BroadcastData (Nonce not set) = " & xText)
        End If
        Return bBroadcastData
    End Function

    Private Sub STKCom_DataSend(dwRes As UInteger, bSendData() As Byte) Handles STKCom.DataSend
        Exit Sub
    End Sub

    ''' <summary>
    ''' bRecvData1(0) holds the length, and only 87, 88, 123 and 124 are accepted; any other length
    ''' is ignored without setting RF_DataReceived. The header occupies bytes 1–7 and the payload
    ''' starts at byte 8. Header failures keep the raw bytes and signal "3000FFFF".
    ''' </summary>
    Private Sub STKCom_DataReceived(dwRes As UInteger, bProCmd As Byte, HandleReceivedPackets As Boolean, ByVal bRecvData1() As Byte, ByVal bRecvData2() As Byte) Handles STKCom.DataReceived

        Dim PWP_ACK As Boolean
        Dim SOLTEDOR_HID As Boolean
        Dim ret_bPacketCommand As Byte
        Dim DataLen As Integer
        Dim bVal As Integer
        Dim wValue1 As Integer
        Dim PacketHead As Integer

        If dwRes <> 0 Then
            RF_DataReceivedError = hex0(CUInt32Int(dwRes), 8)
        Else
            DataLen = bRecvData1(0)
            Select Case DataLen
                ' Lengths 88 and 124 carry one extra trailing byte holding the data channel.
                ' Lengths 123 and 124 take the SOLTEDOR_HID path.
                Case 88
                    PWP_ACK = True
                Case 123
                    SOLTEDOR_HID = True
                Case 124
                    PWP_ACK = True
                    SOLTEDOR_HID = True
                Case 87
                Case Else
                    Exit Sub
            End Select

            PacketHead = 7

            Dim PacketOK As Boolean = True
            If PacketOK Then
                bVal = bRecvData1(1)
                PacketOK = (bVal = 128)
            End If
            If PacketOK Then
                '00 = ACK
                '01 = ACK REQ
                '02 = NACK
                '03 = NACK REQ
                '04 = Protocol Version Request
                '05 = Protocol Version Response
                bVal = bRecvData1(2)
                PacketOK = ((bVal And 3) = 0) 'Acknowledged
            End If
            If PacketOK Then
                'DST Sync-Word
                bVal = bRecvData1(3)
            End If
            If PacketOK Then
                'REC-Packet-Number
                bVal = bRecvData1(4)
            End If
            If PacketOK Then
                'Source SyncWord
                wValue1 = bRecvData1(6) * 256 + bRecvData1(5)
                RF_SourceSyncWord = wValue1
            End If
            If PacketOK Then
                'Protocol Version
                bVal = bRecvData1(7)
            End If

            If Not PacketOK Then
                ' The raw copy starts after the length byte, so it holds the header plus payload.
                ReDim bBroadcastData(0 To DataLen - 1)
                Array.Copy(bRecvData1, 1, bBroadcastData, 0, DataLen)
                RF_DataReceivedError = "3000FFFF"
            Else
                Dim BodyPayLoadFrom As Integer
                BodyPayLoadFrom = PacketHead + 1
                ' Removes the 7 header bytes from the count. For example, 87 becomes 80 payload
                ' bytes copied from bRecvData1(8).
                DataLen -= (BodyPayLoadFrom - 1)

                ReDim bBroadcastData(0 To DataLen - 1)
                Array.Copy(bRecvData1, BodyPayLoadFrom, bBroadcastData, 0, DataLen)
                If SOLTEDOR_HID Then

                    If Len(RF_BroadcastCPUid) = 24 AndAlso RF_BroadcastCPUid <> StringS("0", 24) Then
                        ' Hex characters 89–112 are payload bytes 44–55. On a mismatch it exits
                        ' without setting RF_DataReceived, so the wait keeps polling for the next
                        ' packet.
                        If Mid(ByteArrayToHexAscii(bBroadcastData, False), 89, 24) <> RF_BroadcastCPUid Then
                            ReDim bBroadcastData(0)
                            Exit Sub
                        End If
                    End If

                    RF_DataReceivedError = "3000EEEE"
                Else
                    Dim tmpXVal As String = StringS("-", DataLen * 2)
                    Dim transString As String = ""
                    Dim byte_b As Integer
                    Dim ii As Integer = 1
                    Dim iTargetSync, bSourceSync As Integer
                    Dim bTargetDevice, tmpABC, ret_iAckInterface As Byte
                    Dim j, p1 As Integer

                    For p1 = BodyPayLoadFrom To BodyPayLoadFrom + DataLen - 1

                        Mid$(tmpXVal, ii, 2) = hex0(bRecvData1(p1), 2)
                        ii += 2
                    Next
                    ' In the hex form, characters 1–2 are the channel byte, 3–10 the source sync,
                    ' 11–12 the target device and 13–20 the target sync. Together these are the
                    ' first 10 payload bytes.
                    tmpABC = valHexStrB(Mid$(tmpXVal, 1, 2)) 'DataChannel (for Ack Packet)
                    bSourceSync = valHexStrI(Mid$(tmpXVal, 3, 8)) 'SourceSyncWord
                    bTargetDevice = valHexStrB(Mid(tmpXVal, 11, 2))
                    iTargetSync = valHexStrI(Mid(tmpXVal, 13, 8))

                    dalbevio5.Set_SourceDevice(tmpABC, bSourceSync)
                    dalbevio5.RTI_Crypto = 0
                    dalbevio5.RTI_Signature = 0
                    dalbevio5.RTI_NonceEnabled = False
                    ' The engine is switched to mode 1 only for this unpack and is then restored
                    ' to the mode 2 set by the constructor.
                    dalbevio5.DLL_Mode = 1

                    ret_iAckInterface = 128
                    Dim ret_iRes As Integer = dalbevio5.Unpack_PacketData(bTargetDevice, iTargetSync, tmpXVal, ret_bPacketCommand, ret_iAckInterface, transString)

                    dalbevio5.DLL_Mode = 2
                    If ret_iRes <> 0 Then
                        RF_DataReceivedError = "3000FFFF"
                    ElseIf transString = "" Then
                        RF_DataReceivedError = "3000FFFF"
                    Else
                        If Len(RF_BroadcastCPUid) = 24 AndAlso RF_BroadcastCPUid <> StringS("0", 24) Then
                            If Mid$(transString, 11, 24) <> RF_BroadcastCPUid Then
                                ReDim bBroadcastData(0)
                                Exit Sub
                            End If
                        End If

                        RF_Command = ret_bPacketCommand
                        ' Prefixes the 10-byte header in hex to the decoded data. With PWP_ACK,
                        ' the last byte is taken as the data channel and dropped. For example, 100
                        ' decoded characters become 120, then 118, giving 59 bytes.
                        transString = Mid$(tmpXVal, 1, 20) & transString
                        ii = Len(transString)
                        If PWP_ACK Then
                            RF_DataChannel = valHexStrI(Right(transString, 2))
                            ii = ii - 2
                        End If

                        DataLen = ii \ 2
                        byte_b = 0
                        ReDim bBroadcastData(0 To DataLen - 1)
                        For j = 1 To ii - 1 Step 2
                            bBroadcastData(byte_b) = valHexStrB(Mid$(transString, j, 2))
                            byte_b = byte_b + 1
                        Next
                    End If
                End If
            End If
        End If
        ' Every path that stays in this handler ends here, so the wait loop sees the outcome. The
        ' length and CPU id exits above return before this line and never set it.
        RF_DataReceived = True
    End Sub

    ''' <summary>
    ''' Returns two bytes: the low 8 bits of the executing assembly's file build number and of its
    ''' private part. For example, build 300 gives 44.
    ''' </summary>
    Public Function Get_Version() As Byte()
        Dim B(0 To 1) As Byte
        Dim VI As FileVersionInfo
        Dim ver As Integer

        VI = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

        ver = VI.FileBuildPart
        B(0) = CByte(ver And 255)
        ver = VI.FilePrivatePart
        B(1) = CByte(ver And 255)

        Return B
    End Function


End Class
