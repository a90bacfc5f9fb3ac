Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports SOLTEDOR.Communication
Imports SOLTEDOR.Communication.Encryption
Imports SOLTEDOR.Dialogs
Imports SOLTEDOR.Dialogs.Mifare
Imports SOLTEDOR.Dialogs.Packet
Imports SOLTEDOR.Enums.Firmware
Imports SOLTEDOR.HelpFunctions.Tools
Imports Xunit

''' <summary>
''' A lock on the far side of a transport, built from 001's own classes: it decrypts each request with
''' SoltedorCommunicationEncryption and answers it with firmware version 3.1.
''' </summary>
Friend Class TestLock
    Public Const Address As String = "62.0012AB34"
    Public Const Master As String = "01.00000001"
    Private ReadOnly Encryption As New SoltedorCommunicationEncryption()
    Public Request As SoltedorDialog

    Public Sub New(Optional ByVal coupled As Byte = 0, Optional ByVal sharedKey As String = Nothing)
        Dim routing As New SoltedorRouting(Master, Nothing, sharedKey, New SimpleInMemoryPaketCounter(), coupled, coupled, coupled)
        Encryption.InitEncryption(Address, New SoltedorDevice With {.Routing = routing, .Version = CType("2.6", VersionMajorMinor)})
    End Sub

    Public Function Handle(ByVal requestBytes As Byte()) As Byte()
        Dim packet As New SoltedorPacket With {.RawPacket = requestBytes}
        Request = Encryption.DecryptPacket(packet, False)
        Dim firmware As New FirmwareVersionReadResponse With {.Status = StatusCode.OK, .PacketType = packet.PacketType Or PacketType.Response}
        firmware.Data.MainVersion = 3
        firmware.Data.SubVersion = 1
        Return Encryption.EncryptPacket(firmware).RawPacket
    End Function
End Class

''' <summary>
''' The lock on a UDP socket at 127.0.0.1, answering each datagram to its sender.
''' </summary>
Friend NotInheritable Class UdpLock
    Implements IDisposable

    Public ReadOnly Socket As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))

    Public Sub New(ByVal lock As TestLock)
        Task.Run(Sub()
                     Try
                         While True
                             Dim from As New IPEndPoint(IPAddress.Any, 0)
                             Dim reply As Byte() = lock.Handle(Socket.Receive(from))
                             Socket.Send(reply, reply.Length, from)
                         End While
                     Catch ex As Exception ' closed
                     End Try
                 End Sub)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Socket.Client.LocalEndPoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Socket.Close()
    End Sub
End Class

''' <summary>
''' dalbevio52 sends a request that sollebex built over each transport to a lock, and sollebex unpacks the reply.
''' </summary>
Public Class Dalbevio52Tests

    Friend Shared Function Master() As sollebex.sollebex
        Dim sol As New sollebex.sollebex()
        sol.RTI_bSrcDeviceTyp = 1
        sol.RTI_iSrcDeviceSNr = 1
        sol.RTI_bDstDeviceTyp = &H62
        sol.RTI_iDstDeviceSNr = &H12AB34
        Return sol
    End Function

    Private Shared Function FirmwareRequest(ByVal sol As sollebex.sollebex) As String
        Return TypConvertierungen.ByteArrayToHexString(sol.Build_AnyPacketData("U", New Byte() {}))
    End Function

    Private Shared Sub AssertFirmwareReply(ByVal sol As sollebex.sollebex, ByVal reply As String)
        Dim command As Byte
        Dim info As String = ""
        Assert.Equal(0, sol.Unpack_Packet(reply, command, info))
        Assert.Equal(&H55, command)
        Assert.StartsWith("000301", info)
    End Sub

    <Fact>
    Public Sub SendPacket_OverUdp_InIpOnlyMode()
        Dim sol As sollebex.sollebex = Master()
        Using lock As New UdpLock(New TestLock())
            Dim d52 As New dalbevio52.dalbevio52(True)
            d52.IP_Address = "127.0.0.1"
            d52.IP_Port = lock.Port
            Dim reply As String = ""
            Assert.Equal(0, d52.Send_Packet(FirmwareRequest(sol), 3, reply))
            AssertFirmwareReply(sol, reply)
            ' IP-only mode has no USB.
            Assert.Contains("IP-Mode only", Assert.ThrowsAny(Of Exception)(Function() d52.Send_Packet(FirmwareRequest(sol), 1, reply)).Message)
            d52.CleanUp()
        End Using
    End Sub

    <Fact>
    Public Sub SendPacket_OverTheStandInSerialDevice_ReturnsTheReplyOrNoReply()
        Dim sol As sollebex.sollebex = Master()
        Dim lock As New TestLock()
        Using device As New SerialDevice(8)
            Dim d52 As New dalbevio52.dalbevio52()
            d52.COMPort = 8
            Dim answer As Task = Task.Run(Sub()
                                              Dim head As Byte() = device.Receive(13)
                                              Dim reply As Byte() = lock.Handle(head.Concat(device.Receive(head(12))).ToArray())
                                              device.Port.Write(reply, 0, reply.Length)
                                          End Sub)
            Dim retinfo As String = ""
            Assert.Equal(0, d52.Send_Packet(FirmwareRequest(sol), 0, retinfo))
            answer.Wait()
            AssertFirmwareReply(sol, retinfo)
            Assert.IsType(Of FirmwareVersionReadRequest)(lock.Request)

            ' The device stays silent: no reply after the packet's timeout and a second.
            Assert.Equal(3, d52.Send_Packet(FirmwareRequest(sol), 0, retinfo))
            Assert.Equal("", retinfo)
            d52.CleanUp()
        End Using
    End Sub

    <Fact>
    Public Sub SendPacket_OverUsb_ToTheDeviceThatDomhidFinds()
        Dim sol As sollebex.sollebex = Master()
        Dim d52 As New dalbevio52.dalbevio52()
        Dim retinfo As String = ""
        Environment.SetEnvironmentVariable("DOMHID_DEVICE_PORTS", Nothing)
        Assert.Contains("No USB Devices found", Assert.ThrowsAny(Of Exception)(Function() d52.Send_Packet(FirmwareRequest(sol), 1, retinfo)).Message)

        Using lock As New UdpLock(New TestLock())
            Environment.SetEnvironmentVariable("DOMHID_DEVICE_PORTS", CStr(lock.Port))
            Try
                Assert.True(d52.USB_Available())
                Assert.Equal(0, d52.Send_Packet(FirmwareRequest(sol), 1, retinfo))
                AssertFirmwareReply(sol, retinfo)
            Finally
                Environment.SetEnvironmentVariable("DOMHID_DEVICE_PORTS", Nothing)
                d52.CleanUp()
            End Try
        End Using
    End Sub

End Class
