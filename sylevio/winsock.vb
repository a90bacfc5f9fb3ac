' Wraps a .NET Socket in an event-driven object for TCP or UDP, with properties, error numbers and
' events (Connect, ConnectionRequest, DataArrival, Close, xError) in the style of the Winsock
' control. Listen binds a local endpoint; for TCP it starts a listener thread that raises
' ConnectionRequest, and for UDP it starts the receive thread directly. SendData reuses a live
' socket or builds a new one, resolves and connects, sends, and then starts the receive thread.
' The receive thread fills the shared recvBuffer and cbRecv and raises DataArrival, and GetData
' turns those bytes into a string. xClose stops both threads, closes the sockets and clears the
' remote fields.
Option Explicit On
Imports System
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' Legacy Error codes for back-compatibility
<System.Runtime.InteropServices.ProgId("winsock_NET.winsock")>
Public Class winsock
    ''' <summary>
    ''' Receive and ReceiveFrom read at most this many bytes per call, so one DataArrival never
    ''' reports more than 2048.
    ''' </summary>
    Const MAX_RECVLEN As Integer = 2048
    ''' <summary>
    ''' VB array bounds are inclusive, so declaring recvBuffer(MAX_RECVLEN0) gives exactly
    ''' MAX_RECVLEN elements, indices 0 to 2047.
    ''' </summary>
    Const MAX_RECVLEN0 As Integer = MAX_RECVLEN - 1
    ''' <summary>
    ''' Used as the generic error number whenever a non-socket exception is reported through xError
    ''' or Err.Raise.
    ''' </summary>
    Const WSABASEERR As Integer = 10000
    Const WSAEINVAL As Integer = 10022
    Const WSAEWOULDBLOCK As Integer = 10035
    Const WSAEINPROGRESS As Integer = 10036
    Const WSAEADDRNOTAVAIL As Integer = 10049
    Const WSAEISCONN As Integer = 10056
    Const WSAENOTCONN As Integer = 10057
    Const WSAETIMEDOUT As Integer = 10060
    Const WSAECONNREFUSED As Integer = 10061
    Const WSANOTINITIALISED As Integer = 10093
    '

    ' Modulweite Variable
    Private recvBuffer(MAX_RECVLEN0) As Byte
    ''' <summary>
    ''' Listener thread, set only by Listen for TCP; xxClose aborts it and sets it to Nothing.
    ''' </summary>
    Private listThread As Thread    ' Threadpuffer
    Private recvThread As Thread
    '

    ' Modulweite Objektreferenzen
    Private wsock As Socket         ' Referenz auf aktuellen Socket
    ''' <summary>
    ''' Holds the connection returned by the listening socket's Accept only while ConnectionRequest
    ''' runs; Accept hands it out, and otherwise the listener thread closes it.
    ''' </summary>
    Private listSock As Socket      ' Name listener socket
    ''' <summary>
    ''' Target of UDP SendTo on an existing socket, and updated by the receive thread with the
    ''' sender of the latest packet or the TCP peer.
    ''' </summary>
    Private xRemoteEP As IPEndPoint ' Gibt EndPoint vom entfernten PC zurück
    '

    ' Winsock-Properties
    Private xSocketType As SocketType ' Socket Type
    Private xProtocolType As ProtocolType ' Name protocol
    Private xLocalHostName As String ' Gibt Namen des localen Hosts zurück
    Private xLocalIP As String      ' Name of LocalIP
    Private xRemoteHostIP As String ' IP-Adresse des entfernten Hosts
    Private xRemoteHost As String   ' Name of RemoteHost
    ''' <summary>
    ''' Written by Listen, SendData, AcceptedSocket, the receive and listener threads and xxClose;
    ''' read through SocketState.
    ''' </summary>
    Private xSocketState As SocketStateEnum ' Gibt den Status der Winsock-Steuerelements an.
    Private xLocalPort As Integer   ' Name local Port-Nummer
    Private xRemotePort As Integer  ' Port des entfernten Hosts
    ''' <summary>
    ''' Byte count of the data in recvBuffer, shared between the receive thread, which sets it, and
    ''' GetData, which consumes it and resets it to 0.
    ''' </summary>
    Private cbRecv As Integer       ' Count of Bytes in Buffer Recv
    ''' <summary>
    ''' Set only by Bind when the requested LocalIP matches an IPv4 address of this host; SendData
    ''' binds the new socket only when it is True.
    ''' </summary>
    Private BindIP As Boolean       ' Bind to specific LocalIP
    '

    ' Sonstige Felder
    Private Finalizing As Boolean   ' We are unload, to disable error messages
    '

    ' Winsock-Events
    Public Event Connect()          '  Wird ausgelöst, wenn eine Verbindung zu einem entfernten Computer hergestellt wurde.
    ''' <summary>
    ''' Handle is the listening socket's accepted connection handle cast to Integer; pass it back to
    ''' Accept during this event to take the connection.
    ''' </summary>
    Public Event ConnectionRequest(ByVal Handle As Integer) ' Tritt ein, wenn ein entfernter Computer eine Verbindung herstellen will.
    ''' <summary>
    ''' Raised on the receive thread, which calls Receive again right after the handler returns and
    ''' overwrites recvBuffer and cbRecv, so GetData must be called inside the handler.
    ''' </summary>
    Public Event DataArrival(ByVal bytesTotal As Integer) ' Wird nach Empfang neuer Daten ausgelöst.
    Public Event Close()            ' Remote host closed the connection
    ''' <summary>
    ''' Number is a socket error code or WSABASEERR, Source names the step that failed, such as
    ''' "SendData_Connect".
    ''' </summary>
    Public Event xError(ByVal Number As Integer, ByVal Description As String, ByVal Source As String)
    '

    Enum SocketStateEnum
        ''' <summary>
        ''' ssUndefined is set when a receive or listener loop ends after an error, or when closing
        ''' finds no socket.
        ''' </summary>
        ssClosed = 0
        ssConnected = 1
        ssListening = 2
        ssUndefined = 3
    End Enum

    ''' <summary>
    ''' Fills the defaults before any property is read: UDP, this host's name, its first IPv4
    ''' address and no remote peer.
    ''' </summary>
    Public Sub New()
        ' Default Initialisation of our Socket-Class.
        Initialize_Class()
    End Sub

    Private Sub Initialize_Class()
        ' On any failure the error is raised as xError and Resume Next continues, so the remaining
        ' defaults below are still assigned.
        On Error GoTo OnErr

        xSocketType = New SocketType
        xProtocolType = New ProtocolType
        ' Goes through the Protocol setter, so xSocketType becomes Dgram as well.
        Protocol = ProtocolType.Udp

        xLocalHostName = Dns.GetHostName
        ' find any LocalIP
        xLocalIP = ""
        Dim ip() As IPAddress, i As Integer
        ' Takes the first InterNetwork (IPv4) address in the list; IPv6 entries are skipped, and
        ' xLocalIP stays empty if there is none.
        ip = Dns.GetHostAddresses(xLocalHostName)
        Dim j As Integer = ip.GetUpperBound(0)
        If j >= 0 Then
            Dim fam As System.Net.Sockets.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork
            For i = 0 To j
                If ip(i).AddressFamily = fam Then
                    xLocalIP = ip(i).ToString
                    Exit For
                End If
            Next i
        End If

        xLocalPort = 0
        xRemoteHostIP = ""
        xRemoteHost = ""
        xRemotePort = 0
        wsock = Nothing
        listSock = Nothing
        xSocketState = SocketStateEnum.ssClosed
        Exit Sub
OnErr:
        RaiseEvent xError(Err.Number, Err.Description, Err.Source)
        Resume Next
    End Sub

    ''' <summary>
    ''' isnot Legacy listening Socket
    ''' </summary>
    ''' <remarks></remarks>
    Public WriteOnly Property AcceptedSocket() As Socket
        Set(ByVal value As Socket)
            ' Adopts an already connected socket, typically one returned by Accept, as this
            ' object's connection and starts receiving on it.
            On Error GoTo HandleError
            ' Refuses when this object already owns a socket; the caller must xClose first.
            If wsock IsNot Nothing Then
                RaiseEvent xError(WSAEISCONN, "<winsock isnot nothing>", "AcceptedSocket")
                Exit Property
            End If
            If value Is Nothing Then
                RaiseEvent xError(WSAENOTCONN, "<socket is nothing>", "AcceptedSocket")
                Exit Property
            End If
            If value.Connected = False Then
                RaiseEvent xError(WSAENOTCONN, "<socket not connected>", "AcceptedSocket")
                Exit Property
            End If

            ' Copies local and remote endpoint data and the socket's real type and protocol, so
            ' Protocol reflects the adopted socket rather than the earlier setting.
            wsock = value
            Dim ep As EndPoint = wsock.LocalEndPoint
            xLocalPort = CType(ep, IPEndPoint).Port
            ep = wsock.RemoteEndPoint
            xRemoteEP = CType(ep, IPEndPoint)
            xRemoteHostIP = xRemoteEP.Address.ToString
            xRemotePort = xRemoteEP.Port
            xSocketType = wsock.SocketType
            xProtocolType = wsock.ProtocolType
            xSocketState = SocketStateEnum.ssConnected

            cbRecv = 0 ' All old data are killed
            ' Background thread, so it does not keep the process alive; it raises DataArrival for
            ' each block received on the adopted socket.
            recvThread = New Thread(AddressOf ReceiveThread)
            recvThread.IsBackground = True
            recvThread.Start()
ExitProperty:
            Exit Property
HandleError:
            RaiseEvent xError(Err.Number, Err.Description, Err.Source)
            Resume ExitProperty
        End Set
    End Property

    ''' <summary>
    ''' Only the stored type changes: sockets created later by Listen or SendData use it, and an
    ''' already open socket keeps its protocol.
    ''' </summary>
    Public Property Protocol() As ProtocolType
        Get
            Return xProtocolType
        End Get
        Set(ByVal Value As ProtocolType)
            xProtocolType = Value
            ' Udp maps to Dgram and every other protocol maps to Stream.
            If xProtocolType = ProtocolType.Udp Then
                xSocketType = SocketType.Dgram
            Else
                xSocketType = SocketType.Stream
            End If
        End Set
    End Property

    Public ReadOnly Property SocketState() As SocketStateEnum
        Get
            Return xSocketState
        End Get
    End Property
    '

    ' Local Port
    Public ReadOnly Property LocalHostName() As String
        Get
            Return xLocalHostName
        End Get
    End Property

    Public Property LocalIP() As String
        Get
            Return xLocalIP
        End Get
        Set(ByVal Value As String)
            xLocalIP = Value
        End Set
    End Property

    Public Property LocalPort() As Integer
        Get
            Return xLocalPort
        End Get
        Set(ByVal Value As Integer)
            xLocalPort = Value
        End Set
    End Property
    '

    ' Remote Port
    Public ReadOnly Property RemoteHostIP() As String
        Get
            Return xRemoteHostIP
        End Get
    End Property

    Public Property RemoteHost() As String
        Get
            Return xRemoteHost
        End Get
        Set(ByVal Value As String)
            xRemoteHost = Value
        End Set
    End Property

    Public Property RemotePort() As Integer
        Get
            Return xRemotePort
        End Get
        Set(ByVal Value As Integer)
            xRemotePort = Value
        End Set
    End Property
    '

    Public Sub Bind(ByVal LocalPort As Integer, Optional ByVal LocalIP As String = "")
        ' Errors during name lookup are reported through xError and the sub returns; xLocalPort
        ' has already been set by then.
        On Error GoTo OnErr
        xLocalHostName = Dns.GetHostName
        xLocalPort = LocalPort
        ' Reset first, so a call without LocalIP, or with one that matches none of the host's IPv4
        ' addresses, leaves SendData unbound and keeps the previous xLocalIP.
        BindIP = False ' If invalid LocalIP given, any will be used
        If LocalIP = "" Then
            Exit Sub
        End If

        Dim ip() As IPAddress, i As Integer, dq As String
        ip = Dns.GetHostAddresses(xLocalHostName)
        ' Compares the requested text with the string form of each IPv4 address of this host; the
        ' first exact match is stored and binding is enabled.
        For i = ip.GetLowerBound(0) To ip.GetUpperBound(0)
            If ip(i).AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                dq = ip(i).ToString
                If LocalIP = dq Then
                    xLocalIP = LocalIP
                    BindIP = True
                    Exit For
                End If
            End If
        Next i
ExitSub:
        Exit Sub
OnErr:
        RaiseEvent xError(Err.Number, Err.Description, Err.Source)
        Resume ExitSub
    End Sub

    ' compatibility Accept
    Public Function Accept(ByVal Handle As Integer) As Socket
        ' Succeeds only while ConnectionRequest is being handled, because the listener thread
        ' clears listSock right after the event.
        If listSock Is Nothing Then
            ' async mode not used
        ElseIf Handle = CInt(listSock.Handle()) Then
            Dim taken As Socket = listSock
            listSock = Nothing ' now owned by the caller
            Return taken
        End If
        RaiseEvent xError(WSAENOTCONN, "<connection not available>", "Accept")
        Return Nothing
    End Function

    ''' <summary>
    ''' run Listener Accept-Thread
    ''' </summary>
    Protected Sub ListenerThread()
        ' Blocks on Accept for each incoming connection; the loop ends only on an exception or a
        ' thread abort.
        Do While True
            Try
                ' wsock here is the listening socket created by Listen.
                listSock = wsock.Accept() ' wait until accepting connect-request and leave listSock open
            Catch exSE As SocketException
                ' A socket error, for example when xClose closes the listening socket, ends the
                ' loop and leaves the state as ssUndefined.
                RaiseEvent xError(exSE.ErrorCode, exSE.Message, "ListenerThread_Accept")
                Exit Do
            Catch exTA As ThreadAbortException
                ' Thread.Abort called
                Exit Sub
            Catch ex As Exception
                RaiseEvent xError(WSABASEERR, ex.Message, "ListenerThread_Accept")
                Exit Do
            End Try
            ' listSock is waiting or closed or error occured
            RaiseEvent ConnectionRequest(CInt(listSock.Handle()))
            ' If no handler called Accept, listSock still holds the connection and it is closed
            ' here, so untaken requests are rejected.
            Dim pending As Socket = listSock ' not taken through Accept
            listSock = Nothing ' forget
            If pending IsNot Nothing Then pending.Close()
        Loop
        xSocketState = SocketStateEnum.ssUndefined
    End Sub


    ''' <summary>
    ''' run Recv-Thread
    ''' </summary>
    Protected Sub ReceiveThread()
        ' Loops until the peer closes, an error occurs, or a handler replaces or clears
        ' recvThread; each pass raises DataArrival once.
        Do While True
            Try
                ' The protocol is read from the live socket, so an adopted socket uses its own
                ' protocol even if Protocol was set otherwise.
                If wsock.ProtocolType = ProtocolType.Tcp Then
                    cbRecv = wsock.Receive(recvBuffer, 0, MAX_RECVLEN, SocketFlags.None)
                    Dim ep As EndPoint = wsock.RemoteEndPoint
                    xRemoteEP = CType(ep, IPEndPoint)
                    xRemoteHostIP = xRemoteEP.Address.ToString
                    xRemotePort = xRemoteEP.Port
                    ' A TCP Receive returning 0 means the peer shut down the connection, so the
                    ' loop ends and the close sequence below runs.
                    If cbRecv = 0 Then Exit Do
                Else
                    Dim aip As IPAddress = IPAddress.Any  ' IN_ADDR On um alle Adapters zu empfangen
                    ' ReceiveFrom overwrites this endpoint with the sender's address, so the
                    ' IPAddress.Any value is only an initial value.
                    Dim remoteEP As EndPoint = New IPEndPoint(aip, xLocalPort)
                    cbRecv = wsock.ReceiveFrom(recvBuffer, 0, MAX_RECVLEN, SocketFlags.None, remoteEP)
                    ' Storing the sender makes a later SendData on this socket reply to whoever
                    ' sent the last datagram.
                    xRemoteEP = CType(remoteEP, IPEndPoint)
                    xRemoteHostIP = xRemoteEP.Address.ToString
                    xRemotePort = xRemoteEP.Port
                End If
            Catch exSE As SocketException
                RaiseEvent xError(exSE.ErrorCode, exSE.Message, "ReceiveThread")
                Exit Do
            Catch exTA As ThreadAbortException
                ' Thread.Abort called
                Exit Sub
            Catch ex As Exception
                RaiseEvent xError(WSABASEERR, ex.Message, "ReceiveThread")
                Exit Do
            End Try
            ' The wsock is ready for read
            RaiseEvent DataArrival(cbRecv)
            ' xClose from a DataArrival handler sets recvThread to Nothing without aborting the
            ' current thread, and SendData may start a new one; either way this old thread must
            ' stop here.
            If recvThread IsNot Thread.CurrentThread Then Exit Sub ' closed from a handler
            ' wait for more data
        Loop

        Try
            ' Reached after the loop; a handler or xClose may already have released the socket.
            If wsock Is Nothing Then
                xSocketState = SocketStateEnum.ssUndefined
                Exit Sub
            End If
            If wsock.Connected Then
                wsock.Shutdown(SocketShutdown.Both)
            End If
            wsock.Close()
            xSocketState = SocketStateEnum.ssClosed
            wsock = Nothing

            ' Raised on the receive thread after the socket is released, so handlers see
            ' SocketState ssClosed.
            RaiseEvent Close()

        Catch exSE As SocketException
            xSocketState = SocketStateEnum.ssUndefined
            RaiseEvent xError(exSE.ErrorCode, exSE.Message, "ReceiveThread")
        Catch ex As Exception
            xSocketState = SocketStateEnum.ssUndefined
            RaiseEvent xError(WSABASEERR, ex.Message, "ReceiveThread")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the text has just digits and dots with exactly three dots; any other
    ''' character makes it return False at once. Empty text has no dots and returns False.
    ''' </summary>
    Private Function IsIpAddr(ByRef ip As String) As Boolean
        Dim p As Integer
        Dim i As Integer
        Dim c As String
        For i = 1 To Len(ip)
            c = Mid(ip, i, 1)
            If c = "." Then
                p = p + 1
            ElseIf c < "0" OrElse c > "9" Then
                Exit Function
            End If
        Next
        If p = 3 Then
            ' Digit groups are not range-checked here; IPAddress.Parse in SendData rejects invalid
            ' values and reports them through xError.
            IsIpAddr = True
        End If
    End Function

    ''' <summary>
    ''' open Listener-Thread
    ''' </summary>
    ''' <param name="RaiseError">True - Errors raise as exceptions; False - Errors raise as events</param>
    Public Sub Listen(Optional ByVal RaiseError As Boolean = False)
        ' RaiseError selects the reporting path: Err.Raise takes (number, source, description),
        ' while xError takes (number, description, source), so the two paths carry the same values
        ' in matching roles.
        Dim Ex As Exception
        ' A port must be set through LocalPort or Bind beforehand; port 0 is refused.
        If xLocalPort = 0 Then
            If RaiseError Then
                Err.Raise(WSAEADDRNOTAVAIL, "Listen", "<Listen(Port: 0) not available>")
            Else
                RaiseEvent xError(WSAEADDRNOTAVAIL, "<Listen(Port: 0) not available>", "Listen")
            End If
            Exit Sub
        End If
        If wsock IsNot Nothing Then
            ' Any existing socket is closed first; if it is still present afterwards, closing
            ' failed and Listen gives up.
            xClose()
            If wsock IsNot Nothing Then
                Exit Sub
            End If
        End If
        Try
            If wsock IsNot Nothing Then wsock = Nothing
            wsock = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, xSocketType, xProtocolType)
        Catch exSE As SocketException
            If RaiseError Then
                Err.Raise(exSE.ErrorCode, "Listen_CreateSocket", exSE.Message)
            Else
                RaiseEvent xError(exSE.ErrorCode, exSE.Message, "Listen_CreateSocket")
            End If
            Exit Sub
        Catch Ex
            If RaiseError Then
                Err.Raise(WSABASEERR, "Listen_CreateSocket", Ex.Message)
            Else
                RaiseEvent xError(WSABASEERR, Ex.Message, "Listen_CreateSocket")
            End If
            Exit Sub
        End Try
        Try
            ' Binds to xLocalIP regardless of BindIP, so that address must parse; a parse failure
            ' lands in the generic catch as Listen_BindSocket.
            Dim localAddr As IPAddress = IPAddress.Parse(xLocalIP)
            Dim localEndPoint As New IPEndPoint(localAddr, xLocalPort)
            wsock.Bind(localEndPoint)
        Catch exSE As SocketException
            If RaiseError Then
                Err.Raise(exSE.ErrorCode, "Listen_BindSocket", exSE.Message)
            Else
                RaiseEvent xError(exSE.ErrorCode, exSE.Message, "Listen_BindSocket")
            End If
            Exit Sub
        Catch Ex
            If RaiseError Then
                Err.Raise(WSABASEERR, "Listen_BindSocket", Ex.Message)
            Else
                RaiseEvent xError(WSABASEERR, Ex.Message, "Listen_BindSocket")
            End If
            Exit Sub
        End Try
        If xProtocolType = ProtocolType.Tcp Then
            Try
                ' Backlog of 10 pending connections queued by the OS before Accept takes them.
                wsock.Listen(10)
            Catch exSE As SocketException
                If RaiseError Then
                    Err.Raise(exSE.ErrorCode, "Listen", exSE.Message)
                Else
                    RaiseEvent xError(exSE.ErrorCode, exSE.Message, "Listen")
                End If
                Exit Sub
            Catch Ex
                If RaiseError Then
                    Err.Raise(WSABASEERR, "Listen", Ex.Message)
                Else
                    RaiseEvent xError(WSABASEERR, Ex.Message, "Listen")
                End If
                Exit Sub
            End Try
        Else ' Udp
            ' UDP has no accept step; enabling broadcast lets this socket send to broadcast
            ' addresses as well.
            wsock.EnableBroadcast = True
        End If
        xSocketState = SocketStateEnum.ssListening

        ' run Listener or Recv
        If xProtocolType = ProtocolType.Tcp Then
            listThread = New Thread(AddressOf ListenerThread)
            ' Unlike the receive threads, the listener is a foreground thread and keeps the
            ' process alive until xClose aborts it or Accept fails.
            listThread.IsBackground = False
            listThread.Start()
        Else ' Udp
            cbRecv = 0 ' All old data are killed
            ' For UDP the receive thread reads datagrams directly from the bound socket.
            recvThread = New Thread(AddressOf ReceiveThread)
            recvThread.IsBackground = True
            recvThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' open Connection and send data or send Broadcast
    ''' </summary>
    ''' <param name="xdata"></param>
    Public Sub SendData(ByVal xdata As String)
        Dim bytes() As Byte
        ' Empty text is refused with WSAEINVAL and nothing is sent.
        If xdata = "" Then
            RaiseEvent xError(WSAEINVAL, "<send data required>", "SendData")
        Else
            ' Encodes with the default code page, then overwrites each byte whose value differs
            ' from the character's Asc code, so the buffer holds Asc values by position, one per
            ' character.
            bytes = System.Text.Encoding.Default.GetBytes(xdata)
            Dim chr1 As Integer
            Dim chr2 As Integer, i As Integer
            For i = 1 To xdata.Length
                chr1 = Asc(Mid(xdata, i, 1))
                chr2 = bytes(i - 1)
                If chr1 <> chr2 Then
                    bytes(i - 1) = CByte(chr1)
                End If
            Next i

            Dim isBroadcast As Boolean, RemoteIPAddress As IPAddress, RemoteEndPoint As IPEndPoint = Nothing
            Dim isConnected As Boolean
            ' Fast path: reuse the current socket when its receive thread is still running and a
            ' peer is known.
            If wsock IsNot Nothing Then
                If recvThread IsNot Nothing AndAlso recvThread.IsAlive Then
                    If xProtocolType = ProtocolType.Udp Then
                        ' For UDP a remote IP is known after an earlier send or a received
                        ' datagram; the data goes to xRemoteEP, not to RemoteHost and RemotePort.
                        If xRemoteHostIP <> "" Then
                            If Right(xRemoteHostIP, 4) = ".255" Then  ' a common used Broadcast
                                isBroadcast = True
                            End If
                            isConnected = True ' next actions SendTo
                        End If
                    Else ' Tcp
                        ' Reading the field once means the check and the Connected test use the
                        ' same object even if the receive thread clears wsock in between.
                        Dim cur As Socket = wsock ' read once, the receive thread may clear it
                        isConnected = cur IsNot Nothing AndAlso cur.Connected
                    End If
                    If isConnected Then
                        Try
                            If wsock.ProtocolType = ProtocolType.Udp Then
                                wsock.SendTo(bytes, SocketFlags.None, xRemoteEP)
                            Else
                                wsock.Send(bytes, SocketFlags.None)
                            End If
                        Catch exSE As SocketException
                            RaiseEvent xError(exSE.ErrorCode, exSE.Message, "SendData")
                        Catch ex As Exception
                            RaiseEvent xError(WSABASEERR, ex.Message, "SendData")
                        End Try
                        ' After sending on the reused socket, SendData returns without creating a
                        ' new connection or receive thread.
                        Exit Sub
                    End If
                End If
                ' The socket is stale, so it is closed here, which also stops its threads; if
                ' wsock is still set afterwards, closing failed and nothing is sent.
                xClose()
                If wsock IsNot Nothing Then
                    Exit Sub ' Fatal error
                End If
            End If
            Try
                If wsock IsNot Nothing Then wsock = Nothing
                wsock = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, xSocketType, xProtocolType)
            Catch exSE As SocketException
                RaiseEvent xError(exSE.ErrorCode, exSE.Message, "SendData_CreateSocket")
                Exit Sub
            Catch ex As Exception
                RaiseEvent xError(WSABASEERR, ex.Message, "SendData_CreateSocket")
                Exit Sub
            End Try
            ' Binds the outgoing socket only when Bind matched an IPv4 address of this host;
            ' otherwise the OS picks the local address and port.
            If BindIP Then ' Bind to specific LocalIP
                Try
                    Dim localAddr As IPAddress = IPAddress.Parse(xLocalIP)
                    RemoteEndPoint = New IPEndPoint(localAddr, xLocalPort)
                    wsock.Bind(RemoteEndPoint)
                Catch exSE As SocketException
                    RaiseEvent xError(exSE.ErrorCode, exSE.Message, "SendData_BindSocket")
                    Exit Sub
                Catch ex As Exception
                    RaiseEvent xError(WSABASEERR, ex.Message, "SendData_BindSocket")
                    Exit Sub
                End Try
            End If

            Dim remoteAddr As String
            ' Text that is not dotted digits is treated as a host name and resolved through DNS;
            ' only the first IPv4 address found is used.
            If Not IsIpAddr(xRemoteHost) Then
                Dim hostEntry As IPHostEntry
                Dim SEx As SocketException
                Dim Ex As Exception
                Try
                    hostEntry = Dns.GetHostEntry(xRemoteHost)
                Catch SEx
                    RaiseEvent xError(SEx.ErrorCode, SEx.Message & " (" & xRemoteHost & ")", "SendData_GetHostEntry")
                    xClose()
                    Exit Sub
                Catch Ex
                    RaiseEvent xError(WSABASEERR, Ex.Message & " (" & xRemoteHost & ")", "SendData_GetHostEntry")
                    xClose()
                    Exit Sub
                End Try
                remoteAddr = ""
                Dim k As Integer
                For k = 0 To UBound(hostEntry.AddressList)
                    If hostEntry.AddressList(k).AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        remoteAddr = hostEntry.AddressList(k).ToString
                        Exit For
                    End If
                Next k
                If remoteAddr = "" Then
                    RaiseEvent xError(WSAEADDRNOTAVAIL, "Resolve IPv4-Address failed (" & xRemoteHost & ")", "SendData_GetHostEntry")
                    xClose()
                    Exit Sub
                End If
            Else
                remoteAddr = xRemoteHost
            End If
            ' A UDP target ending in .255 is treated as broadcast: no Connect is made and the
            ' broadcast option is set before SendTo.
            If xProtocolType = ProtocolType.Udp AndAlso Right(remoteAddr, 4) = ".255" Then ' a common used Broadcast
                isBroadcast = True
            End If

            Try
                RemoteIPAddress = IPAddress.Parse(remoteAddr)
                RemoteEndPoint = New IPEndPoint(RemoteIPAddress, xRemotePort)
                If Not isBroadcast Then
                    ' For UDP, Connect only records the default peer; for TCP it performs the
                    ' handshake. In both cases Connect is raised right afterwards.
                    wsock.Connect(RemoteEndPoint)
                    ' all non-racing colls: now send data
                    RaiseEvent Connect()
                End If
            Catch exSE As SocketException
                ' WSAEWOULDBLOCK is tolerated so the Poll loop below can wait for the connection
                ' to finish; every other socket error closes the socket and aborts the send.
                If exSE.ErrorCode <> WSAEWOULDBLOCK Then
                    RaiseEvent xError(exSE.ErrorCode, exSE.Message, "SendData_Connect")
                    xClose()
                    Exit Sub
                End If
            Catch Ex As Exception
                RaiseEvent xError(WSABASEERR, Ex.Message, "SendData_Connect")
                xClose()
                Exit Sub
            End Try

            ' multiple tries for Tcp-Connect
            If xProtocolType = ProtocolType.Tcp Then
                ' Up to 10 rounds, each waiting 90000 microseconds for the socket to become
                ' writable and then 10000 microseconds (WSABASEERR) for an error state.
                For i = 1 To 10
                    Try
                        If wsock.Poll(90000, SelectMode.SelectWrite) Then
                            ' Connected
                            Exit For
                        End If
                    Catch exSE As SocketException
                        RaiseEvent xError(exSE.ErrorCode, exSE.Message, "SendData_Poll_SelectWrite")
                        xClose()
                        Exit Sub
                    Catch Ex As Exception
                        RaiseEvent xError(WSABASEERR, Ex.Message, "SendData_Poll_SelectWrite")
                        xClose()
                        Exit Sub
                    End Try
                    Try
                        If wsock.Poll(WSABASEERR, SelectMode.SelectError) Then
                            ' An error state on the socket is reported as WSAECONNREFUSED and the
                            ' socket is closed.
                            RaiseEvent xError(WSAECONNREFUSED, "<connect() refused>", "SendData_Poll_SelectError")
                            xClose()
                            Exit Sub
                        End If
                    Catch exSE As SocketException
                        RaiseEvent xError(exSE.ErrorCode, exSE.Message, "SendData_Poll_SelectError")
                        xClose()
                        Exit Sub
                    Catch Ex As Exception
                        RaiseEvent xError(WSABASEERR, Ex.Message, "SendData_Poll_SelectError")
                        xClose()
                        Exit Sub
                    End Try
                Next
            End If
            ' Reached after the poll rounds whether or not SelectWrite became true within them.
            xSocketState = SocketStateEnum.ssConnected
            Try
                If wsock.ProtocolType = ProtocolType.Udp Then
                    ' Broadcast must be enabled at socket level before SendTo to a broadcast
                    ' address; it is set for every UDP send on this path.
                    wsock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                    wsock.SendTo(bytes, SocketFlags.None, RemoteEndPoint)
                Else
                    wsock.Send(bytes, SocketFlags.None)
                End If
            Catch exSE As SocketException
                RaiseEvent xError(exSE.ErrorCode, exSE.Message, "SendData")
                Exit Sub
            Catch Ex As Exception
                RaiseEvent xError(WSABASEERR, Ex.Message, "SendData")
                Exit Sub
            End Try

            ' Stores the address actually used, so the next SendData can take the fast path and,
            ' for UDP, send to xRemoteEP.
            xRemoteHostIP = remoteAddr
            xRemoteEP = RemoteEndPoint ' for ReceiveFrom
            cbRecv = 0 ' All old data are killed
            ' Starting a new receive thread makes any older thread exit at its recvThread check
            ' after its next DataArrival.
            recvThread = New Thread(AddressOf ReceiveThread)
            recvThread.IsBackground = True
            recvThread.Start()
        End If
    End Sub

    Public Sub GetData(ByRef xdata As String)
        ' cbRecv 0 means no data is pending, or it has already been taken by an earlier call.
        If cbRecv = 0 Then
            xdata = ""
        Else
            ' Gives one character per byte: the decoded text is padded with spaces or cut to
            ' cbRecv characters, then each position whose Asc code differs from its byte is
            ' replaced by Chr of that byte. Five bytes decoding to four characters are padded to
            ' five, then each is rewritten from its byte.
            xdata = System.Text.Encoding.Default.GetString(recvBuffer, 0, cbRecv)
            xdata = Left(xdata & Space(cbRecv), cbRecv)
            Dim chr1 As Integer
            Dim chr2 As Byte, i As Integer
            For i = 1 To cbRecv
                chr2 = recvBuffer(i - 1)
                chr1 = Asc(Mid(xdata, i, 1))
                If chr1 <> chr2 Then
                    Mid$(xdata, i, 1) = Chr(chr2)
                End If
            Next i
            ' Clearing the buffer and the count makes each block readable only once; a second call
            ' returns an empty string.
            Array.Clear(recvBuffer, 0, recvBuffer.Length)
            cbRecv = 0
        End If
    End Sub

    ''' <summary>
    ''' Public close; failures inside xxClose are reported as xError unless Finalizing is set, and
    ''' are never thrown to the caller.
    ''' </summary>
    Public Sub xClose()
        On Error GoTo OnErr
        xxClose()
ExitSub:
        Exit Sub
OnErr:
        If Finalizing Then Resume ExitSub
        RaiseEvent xError(Err.Number, Err.Description, Err.Source)
        Resume ExitSub
    End Sub

    ''' <summary>
    ''' Stops the threads first, so they stop using the sockets before the sockets are closed.
    ''' </summary>
    Protected Sub xxClose()
        ' at Shutdwon reference wsock is nothing without error
        If listThread IsNot Nothing Then
            If listThread.IsAlive Then
                listThread.Abort()
            End If
            listThread = Nothing
        End If
        If recvThread IsNot Nothing Then
            ' The receive thread is not aborted when xClose is called from its own DataArrival or
            ' Close handler; clearing recvThread makes that thread leave its loop instead.
            If recvThread.IsAlive AndAlso recvThread IsNot Thread.CurrentThread Then
                recvThread.Abort()
            End If
            recvThread = Nothing
        End If

        Try
            ' Closes a connection that the listener has accepted but no caller has taken through
            ' Accept.
            If listSock IsNot Nothing Then ' all non-returned Accept-Calls
                If listSock.Connected Then
                    listSock.Shutdown(SocketShutdown.Both)
                End If
                listSock.Close()
                listSock = Nothing
            End If
        Catch exSE As SocketException
            If Not Finalizing Then
                RaiseEvent xError(exSE.ErrorCode, exSE.Message, "Close listSock")
            End If
        Catch ex As Exception
            If Not Finalizing Then
                RaiseEvent xError(WSABASEERR, ex.Message, "Close listSock")
            End If
        End Try

        Try
            ' With no socket to close, the state becomes ssUndefined and no Close event is raised.
            If wsock Is Nothing Then
                xSocketState = SocketStateEnum.ssUndefined
                Exit Try
            End If
            If wsock.Connected Then
                wsock.Shutdown(SocketShutdown.Both)
            End If
            wsock.Close()
            xSocketState = SocketStateEnum.ssClosed

            ' Raised for every socket closed here, whether the close was started locally or by
            ' SendData rebuilding its connection.
            RaiseEvent Close()

            wsock = Nothing
        Catch exSE As SocketException
            If Not Finalizing Then
                xSocketState = SocketStateEnum.ssUndefined
                RaiseEvent xError(exSE.ErrorCode, exSE.Message, "Close wsock")
            End If
        Catch ex As Exception
            If Not Finalizing Then
                xSocketState = SocketStateEnum.ssUndefined
                RaiseEvent xError(WSABASEERR, ex.Message, "Close wsock")
            End If
        End Try

        ' Remote data is cleared even when closing failed, so the next SendData cannot take the
        ' reuse path with an old peer.
        xRemoteHostIP = ""
        xRemotePort = 0
        xRemoteEP = Nothing
    End Sub

End Class
