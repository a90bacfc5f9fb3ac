' Wraps a System.Net.Sockets socket in a COM-visible object with serial-port style properties: set
' Settings and CommPort, set PortOpen to True to connect, write Output to send, and read xInput to
' receive. Public properties call private helpers that return False on failure after storing a
' Winsock-style number and text in WS_ErrNumber and WS_ErrDesc, and the property then raises that
' pair as a COM error. The socket is non-blocking, and each wait is a loop of short Poll calls
' with Application.DoEvents between rounds. Busy flags, checked by Check_Free, refuse a second
' call that arrives through DoEvents while the first is still waiting.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<ProgId("xsock_NET.xsock")> _
Public Class xsock

    ''' <summary>
    ''' Winsock error numbers stored in WS_ErrNumber. WSABASEERR is also the "no specific code"
    ''' value and, in the wait loops, the 10000 microsecond (10 ms) Poll timeout for the error
    ''' check.
    ''' </summary>
    Private Const WSABASEERR        As Integer =  10000 '  No Error
    Private Const WSAEWOULDBLOCK    As Integer =  10035
    Private Const WSAEINPROGRESS    As Integer =  10036
    Private Const WSAEADDRNOTAVAIL  As Integer =  10049
    Private Const WSAETIMEDOUT      As Integer =  10060
    Private Const WSAECONNREFUSED   As Integer =  10061
    Private Const WSANOTINITIALISED As Integer =  10093

    ''' <summary>
    ''' Bounds enforced by the InBufferSize and OutBufferSize setters. The receive buffer is
    ''' allocated at InBufferSize bytes, and a send longer than OutBufferSize is refused.
    ''' </summary>
    Private Const MIN_INBUFFERSIZE  As Integer =  64
    Private Const MIN_OUTBUFFERSIZE As Integer =  64
    Private Const MAX_INBUFFERSIZE  As Integer = 1024
    Private Const MAX_OUTBUFFERSIZE As Integer = 1024
    Private Const def_InBufferSize  As Integer = 1024
    Private Const def_OutBufferSize As Integer = 1024
    Private Const def_CommPort      As Integer = 8000
    Private Const def_Settings      As String  = "LocalHost"
    ''' <summary>
    ''' Timeouts count outer rounds of the wait loops. Each round polls up to 10 × (90 ms + 10 ms),
    ''' so one round is about a second at most and the default of 20 is roughly 20 seconds.
    ''' </summary>
    Private Const def_ConnectTimeout As Integer   = 20
    Private Const def_ReceiveTimeout As Integer   = 20


''' <summary>
''' Read only inside ConnectIP when the socket is built, so a change takes effect at the next
''' connect.
''' </summary>
Public Enum ProtocolEnum

    sckTCPProtocol = 0
    sckUDPProtocol = 1

End Enum

Private sckProtocol         As ProtocolEnum

Private IPsock              As Socket
''' <summary>
''' Pending error pair written by the helpers and consumed by the ErrNumber and ErrDesc getters,
''' which clear it as they read.
''' </summary>
Private WS_ErrDesc          As String  = ""
Private LocalHost           As String  = ""
Private LocalIP2            As String  = ""
Private RemoteIP            As String  = ""
Private sRemoteHostname     As String  = ""
Private WS_ErrNumber        As Integer
''' <summary>
''' Socket handle as an integer. Zero means no socket, which is what Check_Free(True) tests.
''' ConnectIP sets it and CloseSocket resets it.
''' </summary>
Private conIPsock           As Integer
Private xInBufferSize       As Integer
Private xOutBufferSize      As Integer
Private sRemotePort         As Integer
Private xConnectTimeout     As Integer
Private xReceiveTimeout     As Integer
Private WS_Loaded           As Boolean
''' <summary>
''' Set while a helper sits in its wait loop. Application.DoEvents can run event code that calls
''' back into this object, and Check_Free refuses new work while any of these flags is set.
''' </summary>
Private connectIP_Busy      As Boolean
Private recvIP_Busy         As Boolean
Private sendIP_Busy         As Boolean
Private ConnectInProgress   As Boolean
Private RecvInProgress      As Boolean
Private SendInProgress      As Boolean
Private WaitInProgress      As Boolean
Private BlockingCallCancelled As Boolean
''' <summary>
''' Set by TerminateLastCall and checked by each wait loop after DoEvents. It is reset when it is
''' honoured.
''' </summary>
Private CancelWaitingSelect  As Boolean
Private sConnected          As Boolean


Public Sub New()

    ' Only stores defaults; no socket exists until PortOpen is first set.
    Initialize_Class()

End Sub

Private Sub Initialize_Class()

    xInBufferSize = def_InBufferSize
    xOutBufferSize = def_OutBufferSize
    sRemotePort = def_CommPort
    sRemoteHostname = def_Settings
    xConnectTimeout = def_ConnectTimeout
    xReceiveTimeout = def_ReceiveTimeout
' class starts with TCP !

End Sub

''' <summary>
''' Raises a COM-style error whose number is the base plus eNumber, e.g. 380 gives &amp;H8004017C.
''' The plain number is passed as the error source text.
''' </summary>
Private Sub RaiseError(ByVal eNumber As Integer, ByVal eDesc As String)
Const XSOCK_BASE As Integer = &H80040000

    Err.Raise(XSOCK_BASE + eNumber, CStr(eNumber), eDesc)

End Sub

''' <summary>
''' Called from the PortOpen setter on first use. A probe socket is created and closed at once, so
''' WS_Loaded records only that creation succeeded; on failure the error pair is left for the caller
''' to raise.
''' </summary>
Private Sub skWSock_Initialize()
' Initializes the class.

  Try
    IPsock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
  Catch ex As SocketException
    WS_ErrNumber = ex.ErrorCode
    WS_ErrDesc = ex.Message
    Exit Sub
  End Try

  CloseSocket()
  WS_Loaded = True

