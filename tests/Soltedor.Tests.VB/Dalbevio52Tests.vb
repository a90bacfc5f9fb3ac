Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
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
''' The lock simulator (stubs/LockSimulator) as a process under Mono with its locks file, its radio, Bluetooth and UDP
''' sides on free ports of 127.0.0.1, and, when given the device's end, on the stand-in serial device.
''' </summary>
Friend NotInheritable Class Simulator
    Implements IDisposable

    Private ReadOnly Process As Process
    Public ReadOnly UdpPort As Integer

    Public Sub New(Optional ByVal serialDevice As String = Nothing)
        Dim probes As List(Of UdpClient) = Enumerable.Range(0, 3).Select(Function(i) New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))).ToList()
        Dim ports As List(Of Integer) = probes.Select(Function(p) CType(p.Client.LocalEndPoint, IPEndPoint).Port).ToList()
        probes.ForEach(Sub(p) p.Close())
        UdpPort = ports(2)
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "Soltedor.sln"))
            dir = dir.Parent
        End While
        Dim arguments As String = String.Format("""{0}"" ""{1}"" {2} {3} {4}", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LockSimulator.exe"),
                                                Path.Combine(dir.FullName, "stubs", "LockSimulator", "locks.csv"), ports(0), ports(1), ports(2))
        If serialDevice IsNot Nothing Then arguments &= " --serial " & serialDevice
        Process = Process.Start(New ProcessStartInfo("mono", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Process.StandardOutput.ReadLine() ' its locks, once it listens
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Kill()
        Process.WaitForExit()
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

    ''' <summary>The firmware version 2.6 of the simulator's lock 62.0012AB34.</summary>
    Private Shared Sub AssertFirmwareReply(ByVal sol As sollebex.sollebex, ByVal reply As String)
        Dim command As Byte
        Dim info As String = ""
        Assert.Equal(0, sol.Unpack_Packet(reply, command, info))
        Assert.Equal(&H55, command)
        Assert.StartsWith("000206", info)
    End Sub

    ''' <summary>The request to an address that no lock of the simulator has.</summary>
    Private Shared Function RequestToNoLock() As String
        Dim sol As sollebex.sollebex = Master()
        sol.RTI_iDstDeviceSNr = &H999999
        Return FirmwareRequest(sol)
    End Function

    <Fact>
    Public Sub SendPacket_OverUdp_InIpOnlyMode_ReturnsTheReplyOrNoReply()
        Dim sol As sollebex.sollebex = Master()
        Using simulator As New Simulator()
            Dim d52 As New dalbevio52.dalbevio52(True)
            d52.IP_Address = "127.0.0.1"
            d52.IP_Port = simulator.UdpPort
            Dim reply As String = ""
            Assert.Equal(0, d52.Send_Packet(FirmwareRequest(sol), 3, reply))
            AssertFirmwareReply(sol, reply)
            ' No lock answers: xsock's receive times out.
            Assert.Equal(3, d52.Send_Packet(RequestToNoLock(), 3, reply))
            ' IP-only mode has no USB.
            Assert.Contains("IP-Mode only", Assert.ThrowsAny(Of Exception)(Function() d52.Send_Packet(FirmwareRequest(sol), 1, reply)).Message)
            d52.CleanUp()
        End Using
    End Sub

    <Fact>
    Public Sub SendPacket_OverTheStandInSerialDevice_ReturnsTheReplyOrNoReply()
        Dim sol As sollebex.sollebex = Master()
        Using device As New SerialDevice(8, False), simulator As New Simulator(device.Link & "-device")
            Dim d52 As New dalbevio52.dalbevio52()
            d52.COMPort = 8
            Dim retinfo As String = ""
            Assert.Equal(0, d52.Send_Packet(FirmwareRequest(sol), 0, retinfo))
            AssertFirmwareReply(sol, retinfo)

            ' No lock answers: no reply after the packet's timeout and a second.
            Assert.Equal(3, d52.Send_Packet(RequestToNoLock(), 0, retinfo))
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

        Using simulator As New Simulator()
            Environment.SetEnvironmentVariable("DOMHID_DEVICE_PORTS", CStr(simulator.UdpPort))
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
