' The port jobs of SerialPortWithRole over a socat pty pair: one end stands for the module's
' COM port, the other for the module itself.
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Xunit

Public Class SerialPortWithRoleTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder and its own
    ''' socat pair; Near is opened as the port under test and Far as the module.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("dravonix").FullName
    Private ReadOnly Near As String = Path.Combine(Folder, "near")
    Private ReadOnly Far As String = Path.Combine(Folder, "far")
    Private ReadOnly Socat As Process

    ' Runs Post's callback at once and counts it, so a test sees the event went through it.
    Private Class RecordingContext
        Inherits SynchronizationContext
        Public Posts As Integer
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            Interlocked.Increment(Posts)
            d(state)
        End Sub
    End Class

    Public Sub New()
        Socat = Process.Start("socat", $"pty,raw,echo=0,link={Near} pty,raw,echo=0,link={Far}")
        Dim waited As Integer = 0
        ' Polls in 50 ms steps, at most 100 of them (5000 ms), until socat has made both links,
        ' failing the test if they never appear.
        While Not (File.Exists(Near) AndAlso File.Exists(Far))
            Assert.True(waited < 5000, "socat made no pty pair")
            Thread.Sleep(50)
            waited += 50
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is skipped when PullOut has already ended socat, and WaitForExit runs before the
        ' folder and any links left in it are deleted.
        If Not Socat.HasExited Then Socat.Kill()
        Socat.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub

    ' SIGTERM, as a pulled adapter takes its device file away: socat then removes its links.
    Private Sub PullOut()
        ' Waiting on both kill and socat means the links are gone before the test starts timing
        ' the port's checks.
        Process.Start("kill", $"-TERM {Socat.Id}").WaitForExit()
        Socat.WaitForExit()
    End Sub

    Private Function OpenPort(role As SerialPortWithRole.Roles) As SerialPortWithRole
        ' The one-second timeouts make a stuck write or read fail instead of hanging the test.
        Dim port As New SerialPortWithRole(Near, 38400, Parity.None, 8, StopBits.One, role) With {
            .ReadTimeout = 1000, .WriteTimeout = 1000}
        port.Open()
        Return port
    End Function

    Private Function OpenFarEnd() As SerialPort
        ' With NewLine set to CRLF, ReadLine returns the command without its line ending.
        Dim farEnd As New SerialPort(Far, 38400) With {.ReadTimeout = 3000, .NewLine = vbCrLf}
        farEnd.Open()
        Return farEnd
    End Function

    <Fact>
    Public Sub CommandWrittenToMasterReachesTheModuleAsSent()
        Using port = OpenPort(SerialPortWithRole.Roles.Master), farEnd = OpenFarEnd()
            port.Write("AT+NAME=Dravonix" & vbCrLf)
            Assert.Equal("AT+NAME=Dravonix", farEnd.ReadLine())
        End Using
    End Sub

    <Fact>
    Public Sub ModuleReplyArrivesInDataReceivedWithThePortAndItsRole()
        Using port = OpenPort(SerialPortWithRole.Roles.Slave), farEnd = OpenFarEnd()
            Dim received As New Text.StringBuilder()
            ' Starts as Master, so the assert below passes only if the handler read Slave from the
            ' sender.
            Dim role As SerialPortWithRole.Roles = SerialPortWithRole.Roles.Master
            Dim lineDone As New ManualResetEventSlim()
            AddHandler port.DataReceived,
                Sub(sender, e)
                    Dim source = DirectCast(sender, SerialPortWithRole)
                    role = source.Role
                    received.Append(source.ReadExisting())
                    ' DataReceived may fire more than once for one reply, so text is gathered
                    ' until it ends in CRLF.
                    If received.ToString().EndsWith(vbCrLf) Then lineDone.Set()
                End Sub
            farEnd.Write("OK" & vbCrLf)
            Assert.True(lineDone.Wait(3000), "nothing arrived")
            Assert.Equal("OK" & vbCrLf, received.ToString())
            Assert.Equal(SerialPortWithRole.Roles.Slave, role)
        End Using
    End Sub

    <Fact>
    Public Sub DeviceGoneRaisesAbnormalOnceThroughTheContext()
        Dim context As New RecordingContext()
        ' The port takes SynchronizationContext.Current when it is made, so the recording context
        ' is current only while OpenPort runs.
        SynchronizationContext.SetSynchronizationContext(context)
        Dim states As New List(Of SerialPortWithRole.Disconnection)
        Using port = OpenPort(SerialPortWithRole.Roles.Master)
            SynchronizationContext.SetSynchronizationContext(Nothing)
            AddHandler port.PortDisconnected, Sub(p, state) states.Add(state)
            PullOut()
            ' Two seconds span four 500 ms checks, so a second raise would show as a second entry.
            Thread.Sleep(2000)
            Assert.Equal({SerialPortWithRole.Disconnection.Abnormal}, states)
            Assert.Equal(1, context.Posts)
        End Using
        ' Disposing the port adds no further event.
        Assert.Single(states)
    End Sub

    <Fact>
    Public Sub ClosedPortRaisesNothingWhenTheDeviceGoes()
        Dim raised As Integer = 0
        Dim port = OpenPort(SerialPortWithRole.Roles.Slave)
        AddHandler port.PortDisconnected, Sub(p, state) raised += 1
        port.Close()
        PullOut()
        ' Three check periods pass after the device goes, with the watch already stopped by Close.
        Thread.Sleep(1500)
        Assert.Equal(0, raised)
    End Sub

End Class