End Sub

Private Sub CleanUp()
' Closes the socket if it is open.

    If Not WS_Loaded Then Exit Sub
    If IPsock IsNot Nothing Then
        CloseSocket()
    End If
    sConnected = False
    WS_Loaded = False

End Sub

Public Property xProtocol() As ProtocolEnum

    Get
        Return sckProtocol
    End Get
    Set(ByVal Value As ProtocolEnum)
        sckProtocol = Value
    End Set

End Property

Private ReadOnly Property ErrDesc() As String
' Return the message to be displayed.

    Get
        ' Reading clears the stored text, so raiseError(ErrNumber, ErrDesc) consumes the pair and
        ' the next failure starts clean.
        Dim Desc    As String = WS_ErrDesc

        WS_ErrDesc = ""                         ' Clears the description
        If Desc = "" Then Desc = "<undefined error>"
        Return Desc
    End Get

End Property

Private ReadOnly Property ErrNumber() As Integer
' Return the number that points to the message to be displayed.

    Get
        Dim Number  As Integer = WS_ErrNumber

        WS_ErrNumber = 0
        ' A failure that left no number reports WSABASEERR rather than zero.
        If Number = 0 Then Number = WSABASEERR
        Return Number
    End Get

End Property

Public Property Settings() As String
' Host Name or IP to connect

    Get
        Return sRemoteHostname
    End Get
    Set(ByVal Value As String)
        sRemoteHostname = Value
    End Set

End Property

Public Property CommPort() As Integer

    Get
        Return sRemotePort
    End Get
    Set(ByVal Value As Integer)
        ' Zero passes here but is refused when PortOpen is set to True.
        If Value < 0 OrElse Value > 65535 Then
            RaiseError(380, "Invalid property value")
            Exit Property
        End If
        sRemotePort = Value
    End Set

End Property

Public ReadOnly Property Connected() As Boolean

    Get
        Return sConnected
    End Get

End Property

