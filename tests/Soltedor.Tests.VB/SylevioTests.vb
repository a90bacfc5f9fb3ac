Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports sylevio
Imports Xunit

Public Class SylevioTests

    ''' <summary>
    ''' Code page 28591 maps each byte to the character with the same code, so a byte such as
    ''' &amp;HE9 round-trips as one character.
    ''' </summary>
    Private Shared Function Latin1(ByVal bytes As Byte(), ByVal count As Integer) As String
        Return Encoding.GetEncoding(28591).GetString(bytes, 0, count)
    End Function

    <Fact>
    Public Sub Xsock_TcpClient_SendsAndReceives()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        ' The server answers once with "ACK:" and the received text. It then waits 500 ms before
        ' closing, so the client can still see the port open after the reply arrives.
        Dim server As Task = Task.Run(Sub()
                                          Using client As TcpClient = listener.AcceptTcpClient()
                                              Dim stream As NetworkStream = client.GetStream()
                                              Dim buffer(99) As Byte
                                              Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                                              Dim reply As Byte() = Encoding.GetEncoding(28591).GetBytes("ACK:" & Latin1(buffer, n))
                                              stream.Write(reply, 0, reply.Length)
                                              Thread.Sleep(500)
                                          End Using
                                      End Sub)

        Dim sock As New xsock()
        sock.xProtocol = xsock.ProtocolEnum.sckTCPProtocol
        sock.Settings = "127.0.0.1"
        sock.CommPort = port
        sock.PortOpen = True
        Assert.True(sock.PortOpen)
        ' Chr(&HE9) checks that a character above 127 goes out as a single byte.
        sock.Output = "OPEN" & Chr(&HE9)
        Dim waited As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' Waits up to 5 seconds for the reply to reach xsock's buffer.
        Do While sock.InBufferCount = 0 AndAlso waited.ElapsedMilliseconds < 5000
            Thread.Sleep(20)
        Loop
        ' Reading PortOpen while the reply waits leaves the reply for xInput.
        Assert.True(sock.PortOpen)
        Assert.Equal("ACK:OPEN" & Chr(&HE9), sock.xInput)
        server.Wait()
        ' The peer has closed: the port reads as closed.
        Assert.False(sock.PortOpen)
        listener.Stop()
    End Sub

    <Fact>
    Public Sub Xsock_UdpClient_SendsAndReceives()
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port As Integer = CType(peer.Client.LocalEndPoint, IPEndPoint).Port
            Dim sock As New xsock()
            sock.xProtocol = xsock.ProtocolEnum.sckUDPProtocol
            sock.Settings = "127.0.0.1"
            sock.CommPort = port
            sock.PortOpen = True
            sock.Output = "PING"
            ' The reply is sent to the endpoint the datagram came from, so it reaches xsock's own
            ' local port.
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim received As Byte() = peer.Receive(from)
            Assert.Equal("PING", Latin1(received, received.Length))
            peer.Send(Encoding.ASCII.GetBytes("PONG"), 4, from)
            Assert.Equal("PONG", sock.xInput)
            sock.PortOpen = False
            Assert.False(sock.Connected)
        End Using
    End Sub

    <Fact>
    Public Sub Xsock_Errors()
        Dim sock As New xsock()
        ' Out of range values are refused with error 380.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() sock.InBufferSize = 10)
        Assert.Contains("Invalid property value", ex.Message)
        Assert.ThrowsAny(Of Exception)(Sub() sock.ReceiveTimeout = 1)

        ' A refused TCP connection raises an error instead of opening the port.
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        sock.Settings = "127.0.0.1"
        sock.CommPort = port
        Assert.ThrowsAny(Of Exception)(Sub() sock.PortOpen = True)
        Assert.False(sock.PortOpen)
        ' An octet above 255 passes the dotted check but is no address: an error, and the next connect is not refused as busy.
        sock.Settings = "127.0.0.300"
        Assert.Contains("127.0.0.300", Assert.ThrowsAny(Of Exception)(Sub() sock.PortOpen = True).Message)
        sock.Settings = "127.0.0.1"
        Assert.DoesNotContain("in progress", Assert.ThrowsAny(Of Exception)(Sub() sock.PortOpen = True).Message)

        ' Nothing arrives on a UDP socket: the receive times out after ReceiveTimeout passes.
        Using silent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            sock.xProtocol = xsock.ProtocolEnum.sckUDPProtocol
            sock.CommPort = CType(silent.Client.LocalEndPoint, IPEndPoint).Port
            ' A ReceiveTimeout of 5 is expected to take about five seconds, so the window allows 3
            ' to 15 seconds.
            sock.ReceiveTimeout = 5
            sock.PortOpen = True
            Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            ex = Assert.ThrowsAny(Of Exception)(Function() sock.xInput)
            Assert.Contains("timed out", ex.Message)
            Assert.InRange(watch.ElapsedMilliseconds, 3000, 15000)
            sock.PortOpen = False
        End Using
    End Sub

    ''' <summary>
    ''' The listener hands each accepted handle to Connection. Each arrival is recorded, answered
    ''' with "OK " and the data, and signalled to the waiting test.
    ''' </summary>
    Private Class TcpServer
        Public WithEvents Listener As New winsock()
        Public WithEvents Connection As New winsock()
        Public ReadOnly Received As New StringBuilder()
        Public ReadOnly Arrived As New AutoResetEvent(False)

        Private Sub Listener_ConnectionRequest(ByVal Handle As Integer) Handles Listener.ConnectionRequest
            Connection.AcceptedSocket = Listener.Accept(Handle)
        End Sub

        Private Sub Connection_DataArrival(ByVal bytesTotal As Integer) Handles Connection.DataArrival
            Dim data As String = ""
            Connection.GetData(data)
            Received.Append(data)
            Connection.SendData("OK " & data)
            Arrived.Set()
        End Sub
    End Class

    <Fact>
    Public Sub Winsock_ListensAcceptsAndAnswers()
        Dim server As New TcpServer()
        ' Gets a free port the same way, which the listener then binds.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        server.Listener.Protocol = ProtocolType.Tcp
        server.Listener.LocalIP = "127.0.0.1"
        server.Listener.LocalPort = port
        server.Listener.Listen(True)
        Assert.Equal(winsock.SocketStateEnum.ssListening, server.Listener.SocketState)
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Dim stream As NetworkStream = client.GetStream()
                stream.Write(Encoding.ASCII.GetBytes("HELLO"), 0, 5)
                Assert.True(server.Arrived.WaitOne(5000))
                Dim buffer(99) As Byte
                stream.ReadTimeout = 5000
                Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                Assert.Equal("OK HELLO", Encoding.ASCII.GetString(buffer, 0, n))
                ' Bytes that the default code page reads as one character still give one character each.
                stream.Write(New Byte() {&HC3, &HA9}, 0, 2)
                Assert.True(server.Arrived.WaitOne(5000))
            End Using
            Assert.Equal("HELLO" & ChrW(&HC3) & ChrW(&HA9), server.Received.ToString())
        Finally
            ' Closing both sockets in Finally frees the port even if an assert fails.
            server.Connection.xClose()
            server.Listener.xClose()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the last datagram winsock receives and signals the test when it arrives.
    ''' </summary>
    Private Class UdpClientSide
        Public WithEvents Sock As New winsock()
        Public Reply As String = ""
        Public ReadOnly Arrived As New AutoResetEvent(False)

        Private Sub Sock_DataArrival(ByVal bytesTotal As Integer) Handles Sock.DataArrival
            Sock.GetData(Reply)
            Arrived.Set()
        End Sub
    End Class

    <Fact>
    Public Sub Winsock_UdpSendDataGetsReply()
        Using peer As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim side As New UdpClientSide()
            side.Sock.Protocol = ProtocolType.Udp
            side.Sock.RemoteHost = "127.0.0.1"
            side.Sock.RemotePort = CType(peer.Client.LocalEndPoint, IPEndPoint).Port
            Try
                side.Sock.SendData("STATUS?")
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Dim received As Byte() = peer.Receive(from)
                Assert.Equal("STATUS?", Encoding.ASCII.GetString(received))
                peer.Send(Encoding.ASCII.GetBytes("READY"), 5, from)
                Assert.True(side.Arrived.WaitOne(5000))
                Assert.Equal("READY", side.Reply)
                ' RemoteHostIP must give the sender's address as text once a reply has arrived.
                Assert.Equal("127.0.0.1", side.Sock.RemoteHostIP)
            Finally
                side.Sock.xClose()
            End Try
        End Using
    End Sub

End Class
