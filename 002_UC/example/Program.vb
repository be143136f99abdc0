Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Hosts UCModbusNet on a form over TCP. The program plays the converter (a loopback listener) and,
''' through the driver stand-in, one controller reporting an event. It prints what the control
''' raises, then ends.
''' </summary>
Module Program
    ' Device side of the driver stand-in: a controller reports an event.
    Declare Function DeviceReportEvent Lib "libstandin.so" (ByVal address As Integer, ByVal kind As Integer, ByRef data As Short, ByVal length As Integer) As Integer

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to the control made in Main.
    ''' </summary>
    Private WithEvents Modbus As UC.UCModbusNet
    ''' <summary>
    ''' The handlers increment these counters, and the WaitFor conditions in Main read them.
    ''' </summary>
    Private changes, writes, events As Integer

    Sub Main()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint when
        ' connecting. Connections are never accepted; they wait in the listener's backlog.
        Dim converter As New TcpListener(IPAddress.Loopback, 0)
        converter.Start()
        Dim form As New Form With {.Text = "UCModbusNet example"}
        Modbus = New UC.UCModbusNet
        form.Controls.Add(Modbus)
        form.Show()
        ' The same start order as the tests' Host, where Init is the step left out when
        ' startThreads is False.
        Modbus.UserControl_Initialize()
        Modbus.UserControl_InitProperties()
        Modbus.Init()
        Console.WriteLine("UC.dll version " & Modbus.GetVersion)

        Modbus.ConnectTCP("127.0.0.1", CType(converter.LocalEndpoint, IPEndPoint).Port, 1000, 0)
        ' Polls four values from 100 on controller 1. Each change is raised as TPLChanged with the
        ' values read.
        Modbus.AddLoop("Loop1", 1, 3, 100, 4, New Short() {0})
        WaitFor(Function() changes > 0)
        ' Writes 1 to 4 into the same four values, so after TPLWriteDone the loop's next read
        ' reports a second change.
        Modbus.WriteOnce(1, 16, 100, 4, New Short() {1, 2, 3, 4}, "Write1", 0, False)
        WaitFor(Function() writes > 0 And changes > 1)

        Modbus.RemoveALLLoop()
        Modbus.StartListen()
        Dim eventData() As Short = {7, 8, 9}
        ' The condition reports the event again on every pass until the call returns more than 0.
        WaitFor(Function() DeviceReportEvent(5, 6, eventData(0), eventData.Length) > 0)
        WaitFor(Function() events > 0)

        ' Teardown runs in reverse order: line, control, window, listener.
        Modbus.Deconnect()
        Modbus.UserControl_Terminate()
        form.Close()
        converter.Stop()
    End Sub

    ''' <summary>Lets the form work until the condition holds, for 20 seconds at most.</summary>
    Private Sub WaitFor(ByVal condition As Func(Of Boolean))
        ' After 20 seconds Main goes on without the condition, and nothing reports the timeout.
        Dim endTime As Date = Now.AddSeconds(20)
        Do Until condition() Or Now > endTime
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Private Sub Modbus_TPLChanged(ByVal Key As String, ByRef Data() As Short) Handles Modbus.TPLChanged
        Console.WriteLine("TPLChanged " & Key & ": " & String.Join(" ", Data))
        changes += 1
    End Sub

    Private Sub Modbus_TPLWriteDone(ByVal result As Integer, ByVal MsgDdscomID As String) Handles Modbus.TPLWriteDone
        Console.WriteLine("TPLWriteDone " & MsgDdscomID & " result " & result)
        writes += 1
    End Sub

    Private Sub Modbus_GotEvent(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short) Handles Modbus.GotEvent
        Console.WriteLine("GotEvent from controller " & CtrAddress & ": " & String.Join(" ", Data))
        events += 1
    End Sub

    Private Sub Modbus_TPLErrorLoop(ByVal result As Integer, ByVal Key As String) Handles Modbus.TPLErrorLoop
        Console.WriteLine("TPLErrorLoop " & Key & " result " & result)
    End Sub

    Private Sub Modbus_errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String) Handles Modbus.errortrt
        Console.WriteLine("errortrt " & ErrorNumber & ": " & ErrDescription & " at " & location)
    End Sub

    Private Sub Modbus_AnError(ByVal Err As UC.ErrorTrt) Handles Modbus.AnError
        Console.WriteLine("AnError " & Err.Num & ": " & Err.ErrDescription & " at " & Err.DDSContext)
    End Sub
End Module