Public Property PortOpen() As Boolean
' Opens or closes port.

    Get
        ' GetSelectState's outputs are read, write and error readiness in that order, whatever the
        ' local names say. If it fails (busy or exception), the last known sConnected is returned.
        If Not Connected Then Return False

        Dim HasBytes    As Boolean
        Dim IsClosing   As Boolean
        Dim HasError    As Boolean

        If GetSelectState(HasBytes, IsClosing, HasError) Then
            If HasError Then
                DisconnectIP()
            ElseIf HasBytes Then
                ' A socket that is readable but has no bytes waiting has been closed by the remote
                ' side. When bytes are waiting, the link is still open and the bytes are left for
                ' the caller.
                If InBufferCount = 0 Then DisconnectIP()
            End If
        End If
        Return sConnected
    End Get
    Set(ByVal Value As Boolean)
        If Not WS_Loaded Then
            skWSock_Initialize()
            If Not WS_Loaded Then
                raiseError(ErrNumber, ErrDesc)
                Exit Property
            End If
        End If
        If Value Then
            ' Reading PortOpen here can itself disconnect a dead link, so a stale connection does
            ' not block a new connect.
            If sConnected AndAlso PortOpen Then
                raiseError(8005, "Port already open")
                Exit Property
            End If
            If sRemoteHostname = "" Then
                raiseError(8002, "Invalid remote IP")
                Exit Property
            End If
            If sRemotePort = 0 Then
                raiseError(8002, "Invalid port number")
                Exit Property
            End If
            ' ConnectIP returns only after the connect completes, fails, times out or is
            ' cancelled.
            sConnected = ConnectIP(sRemoteHostname, sRemotePort)
            If Not sConnected Then
                raiseError(ErrNumber, ErrDesc)
                Exit Property
            End If
            Application.DoEvents()
            ' The second check catches a peer that accepted and then closed at once (readable with
            ' zero bytes) or a socket in error. Both end in DisconnectIP, and the result is
            ' reported as a refusal.
            If Not PortOpen Then
                WS_ErrNumber = WSAECONNREFUSED
                WS_ErrDesc = "<connect() refused>"
                raiseError(ErrNumber, ErrDesc)
                Exit Property
            End If
        Else
            If Not sConnected Then
                raiseError(8012, "The device is not open")
                Exit Property
            End If
            ' DisconnectIP fails only while another helper is busy; the socket then stays open.
            If Not DisconnectIP() Then
                raiseError(ErrNumber, ErrDesc)
                Exit Property
            End If
        End If
    End Set

End Property

Public ReadOnly Property InBufferCount() As Integer
' Return the number of bytes of data currently in
' the receive buffer.

    Get
        Dim InBuffCount As Integer

        ' On failure the error is raised; the 0 below is returned only if execution continues past
        ' the raise.
        If Not recvIPCount(InBuffCount) Then
            raiseError(ErrNumber, ErrDesc)
        Else
            Return InBuffCount
        End If
        Return 0
    End Get

End Property

Public WriteOnly Property Output() As String
' Send blocking data.
' Generates error message if send failed

    Set(ByVal Value As String)
        Dim bOut()      As Byte
        Dim n           As Integer
        Dim outLen      As Integer

        ' Each character becomes one byte through Asc, so the string is sent as single-byte text.
        ' A 1500-character value with the default OutBufferSize of 1024 fails in sendIP with
        ' "<MessageSize too large>", and an empty string sends nothing.
        outLen = Len(Value)
        If outLen = 0 Then Exit Property
        ReDim bOut(outLen - 1)
        For n = 0 To outLen - 1
            bOut(n) = CByte(Asc(Mid(Value, n + 1, 1)))
        Next n
        If Not sendIP(outLen, bOut) Then
            raiseError(ErrNumber, ErrDesc)
            Exit Property
        End If
    End Set

End Property

Public ReadOnly Property xInput() As String
' Receive blocking data. Generates error message if receive failed.

    Get
        Dim bIn             As Byte()
        Dim cbTransferred   As Integer
        Dim n               As Integer
        Dim recvResult      As String

        recvResult = ""
        ' The buffer is exactly InBufferSize bytes, which is also the count recvIP asks Receive
        ' for, so the two must stay equal.
        cbTransferred = xInBufferSize
        ReDim bIn(cbTransferred-1)

        If Not recvIP(cbTransferred, bIn) Then
            raiseError(ErrNumber, ErrDesc)
            Return recvResult
        End If

        ' A zero count means the socket was readable with no data, i.e. the peer closed. An empty
        ' string is returned and no error is raised.
        If cbTransferred > 0 Then
            recvResult = New String(Chr(0), cbTransferred)
            For n = 1 To cbTransferred
                Mid(recvResult, n, 1) = Chr(bIn(n-1))
            Next n
        End If
        Return recvResult
    End Get

End Property

Public Property InBufferSize() As Integer
' Gets or sets the size of the receive buffer.

    Get
        Return xInBufferSize
    End Get
    Set(ByVal Value As Integer)
        ' Applies to later receives only; a receive already waiting uses the size it started with.
        If Value < MIN_INBUFFERSIZE Or Value > MAX_INBUFFERSIZE Then
            RaiseError(380, "Invalid property value")
            Exit Property
        End If
        xInBufferSize = Value
    End Set

