Imports System.Diagnostics
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports talteria
Imports Xunit

''' <summary>
''' The stand-in serial device: a pseudo-terminal pair made with socat, one end linked as COM&lt;n&gt; in the working
''' directory, where Mono's SerialPort opens xcomm's port name, the other end opened here as the device. The test
''' host loads the modem lines of stubs/SerialDevice, without which Mono refuses to open a pseudo-terminal.
''' </summary>
Friend NotInheritable Class SerialDevice
    Implements IDisposable

    Private ReadOnly Socat As Process
    Public ReadOnly Port As SerialPort
    Public ReadOnly Link As String

    ''' <summary>With openDevice False the device's end is left to another program.</summary>
    Public Sub New(ByVal n As Integer, Optional ByVal openDevice As Boolean = True)
        Link = Path.Combine(Environment.CurrentDirectory, "COM" & n)
        File.Delete(Link)
        File.Delete(Link & "-device")
        Socat = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} pty,raw,echo=0,link={0}-device", Link)) With {.UseShellExecute = False})
        For i As Integer = 1 To 250
            If File.Exists(Link) AndAlso File.Exists(Link & "-device") Then Exit For
            Thread.Sleep(20)
        Next
        If Not openDevice Then Return
        Port = New SerialPort(Link & "-device") With {.ReadTimeout = 3000}
        Port.Open()
    End Sub

    Public Function Receive(ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim n As Integer = 0
        While n < count
            n += Port.Read(data, n, count - n)
        End While
        Return data
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Port?.Close()
        Socat.Kill()
        Socat.WaitForExit()
    End Sub
End Class

Public Class TalteriaTests

    <Fact>
    Public Sub Xcomm_OnTheStandInSerialDevice_OpensWritesCountsAndReads()
        Using device As New SerialDevice(7)
            Dim comm As New xcomm()
            comm.CommPort = 7
            comm.Settings = "19200,e,8,1"
            comm.PortOpen = True
            Try
                Assert.Contains("Port already open", Assert.ThrowsAny(Of Exception)(Sub() comm.PortOpen = True).Message)
                comm.Output = "AT" & Chr(&H81) & Chr(0)
                Assert.Equal(New Byte() {&H41, &H54, &H81, 0}, device.Receive(4))
                Assert.Equal(0, comm.OutBufferCount)

                device.Port.Write(New Byte() {&HFE, &H4F, &H4B}, 0, 3)
                For i As Integer = 1 To 100
                    If comm.InBufferCount = 3 Then Exit For
                    Thread.Sleep(20)
                Next
                Assert.Equal(3, comm.InBufferCount)
                Assert.Equal(Chr(&HFE) & "OK", comm.Input)
                Assert.Equal(0, comm.InBufferCount)
                Assert.Equal("", comm.Input)
            Finally
                comm.PortOpen = False
            End Try
            Assert.False(comm.PortOpen)
        End Using
    End Sub

    <Fact>
    Public Sub Xcomm_RefusesBadSettingsPortsAMissingDeviceAndClosingAClosedPort()
        Dim comm As New xcomm()
        Assert.Contains("Invalid property value", Assert.ThrowsAny(Of Exception)(Sub() comm.Settings = "9600,x,8,1").Message)
        Assert.ThrowsAny(Of Exception)(Sub() comm.Settings = "9600,n,8")
        Assert.ThrowsAny(Of Exception)(Sub() comm.CommPort = 17)
        Assert.Contains("The device is not open", Assert.ThrowsAny(Of Exception)(Sub() comm.PortOpen = False).Message)
        ' No device stands behind COM16.
        comm.CommPort = 16
        Assert.ThrowsAny(Of Exception)(Sub() comm.PortOpen = True)
        Assert.False(comm.PortOpen)
    End Sub

    <Fact>
    Public Sub Xcomm_xTimer1_CountsMillisecondsOnTheTickCountStandIn()
        Dim comm As New xcomm()
        comm.xTimer1(300, 1)
        Assert.False(comm.xTimer1(0, 2))
        Thread.Sleep(400)
        Assert.True(comm.xTimer1(0, 2))
        ' Once done, the timer starts again from now.
        Assert.False(comm.xTimer1(0, 2))
    End Sub

End Class
