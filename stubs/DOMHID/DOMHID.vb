' Stand-in for DOMHID, the USB HID library of the programming adapter (VID &H2261, PID &H1301), and for the device
' behind it: there is no USB here. FindDevices finds the devices that the setting DOMHID_DEVICE_PORTS names (UDP
' ports on 127.0.0.1, separated by ";", where the simulated lock or a test listens), and a DeviceComm carries each
' packet as one datagram to its port and takes the datagram that answers it.
Imports System
Imports System.Net
Imports System.Net.Sockets

Public Class FindDevices
    Private ReadOnly Ports As String()
    Private ReadOnly Names As String()

    Public Sub New(ByVal VendorId As Integer, ByVal ProductId As Integer)
        Ports = If(Environment.GetEnvironmentVariable("DOMHID_DEVICE_PORTS"), "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        Names = New String(Ports.Length - 1) {}
        For i As Integer = 0 To Ports.Length - 1
            Names(i) = String.Format("HID\VID_{0:X4}&PID_{1:X4}\127.0.0.1:{2}", VendorId, ProductId, Ports(i))
        Next
    End Sub

    Public Function GetFoundCount() As Integer
        Return Ports.Length
    End Function

    Public Function GetFoundNames() As String()
        Return Names
    End Function

    Public Function OpenDevice(ByVal Index As Integer) As DeviceComm
        Return New DeviceComm(Integer.Parse(Ports(Index)))
    End Function
End Class

Public Class DeviceComm
    Private ReadOnly Device As New UdpClient()

    Friend Sub New(ByVal Port As Integer)
        Device.Connect(IPAddress.Loopback, Port)
    End Sub

    Public Function Write(ByVal Data As Byte()) As Boolean
        Return Device.Send(Data, Data.Length) = Data.Length
    End Function

    ''' <summary>
    ''' The device's answer, or Nothing when none comes within Timeout milliseconds.
    ''' </summary>
    Public Function Read(ByVal Timeout As Integer) As Byte()
        Device.Client.ReceiveTimeout = Timeout
        Try
            Return Device.Receive(New IPEndPoint(IPAddress.Any, 0))
        Catch ex As SocketException
            Return Nothing
        End Try
    End Function

    Public Sub Close()
        Device.Close()
    End Sub
End Class
