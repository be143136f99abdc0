Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

' The driver stand-in's device and event broadcast are shared by the whole process.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts UCModbusNet on a shown form as the example does, and records what it raises as text lines,
''' e.g. "TPLChanged Loop: 1 2 3".
''' </summary>
Friend Class Host
    Implements IDisposable

    ' Device side of the driver stand-in: a controller reports an event.
    Declare Function DeviceReportEvent Lib "libstandin.so" (ByVal address As Integer, ByVal kind As Integer, ByRef data As Short, ByVal length As Integer) As Integer

    ''' <summary>
    ''' Public so tests can call the control directly. WithEvents wires the Handles methods below,
    ''' which turn each raised event into a line.
    ''' </summary>
    Public WithEvents Modbus As UCModbusNet
    Private ReadOnly form As New Form
    ''' <summary>
    ''' Read and written only under SyncLock on the list itself, so recording and the copies taken
    ''' by Events do not interleave even when an event arrives off the form's thread.
    ''' </summary>
    Private ReadOnly lines As New List(Of String)
    ''' <summary>
    ''' Set by Init. Dispose deconnects and terminates the control only then, so a Host made with
    ''' startThreads False and never initialized just disposes the form.
    ''' </summary>
    Private initialized As Boolean

    Public Sub New(Optional ByVal startThreads As Boolean = True)
        Modbus = New UCModbusNet
        form.Controls.Add(Modbus)
        ' Shown before the UserControl_ calls, the same order the example uses.
        form.Show()
        Modbus.UserControl_Initialize()
        Modbus.UserControl_InitProperties()
        If startThreads Then Init()
    End Sub

    Public Sub Init()
        Modbus.Init()
        initialized = True
    End Sub

    ''' <summary>A loopback listener standing for the serial-to-Ethernet converter.</summary>
    Public Shared Function Converter(Optional ByVal port As Integer = 0) As TcpListener
        ' Port 0 takes a free port; a given port reopens a known one, such as one from UnusedPort.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Return listener
    End Function

    Public Shared Function PortOf(ByVal listener As TcpListener) As Integer
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>A loopback port where nothing listens.</summary>
    Public Shared Function UnusedPort() As Integer
        ' The port is free once the listener stops, but nothing keeps it reserved afterwards.
        Dim listener As TcpListener = Converter()
        UnusedPort = PortOf(listener)
        listener.Stop()
    End Function

    Public Sub ConnectTCP(ByVal converter As TcpListener)
        ' Every test that connects through here passes the same two numbers after the port.
        Modbus.ConnectTCP("127.0.0.1", PortOf(converter), 500, 0)
    End Sub

    Public Function Events() As String()
        SyncLock lines
            ' Returns a copy, so callers can search it without holding the lock while new lines
            ' arrive.
            Return lines.ToArray()
        End SyncLock
    End Function

    Public Sub Clear()
        SyncLock lines
            lines.Clear()
        End SyncLock
    End Sub

    ''' <summary>Lets the form work until the condition holds or the seconds have passed.</summary>
    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim endTime As Date = Now.AddSeconds(seconds)
        ' The condition is checked before the deadline, so one that already holds returns True.
        ' Messages are pumped between checks, so events delivered through the form get raised.
        Do Until condition()
            If Now > endTime Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>Waits for a recorded line that starts with the text.</summary>
    Public Function WaitFor(ByVal text As String, Optional ByVal seconds As Integer = 10) As Boolean
        ' Lines are removed only by Clear, so the same text matches again at once on a later call.
        Return WaitUntil(Function() Events().Any(Function(line) line.StartsWith(text)), seconds)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If initialized Then
            Modbus.Deconnect()
            Modbus.UserControl_Terminate()
        End If
        form.Dispose()
    End Sub

    Private Sub Record(ByVal line As String)
        SyncLock lines
            lines.Add(line)
        End SyncLock
    End Sub

    Private Sub OnTPLChanged(ByVal Key As String, ByRef Data() As Short) Handles Modbus.TPLChanged
        Record("TPLChanged " & Key & ": " & String.Join(" ", Data))
    End Sub

    Private Sub OnTPLErrorLoop(ByVal result As Integer, ByVal Key As String) Handles Modbus.TPLErrorLoop
        Record("TPLErrorLoop " & Key & ": " & result)
    End Sub

    Private Sub OnTPLLoopOK(ByVal Key As String) Handles Modbus.TPLLoopOK
        Record("TPLLoopOK " & Key)
    End Sub

    Private Sub OnTPLWriteDone(ByVal result As Integer, ByVal MsgDdscomID As String) Handles Modbus.TPLWriteDone
        Record("TPLWriteDone " & MsgDdscomID & ": " & result)
    End Sub

    Private Sub OnNeedPolling(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short) Handles Modbus.NeedPolling
        ' The length follows in parentheses, e.g. "NeedPolling 24: 7 8 (2)" for two values from
        ' controller 24.
        Record("NeedPolling " & CtrAddress & ": " & String.Join(" ", Data) & " (" & longueur & ")")
    End Sub

    Private Sub OnGotEvent(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short) Handles Modbus.GotEvent
        Record("GotEvent " & CtrAddress & ": " & String.Join(" ", Data) & " (" & longueur & ")")
    End Sub

    Private Sub OnAlarmOnBus2(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short) Handles Modbus.AlarmOnBus2
        Record("AlarmOnBus2 " & CtrAddress & ": " & String.Join(" ", Data) & " (" & longueur & ")")
    End Sub

    Private Sub OnErrortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String) Handles Modbus.errortrt
        ' The error number is left out; tests match on the location, such as "errortrt UCModbusNet
        ' WriteOnce".
        Record("errortrt " & location & ": " & ErrDescription)
    End Sub

    Private Sub OnDc(ByVal st As String) Handles Modbus.dc
        Record("dc " & st)
    End Sub

    Private Sub OnDebugSent(ByVal st As String) Handles Modbus.DebugSent
        Record("DebugSent " & st)
    End Sub

    Private Sub OnUCDebugInfo(ByVal info As String, ByVal ControllerID As Integer) Handles Modbus.UCDebugInfo
        ' Only the text is recorded; the controller id is dropped.
        Record("UCDebugInfo " & info)
    End Sub
End Class
