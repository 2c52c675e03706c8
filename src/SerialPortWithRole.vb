' A serial port that knows which module, master or slave, it talks to. While it is open it looks
' every half second whether its device is still there, and when the device has gone (a USB adapter
' pulled out, a pty's far end closed) it raises PortDisconnected once with Abnormal, on the thread
' whose SynchronizationContext was current when the port was made. Close stops the watch and
' raises nothing.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Public Class SerialPortWithRole
    Inherits SerialPort

    Public Enum Roles
        Master
        Slave
    End Enum

    Public Enum Disconnection
        Normal
        Abnormal
    End Enum

    Public Event PortDisconnected(port As SerialPortWithRole, state As Disconnection)

    Public ReadOnly Property Role As Roles

    ' Nothing when the port was made off a UI thread; the event is then raised from the timer.
    Private ReadOnly Context As SynchronizationContext = SynchronizationContext.Current
    Private Watch As Timer
    Private ReadOnly Gate As New Object()

    Public Sub New(portName As String, baudRate As Integer, parity As Parity, dataBits As Integer, stopBits As StopBits, role As Roles)
        MyBase.New(portName, baudRate, parity, dataBits, stopBits)
        Me.Role = role
    End Sub

    ''' <summary>
    ''' The watch starts only after the port opened, so a failed Open leaves nothing running.
    ''' </summary>
    Public Shadows Sub Open()
        MyBase.Open()
        Watch = New Timer(AddressOf CheckDevice, Nothing, 500, Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Windows lists a present port in GetPortNames; on Linux the device file (or a pty's link)
    ''' exists while the device does. The timer is one-shot and re-armed, so checks never overlap.
    ''' </summary>
    Private Sub CheckDevice(state As Object)
        SyncLock Gate
            If Watch Is Nothing Then Exit Sub
            If GetPortNames().Contains(PortName) OrElse File.Exists(PortName) Then
                Watch.Change(500, Timeout.Infinite)
                Exit Sub
            End If
            StopWatch()
        End SyncLock
        If Context Is Nothing Then
            RaiseEvent PortDisconnected(Me, Disconnection.Abnormal)
        Else
            Context.Post(Sub() RaiseEvent PortDisconnected(Me, Disconnection.Abnormal), Nothing)
        End If
    End Sub

    Private Sub StopWatch()
        SyncLock Gate
            If Watch IsNot Nothing Then Watch.Dispose()
            Watch = Nothing
        End SyncLock
    End Sub

    ' Close and Dispose both end here.
    Protected Overrides Sub Dispose(disposing As Boolean)
        StopWatch()
        MyBase.Dispose(disposing)
    End Sub

End Class