End Property

Public Property OutBufferSize() As Integer
' Gets or sets the size of the sending buffer.

    Get
        Return xOutBufferSize
    End Get
    Set(ByVal Value As Integer)
        If Value < MIN_OUTBUFFERSIZE Or Value > MAX_OUTBUFFERSIZE Then
            RaiseError(380, "Invalid property value")
            Exit Property
        End If
        xOutBufferSize = Value
    End Set

End Property

Public Property ConnectTimeout() As Integer

    Get
        Return xConnectTimeout
    End Get
    Set(ByVal Value As Integer)
        ' Counted in wait-loop rounds of about a second each, so the range is roughly 5 to 120
        ' seconds.
        If Value < 5 Or Value > 120 Then
            RaiseError(380, "Invalid property value")
            Exit Property
        End If
        xConnectTimeout = Value
    End Set

End Property

Public Property ReceiveTimeout() As Integer

    Get
        Return xReceiveTimeout
    End Get
    Set(ByVal Value As Integer)
        If Value < 5 Or Value > 120 Then
            RaiseError(380, "Invalid property value")
            Exit Property
        End If
        xReceiveTimeout = Value
    End Set

End Property

Public Property LocalHostIP2() As String

    Get
        Return LocalIP2
    End Get
    Set(ByVal Value As String)
        ' An empty value removes the local bind, and ConnectIP then lets the system choose the
        ' local address.
        If Value = "" OrElse IsIpAddr(Value) Then
            LocalIP2 = Value
        Else
            RaiseError(380, "Invalid property value")
            Exit Property
        End If
    End Set

End Property

Private Function IsIpAddr(ByRef ip As String) As Boolean
' Returns True if string is valid IPv4 address format.

Dim n       As Integer
Dim I       As Integer
Dim kar     As String

Const Dots As Integer = 3

    For I = 1 To Len(ip)
        kar = Mid(ip, I, 1)
        Select Case kar
            Case "."
                n = n + 1
            Case "0" To "9"
            Case Else
                Exit Function
        End Select
    Next

    If n = Dots Then
        Return True
    End If

End Function

