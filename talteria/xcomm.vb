Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.IO.Ports
Imports System.Windows.Forms

''' <summary>
''' Lets COM clients create this class as "xcomm_NET.xcomm".
''' </summary>
<ProgId("xcomm_NET.xcomm")> _
Public Class xcomm
    Public Enum HandshakeEnum
        comNone = 0
        comXOnXOff = 1
        comRTS = 2
        comRTSXOnXOff = 3
    End Enum

    Public Delegate Sub ErrorReceivedEventHandler(ByVal EventType As SerialError)
    Public Delegate Sub PinChangedEventHandler(ByVal EventType As SerialPinChange)
    Public Delegate Sub DataReceivedEventHandler(ByVal EventType As SerialData)


    Const def_CommPort = 1
    Const def_Settings = "9600,n,8,1"
    Const TIMER_START As Integer = 1
    Const TIMER_DONE As Integer = 2

    Private WithEvents XXcomm As SerialPort
    Private xCommSettings As String = ""
    Private xCommPort As Integer
    Private xEventsEnabled As Boolean = False

    Public Event DataReceived As DataReceivedEventHandler
    Public Event ErrorReceived As ErrorReceivedEventHandler
    Public Event PinChanged As PinChangedEventHandler

    <DllImport("kernel32", EntryPoint:="GetTickCount", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function GetTickCount() As Integer ' Retorna o número de milissegundos decorridos desde que o computador foi iniciado.
    End Function


    '=========================================================================
    '                               Private Area()
    '=========================================================================
    Private Sub Initialize_Class()
        ' SerialPort starts at COM1, 9600 baud, no parity, 8 data bits and 1 stop bit, which
        ' matches these defaults without calling Set_CommSettings.
        xCommPort = def_CommPort
        xCommSettings = def_Settings
        XXcomm = New SerialPort
        XXcomm.RtsEnable = False
        XXcomm.DtrEnable = False
        XXcomm.Handshake = Handshake.None
    End Sub

    Private Sub RaiseError(ByVal eNumber As Integer, ByVal eDesc As String)
        ' The error number is offset by vbObjectError, and its Source is the plain number, e.g.
        ' "380".
        Err.Raise(vbObjectError + eNumber, CStr(eNumber), eDesc)
    End Sub


    Private Sub Set_CommSettings()
        Dim tSettings() As String
        Dim tParity As String
        Dim tStopBits As String
        Dim tByteSize As String

        ' Expects exactly four fields: baud, parity, data bits, stop bits, as in "9600,n,8,1".
        tSettings = Split(xCommSettings, ",", , CompareMethod.Text)

        '================== Set Baud Rate ==================================
        If UBound(tSettings) <> (4 - 1) Then
            RaiseError(380, "Invalid property value")
            Exit Sub
        End If

        XXcomm.BaudRate = tSettings(0)
        '===================================================================


        '================== Set Parity =====================================
        tParity = UCase$(tSettings(1))
        ' Only E or N parity, 8 data bits and 1 stop bit are accepted.
        If tParity = "E" Then
            XXcomm.Parity = Parity.Even
        ElseIf tParity = "N" Then
            XXcomm.Parity = Parity.None
        Else
            RaiseError(380, "Invalid property value")
            Exit Sub
        End If
        '===================================================================


        '================== Set Stop Bits and Byte Size ====================

        tByteSize = UCase$(tSettings(2))
        If tByteSize = "8" Then
            XXcomm.DataBits = 8
        Else
            RaiseError(380, "Invalid property value")
            Exit Sub
        End If

        tStopBits = UCase$(tSettings(3))
        If tStopBits = "1" Then
            XXcomm.StopBits = StopBits.One
        Else
            RaiseError(380, "Invalid property value")
            Exit Sub
        End If


    End Sub

    Private Sub XXcomm_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles XXcomm.DataReceived
        ' The handlers stay attached at all times. SerialPort raises these events on a secondary
        ' thread, so subscribers are not on the UI thread.
        If xEventsEnabled = True Then
            RaiseEvent DataReceived(e.EventType)
        End If
    End Sub

    Private Sub XXcomm_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles XXcomm.ErrorReceived
        If xEventsEnabled = True Then
            RaiseEvent ErrorReceived(e.EventType)
        End If
    End Sub

    Private Sub XXcomm_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles XXcomm.PinChanged
        If xEventsEnabled = True Then
            RaiseEvent PinChanged(e.EventType)
        End If
    End Sub

    '=========================================================================
    '                               Public Area()        
    '=========================================================================


    Public Property RTSEnable() As Boolean
        'RTS property
        Get
            RTSEnable = XXcomm.RtsEnable
        End Get

        Set(ByVal value As Boolean)
            XXcomm.RtsEnable = value

        End Set

    End Property

    Public Property DTREnable() As Boolean
        'DTR property
        Get
            DTREnable = XXcomm.DtrEnable
        End Get

        Set(ByVal value As Boolean)
            XXcomm.DtrEnable = value
        End Set

    End Property

    Public Property Handshaking() As HandshakeEnum
        'Handshake property
        Get
            Select Case XXcomm.Handshake
                Case Handshake.None
                    Return HandshakeEnum.comNone
                Case Handshake.RequestToSend
                    Return HandshakeEnum.comRTS
                Case Handshake.RequestToSendXOnXOff
                    Return HandshakeEnum.comRTSXOnXOff
                Case Handshake.XOnXOff
                    Return HandshakeEnum.comXOnXOff
                ' Any SerialPort handshake without a matching enum value reads back as comNone.
                Case Else
                    Return HandshakeEnum.comNone
            End Select
        End Get

        Set(ByVal value As HandshakeEnum)
            ' comNone also clears DTR and comRTS also sets it. The XOn/XOff modes leave DTR as it
            ' is.
            Select Case value
                Case HandshakeEnum.comNone
                    XXcomm.Handshake = Handshake.None
                    XXcomm.DtrEnable = False
                Case HandshakeEnum.comRTS
                    XXcomm.Handshake = Handshake.RequestToSend
                    XXcomm.DtrEnable = True
                Case HandshakeEnum.comRTSXOnXOff
                    XXcomm.Handshake = Handshake.RequestToSendXOnXOff
                Case HandshakeEnum.comXOnXOff
                    XXcomm.Handshake = Handshake.XOnXOff
                Case Else
                    XXcomm.Handshake = Handshake.None
            End Select
        End Set

    End Property

    Public Property CommPort() As Integer
        'This property determines which COM port is used by the application
        Get
            CommPort = xCommPort
        End Get

        Set(ByVal value As Integer)
            'Only handles 1-16
            If value < 1 Or value > 16 Then
                'Error out
                RaiseError(380, "Invalid property value")
                Exit Property
            End If

            xCommPort = value
            ' Port 5 becomes "COM5". SerialPort rejects a new PortName while the port is open.
            XXcomm.PortName = "COM" & value

        End Set

    End Property

    Public Property Settings() As String
        'This property set or returns the baud rate, parity, byte size, stop bits as a string.
        Get
            Settings = xCommSettings
        End Get

        Set(ByVal value As String)
            ' The string is stored before it is checked. Fields that pass are applied in order
            ' until the first invalid one, which raises error 380.
            xCommSettings = value
            Call Set_CommSettings()
        End Set

    End Property

    Public Property PortOpen() As Boolean
        'This property set/returns the state of the communications port. To open the port, set the property to True 
        'in code. To close the port, set the property to False. Setting the property will succeed unless an error 
        'occurs (such as the port is already closed or cannot be initialized). To check whether the port is already 
        'open or closed, test the property value. 
        Get
            PortOpen = XXcomm.IsOpen
        End Get

        Set(ByVal value As Boolean)
            Dim HoldErr As Integer
            Dim HoldErrText As String


            HoldErr = -1 'no error yet
            If value = True Then
                'Open the port
                If PortOpen = True Then
                    'Port already open!
                    RaiseError(8005, "Port already open")
                    Exit Property
                End If
                ' Exceptions from Open are caught into Err and raised again as error 8002 with the
                ' same description.
                On Error Resume Next
                XXcomm.Open()
                HoldErr = Err.Number
                HoldErrText = Err.Description
                On Error GoTo 0

                If HoldErr <> 0 Then
                    'Port did not open!
                    RaiseError(8002, HoldErrText)
                    Exit Property
                End If

            Else
                'Fail safe correction: we CAN NOT CLOSE a port that is not open.
                If PortOpen = False Then
                    RaiseError(8012, "The device is not open")
                    Exit Property
                End If
                ' A failed Close is raised again as error 8012, the same number used for closing a
                ' port that is not open.
                On Error Resume Next
                XXcomm.Close()
                HoldErr = Err.Number
                HoldErrText = Err.Description
                On Error GoTo 0


                If HoldErr <> 0 Then
                    'Port did not close!
                    RaiseError(8012, HoldErrText)
                    Exit Property
                End If
            End If
        End Set

    End Property

    ''' <summary>
    ''' Shared timer kept in Static locals, so every instance and caller uses one start tick and one
    ''' duration. Mode TIMER_START records the current tick and msec and returns False. Mode
    ''' TIMER_DONE returns True once msec have passed, for example started at 1000 with msec 2000
    ''' gives True from tick 3000 on. Any other mode returns False.
    ''' </summary>
    Public Function xTimer1(ByVal msec As Integer, ByVal mode As Integer) As Boolean
        'Set timer, if tempo mode = 1; else for check, if tempo mode = 2;
        'Return True or False

        Static xtemp As Integer
        Static xtempo As Integer
        Dim xtempo2 As Integer

        Select Case mode

            Case TIMER_START
                xtemp = GetTickCount()
                xtempo = msec

            Case TIMER_DONE
                xtempo2 = GetTickCount()
                ' A start tick above the current tick means the 32-bit tick counter wrapped, and
                ' that counts as done. On True the start tick moves to now.
                If xtemp > xtempo2 OrElse (xtempo2 - xtemp) >= xtempo Then
                    xtemp = xtempo2
                    Return True
                End If


        End Select
    End Function


    ''' <summary>
    ''' Returns at once if CTS is already high. Otherwise it polls until msec pass, pumping Windows
    ''' messages, so UI handlers (including ones that call back into this object) can run during the
    ''' wait.
    ''' </summary>
    Private Function WaitForCtsHolding(ByVal msec As Integer) As Boolean
        If XXcomm.CtsHolding = True Then
            Return True
        End If

        Call xTimer1(msec, TIMER_START)
        Do Until xTimer1(0, TIMER_DONE)
            Application.DoEvents()
            If XXcomm.CtsHolding = True Then Exit Do
        Loop

        ' The result is the CTS state when the loop ends, not whether the timer expired.
        Return (XXcomm.CtsHolding)

    End Function

    Public WriteOnly Property Output() As String
        'This property sends a character (or binary data) to the communications port. A single byte can be 
        'transmitted by specifying CHR(n). For binary data, the LEFT$() function can be used in a loop to pick off 
        'one character at a time.

        'The RTS line can be used to do handshaking with an external peripheral before sending characters. This is 
        'accomplished by setting the Handshaking property. If CTS is True, output continues as usual. If it's false 
        'and RTS handshaking is turned on, the control waits for up to 2 seconds for CTS to become true. Without 
        'handshaking, no write timeout is used. 
        Set(ByVal value As String)
            Const NO_TIMEOUT As Integer = -1
            Dim ToutputLen As Integer

            ToutputLen = Len(value)

            ' An empty string sends nothing and raises no error.
            If ToutputLen = 0 Then Exit Property

            ' Each character becomes one byte and is written directly, so SerialPort.Encoding is
            ' never used for output.
            Dim tTempArray(ToutputLen - 1) As Byte
            Dim i As Integer

            For i = 0 To ToutputLen - 1
                tTempArray(i) = Asc(Mid$(value, i + 1, 1))
            Next

            If XXcomm.Handshake = Handshake.None Then
                ' -1 is SerialPort.InfiniteTimeout, so Write waits as long as it takes.
                If XXcomm.WriteTimeout <> NO_TIMEOUT Then XXcomm.WriteTimeout = NO_TIMEOUT

            Else
                ' With any handshaking, Write throws a TimeoutException after 2000 ms if flow
                ' control holds the data back.
                If XXcomm.WriteTimeout <> 2000 Then XXcomm.WriteTimeout = 2000
                ' Only plain RTS handshaking waits for CTS before writing. RTS with XOn/XOff
                ' relies on the write timeout alone.
                If XXcomm.Handshake = Handshake.RequestToSend Then
                    If Not WaitForCtsHolding(2000) Then
                        RaiseError(5, "Timeout overflow on write") ' Error 5: Invalid procedure call or argument
                        Exit Property
                    End If
                End If
            End If

            XXcomm.Write(tTempArray, 0, ToutputLen)

        End Set

    End Property

    Public ReadOnly Property InBufferCount() As Integer
        'This property returns the number of characters currently in the receive buffer. 
        Get
            Return XXcomm.BytesToRead
        End Get
    End Property

    Public ReadOnly Property OutBufferCount() As Integer
        'This property returns the number of characters currently in the transmit buffer. 
        Get
            Return XXcomm.BytesToWrite
        End Get
    End Property

    Public Sub DiscardInBuffer()
        'This method clears the input buffer at runtime. 
        XXcomm.DiscardInBuffer()
    End Sub

    Public ReadOnly Property Input() As String
        'This property returns the characters in the receive buffer as a string variable.
        Get
            Dim tInBufferCount As Integer

            Dim tTempString As String
            Dim tTempArray() As Byte

            tTempString = ""
            tInBufferCount = InBufferCount 'Get # of bytes in RX_Buff

            ' SerialPort.Read waits for at least one byte, so returning early on an empty buffer
            ' keeps this getter from blocking.
            If tInBufferCount < 1 Then Input = "" : Exit Property

            ReDim tTempArray(tInBufferCount - 1)
            Dim ByteRead, CharacterRead As Integer
            ByteRead = XXcomm.Read(tTempArray, 0, tInBufferCount)

            If ByteRead > 0 Then
                ' One character per byte read, from 0 to 255. Read may return fewer bytes than
                ' requested, and only those are used.
                tTempString = New String(Chr(0), ByteRead)
                For CharacterRead = 0 To ByteRead - 1
                    Mid$(tTempString, CharacterRead + 1, 1) = Chr(tTempArray(CharacterRead))
                Next
            End If

            Input = tTempString

        End Get
    End Property

    Public Property ReceivedBytesThreshold() As Integer
        'This property sets or returns the number of bytes in the receive buffer before a DataReceived event occurs. 
        Get
            ReceivedBytesThreshold = XXcomm.ReceivedBytesThreshold
        End Get

        Set(ByVal value As Integer)
            ' DataReceived fires once at least this many bytes are waiting. SerialPort rejects
            ' values below 1.
            XXcomm.ReceivedBytesThreshold = value

        End Set

    End Property


    Public Property EventsEnabled() As Boolean
        'If EventsEnabled is set, events are raised for received data, communication errors and pin changes. 
        'This setting is disabled by default. 
        Get
            EventsEnabled = xEventsEnabled
        End Get

        Set(ByVal value As Boolean)
            xEventsEnabled = value
        End Set
    End Property

    Public Sub New()
        Call Initialize_Class()
    End Sub

End Class