''' <summary>
''' Returns False, with the reason in the error pair, while any helper is mid-wait. With CheckSocket
''' True it also needs a socket handle. ConnectIP and DisconnectIP pass False because they do not
''' need an existing socket.
''' </summary>
Private Function Check_Free(CheckSocket As Boolean) As Boolean
' Checks if fit for executing a request

    If connectIP_Busy Then
        WS_ErrNumber = WSABASEERR
        WS_ErrDesc = "<connectIP() in progress>"
    ElseIf recvIP_Busy Then
        WS_ErrNumber = WSABASEERR
        WS_ErrDesc = "<recvIP() in progress>"
    ElseIf SendIP_Busy Then
        WS_ErrNumber = WSABASEERR
        WS_ErrDesc = "<sendIP() in progress>"
    ElseIf checkSocket AndAlso conIPsock = 0 Then
        WS_ErrNumber = WSABASEERR
        WS_ErrDesc = "<connectIP() not done>"
    Else
        Return True
    End If

End Function

Private Sub CloseSocket()
' Close TCP/IP connection

    Try
        ' The handle is cleared even if Close throws, so Check_Free(True) treats the socket as
        ' gone either way.
        IPsock.Close()
    Catch ex As Sockets.SocketException
        WS_ErrNumber = ex.ErrorCode
        WS_ErrDesc = ex.Message
    End Try
    IPsock = Nothing
    conIPsock = 0

End Sub

Private Function ConnectIP(ByRef xRemoteIP As String, ByVal RemotePort As Integer) As Boolean
' Establish an IP connection
' Parameters:
'   xRemoteIP   Remote Hostname or IPv4 address
'               Examples:  "localhost", "127.0.0.1", ...
'   RemotePort  Remote Port

Dim n As Integer
Dim I As Integer
Dim TimeTick As Integer
Dim LocalEP As IPEndPoint

Dim Addr As IPAddress
Dim IPep As IPEndPoint
Dim IPH  As IPHostEntry

    If Not Check_Free(False) Then
        Exit Function
    End If
    ' Every path from here leaves through ConnectIP_Exit, which clears the busy flag; the function
    ' result stays False unless the write poll succeeds.
    connectIP_Busy = True

    ' A reconnect first drops the previous socket.
    If conIPsock <> 0 Then CloseSocket()

    Try
        If sckProtocol = ProtocolEnum.sckTCPProtocol Then
            IPsock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Else
            IPsock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        End If
        IPsock.DontFragment = True
    Catch ex As Sockets.SocketException
        WS_ErrNumber = ex.ErrorCode
        WS_ErrDesc = ex.Message
        GoTo ConnectIP_Exit
    End Try

    conIPsock = IPsock.Handle.ToInt32

    Try
        If IPsock.Blocking Then
            ' Non-blocking mode makes Connect return at once (a TCP connect throws
            ' WSAEWOULDBLOCK), and the wait happens in the Poll loop below, where DoEvents and
            ' cancel can run.
            IPsock.Blocking = False
        End If
    Catch ex As Sockets.SocketException
        WS_ErrNumber = ex.ErrorCode
        WS_ErrDesc = ex.Message
        CloseSocket()
        GoTo ConnectIP_Exit
    End Try

    If LocalIP2 <> "" Then
        Try
            Addr = IPAddress.Parse(LocalIP2)
            ' Port 0 lets the system pick the local port; only the address is fixed.
            LocalEP = New IPEndPoint(addr, 0)
            IPsock.Bind(LocalEP)
        Catch ex As Sockets.SocketException
            WS_ErrNumber = ex.ErrorCode
            WS_ErrDesc = ex.Message
            CloseSocket()
            GoTo ConnectIP_Exit
        Catch ex As System.FormatException
            WS_ErrNumber = WSAEADDRNOTAVAIL
            WS_ErrDesc = ex.Message & " (" & LocalIP2 & ")"
            CloseSocket()
            GoTo ConnectIP_Exit
        End Try
        LocalEP = Nothing
    End If

    ' Names go through DNS, while dotted digit strings skip it and are parsed directly.
    If Not IsIpAddr(xRemoteIP) Then

        Try
            IPH = System.Net.Dns.GetHostEntry(xRemoteIP)
        Catch ex As Sockets.SocketException
            WS_ErrNumber = ex.ErrorCode
            WS_ErrDesc = ex.Message & " (" & xRemoteIP & ")"
            CloseSocket()
            GoTo ConnectIP_Exit
        End Try

        RemoteIP = ""
        ' The first IPv4 entry wins. An empty address list leaves RemoteIP empty, which the check
        ' below reports as WSAEADDRNOTAVAIL.
        For I = 0 To UBound(IPH.AddressList)
            If IPH.AddressList(I).AddressFamily = AddressFamily.InterNetwork Then
                RemoteIP = IPH.AddressList(I).ToString
                exit for
            End If
        Next

        If RemoteIP = "" Then
            WS_ErrNumber = WSAEADDRNOTAVAIL
            WS_ErrDesc = "Resolve IPv4-Address failed (" & xRemoteIP & ")"
            CloseSocket()
            GoTo ConnectIP_Exit
        End If

    Else
        RemoteIP = xRemoteIP
    End If

    ConnectInProgress = True

    Try
        Addr = IPAddress.Parse(RemoteIP)
        IPep = New IPEndPoint(addr, RemotePort)
        ipsock.Connect(IPep)
    Catch ex As System.FormatException
        WS_ErrNumber = WSAEADDRNOTAVAIL
        WS_ErrDesc = ex.Message & " (" & RemoteIP & ")"
        ConnectInProgress = False
        CloseSocket()
        GoTo ConnectIP_Exit
    Catch ex As Sockets.SocketException
        ' WSAEWOULDBLOCK means the non-blocking connect is under way, so control falls through to
        ' the wait loop.
        If ex.ErrorCode <> WSAEWOULDBLOCK Then
            WS_ErrNumber = ex.ErrorCode
            WS_ErrDesc = ex.Message
            ConnectInProgress = False
            CloseSocket()
            GoTo ConnectIP_Exit
        End If    'WSAEWOULDBLOCK:
    End Try

    ConnectInProgress = False
    WaitInProgress = True

    Do
        For n = 1 To 10
            Try
                ' Writability signals a completed TCP connect. Each inner pass waits up to 90 ms
                ' for it, then up to 10 ms for an error.
                If ipsock.Poll(90000, SelectMode.SelectWrite) Then   ' connect() completed?
                    ConnectIP = True ' indicate success
                    Exit Do
                End If
            Catch ex As Sockets.SocketException
                WS_ErrNumber = ex.ErrorCode
                WS_ErrDesc = ex.Message
                CloseSocket()
                Exit Do
            End Try
            Try
                If ipsock.Poll(WSABASEERR, SelectMode.SelectError) Then  ' connect() failed
                    WS_ErrNumber = WSAECONNREFUSED
                    WS_ErrDesc = "<connect() refused>"
                    CloseSocket()
                    Exit Do
                End If
            Catch ex As Sockets.SocketException
                WS_ErrNumber = ex.ErrorCode
                WS_ErrDesc = ex.Message
                CloseSocket()
                Exit Do
            End Try
        Next n

        ' DoEvents runs once per outer round, about every second, so TerminateLastCall from UI
        ' code can be noticed here.
        Application.DoEvents()   '/// Required ///

        If CancelWaitingSelect Then
            CancelWaitingSelect = False
            WS_ErrNumber = WSABASEERR
            WS_ErrDesc = "<connect() cancelled>"
            CloseSocket()
            Exit Do
        End If

        TimeTick = TimeTick + 1
        ' With the default of 20 the connect gives up after about 20 rounds, closes the socket and
        ' reports WSAETIMEDOUT.
        If TimeTick >= xConnectTimeout Then
            WS_ErrNumber = WSAETIMEDOUT
            WS_ErrDesc = "<connect() timed out>"
            CloseSocket()
            Exit Do
        End If
    Loop

ConnectIP_Exit:
    WaitInProgress = False
    connectIP_Busy = False

End Function

''' <summary>
''' Reports Socket.Available without touching the busy flags, so it can run between other calls but
''' not during one.
''' </summary>
Private Function recvIPCount(ByRef cbRecv As Integer) As Boolean
' Gets number of bytes in receive buffer

    If Not Check_Free(true) Then       ' doesn't affect the free state
        Exit Function
    End If

    Try
        cbRecv = IPsock.Available
    Catch ex As Sockets.SocketException
        WS_ErrNumber = ex.ErrorCode
        WS_ErrDesc = ex.Message
        Exit Function
    End Try

    Return True ' indicate success
    
End Function

Private Function GetSelectState(ByRef xRead As Boolean, ByRef xWrite As Boolean, ByRef xExcept As Boolean) As Boolean

    If Not Check_Free(true) Then       ' doesn't affect the free state
        Exit Function
    End If

    xRead = False
    xWrite = False
    xExcept = False

    Try
        ' Each poll waits at most 1 ms, so the whole check costs about 3 ms.
        xRead = ipsock.Poll(1000, SelectMode.SelectRead)
        xWrite = ipsock.Poll(1000, SelectMode.SelectWrite)
        xExcept = ipsock.Poll(1000, SelectMode.SelectError)
    Catch ex As Sockets.SocketException
        WS_ErrNumber = ex.ErrorCode
        WS_ErrDesc = ex.Message
        Exit Function
    End Try

    Return True ' indicate success

End Function

''' <summary>
''' bIn must hold at least InBufferSize bytes because Receive is asked for that many. A readable
''' socket with no data returns True with cbRecv 0.
''' </summary>
Private Function recvIP(ByRef cbRecv As Integer, ByRef bIn() As Byte) As Boolean
' Receive a block of bytes

Dim i As Integer
Dim tmr As Integer

    If Not Check_Free(True) Then
        Exit Function
    End If

    recvIP_Busy = True
    WaitInProgress = True

    Do
        For i = 1 To 10

            Try
                If IPsock.Poll(90000, SelectMode.SelectRead) Then
                    ' Up to InBufferSize bytes are taken in one Receive; more data stays in the
                    ' socket for the next call.
                    cbRecv = IPsock.Receive(bIn, xInBufferSize, SocketFlags.None)
                    recvIP = True
                    Exit Do
                End If
            Catch ex As Sockets.SocketException
                WS_ErrNumber = ex.ErrorCode
                WS_ErrDesc = ex.Message
                Exit Do
            End Try

            Try
                ' Unlike ConnectIP, a failure here leaves the socket open; PortOpen's next read
                ' decides whether to disconnect.
                If IPsock.Poll(WSABASEERR, SelectMode.SelectError) Then
                    WS_ErrNumber = WSABASEERR
                    WS_ErrDesc = "<recv() failed>"
                    Exit Do
                End If
            Catch ex As Sockets.SocketException
                WS_ErrNumber = ex.ErrorCode
                WS_ErrDesc = ex.Message
                Exit Do
            End Try

      Next i

        Application.DoEvents()
      
        If CancelWaitingSelect Then
            CancelWaitingSelect = False
            WS_ErrNumber = WSABASEERR
            WS_ErrDesc = "<recv() cancelled>"
            exit Do
        End If

        tmr = tmr + 1
        ' The count grows once per outer round, so with ReceiveTimeout 20 the call waits about 20
        ' rounds before reporting WSAETIMEDOUT.
        If tmr >= xReceiveTimeout Then
            WS_ErrNumber = WSAETIMEDOUT
            WS_ErrDesc = "<recv() timed out>"
            Exit Do
        End If
    Loop

    WaitInProgress = False
    recvIP_Busy = False

End Function

Private Function sendIP(ByVal cbSend As Integer, ByVal bOut() As Byte) As Boolean
' sends a block of bytes

Dim i As Integer
Dim sent As Integer

    If Not Check_Free(True) Then
        Exit Function
    End If

    ' A message longer than OutBufferSize is refused whole; nothing is sent.
    If cbSend > xOutBufferSize Then
        WS_ErrNumber = WSABASEERR
        WS_ErrDesc = "<MessageSize too large>"
        Exit Function
    End If

    sendIP_Busy = True
    SendInProgress = True

    Try
        ' A non-blocking Send may take only part of the buffer. The offset advances by each result
        ' and the writable poll waits up to 90 ms before the next try, e.g. 1000 bytes sent as 600
        ' then 400.
        Do While sent < cbSend
            sent = sent + IPsock.Send(bOut, sent, cbSend - sent, SocketFlags.None)
            If sent < cbSend Then IPsock.Poll(90000, SelectMode.SelectWrite)
        Loop
    Catch ex As Sockets.SocketException
        WS_ErrNumber = ex.ErrorCode
        WS_ErrDesc = ex.Message
        SendInProgress = False
        GoTo sendIP_Exit
    End Try

    SendInProgress = False
    WaitInProgress = True

    ' No tick counter here, so this wait ends only on writability, an error, an exception other
    ' than WSAEINPROGRESS, or a cancel.
    Do
        For i = 1 To 10
            Try
                If IPsock.Poll(90000, SelectMode.SelectWrite) Then
                    sendIP = True
                    Exit Do
                End If
            Catch ex As Sockets.SocketException
                If ex.ErrorCode <> WSAEINPROGRESS Then
                    WS_ErrNumber = ex.ErrorCode
                    WS_ErrDesc = ex.Message
                    Exit Do
                End If
            End Try
            Try
                If IPsock.Poll(WSABASEERR, SelectMode.SelectError) Then
                    WS_ErrNumber = WSABASEERR
                    WS_ErrDesc = "<send() failed>"
                    Exit Do
                End If
            Catch ex As Sockets.SocketException
                If ex.ErrorCode <> WSAEINPROGRESS Then
                     WS_ErrNumber = ex.ErrorCode
                     WS_ErrDesc = ex.Message
                    Exit Do
                End If
            End Try
        Next i

        Application.DoEvents()

        If CancelWaitingSelect Then
            CancelWaitingSelect = False
            WS_ErrNumber = WSABASEERR
            WS_ErrDesc = "<send() cancelled>"
            exit Do
        End If
    Loop

sendIP_Exit:
    WaitInProgress = False
    sendIP_Busy = False

End Function

''' <summary>
''' Only flags the request and returns at once. A waiting helper sees it after its next DoEvents, up
''' to about a second later. Returns False when nothing is waiting.
''' </summary>
Public Function TerminateLastCall() As Boolean

    If Not WaitInProgress Then
        Exit Function
    End If
    CancelWaitingSelect = True
    TerminateLastCall = True

End Function

Private Function DisconnectIP() As Boolean

    ' The socket is not closed while another call is busy; then the function returns False.
    If Not Check_Free(False) Then Exit Function
    ' Needs no handle, so it also clears a socket that is already gone.
    CloseSocket()
    sConnected = false
    DisconnectIP = true

End Function

''' <summary>
''' Releases the socket if one was ever set up.
''' </summary>
Public Sub QueryUnload()
' Ensures that the socket is released before termination.

  CleanUp()

End Sub

End Class
