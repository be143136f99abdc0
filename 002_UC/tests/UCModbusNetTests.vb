Imports System.IO
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' The control's jobs on the driver stand-in. Each test uses controller addresses and registers of
''' its own, since the stand-in's device is shared.
''' </summary>
Public Class UCModbusNetTests

    ''' <summary>
    ''' The test output folder, where UC.dll and standins.log lie.
    ''' </summary>
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' The text of standins.log, the record of outside programs called; empty before the first
    ''' call.
    ''' </summary>
    Private Shared Function StandInCalls() As String
        Dim file As String = Path.Combine(Folder, "standins.log")
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    <Fact>
    Public Sub CreatesReportsItsVersionAndTerminates()
        Dim host As New Host()

        Assert.Equal(FileVersionInfo.GetVersionInfo(Path.Combine(Folder, "UC.dll")).FileVersion, host.Modbus.GetVersion)
        ' Runs on another thread, so a hanging Terminate fails the test after 20 seconds instead
        ' of blocking the run.
        Dim terminate As Task = Task.Run(Sub() host.Modbus.UserControl_Terminate())
        Assert.True(terminate.Wait(20000))
    End Sub

    <Fact>
    Public Sub ConnectTCPPollsAndDeconnectClosesTheLine()
        Dim converter As TcpListener = Host.Converter()
        Using host As New Host()
            host.ConnectTCP(converter)
            ' Polls two values from 0 on controller 10; those registers hold zeros, hence "0 0".
            host.Modbus.AddLoop("TcpLoop", 10, 3, 0, 2, {0S})

            Assert.True(host.WaitFor("TPLChanged TcpLoop: 0 0"))
            ' The control's connection has waited in the backlog and is accepted only now.
            Dim line As TcpClient = converter.AcceptTcpClient()
            host.Modbus.Deconnect()
            ' A read of 0 bytes means the control closed its end of the line.
            Assert.Equal(0, line.GetStream().Read(New Byte(0) {}, 0, 1))
        End Using
        converter.Stop()
    End Sub

    <Fact>
    Public Sub ConnectTCPRetriesUntilTheConverterAnswersAndReportsTheLoopsMeanwhile()
        ' A port with no listener, so every connection try fails until the converter is opened on
        ' it.
        Dim port As Integer = Host.UnusedPort()
        Using host As New Host()
            ' Small values for WaitNextPing and minSecondError keep the tries and error reports
            ' close together.
            host.Modbus.WaitNextPing = 1
            host.Modbus.minSecondError = 1
            host.Modbus.AddLoop("Retried", 11, 3, 0, 1, {0S})
            host.Modbus.ConnectTCP("127.0.0.1", port, 500, 0)

            ' While no line is connected, the loop reports the result &H107 and no change for 2
            ' seconds.
            Assert.True(host.WaitFor("TPLErrorLoop Retried: " & &H107))
            Assert.False(host.WaitFor("TPLChanged", 2))
            ' Opens the converter on the same port, which the next connection try then reaches.
            Dim converter As TcpListener = Host.Converter(port)
            ' Only a connected line gives the device's registers; without one the read is simulated.
            Dim answer() As Short = Nothing
            ' Uses a new message id on each try, since a repeated sync id is reported as an error,
            ' as ADuplicateSyncMessageIdIsAnError shows.
            Assert.True(Host.WaitUntil(Function() host.Modbus.ReadSync(11, 3, 0, 2, Guid.NewGuid().ToString(), answer) = 0 AndAlso answer.Length = 2))
            converter.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub AnAddressThatCannotBePingedKeepsReconnecting()
        Dim converter As TcpListener = Host.Converter()
        Using host As New Host()
            host.Modbus.WaitNextPing = 1
            host.Modbus.minSecondError = 1
            host.ConnectTCP(converter)
            host.Modbus.AddLoop("Moved", 29, 3, 0, 2, {0S})
            Assert.True(host.WaitFor("TPLChanged Moved: 0 0"))

            ' A mistyped address: the ping to it cannot even be sent.
            host.Modbus.ConnectTCP("256.1.1.1", Host.PortOf(converter), 500, 0)
            Assert.True(host.WaitFor("TPLErrorLoop Moved: " & &H107))
        End Using
        converter.Stop()
    End Sub

    <Fact>
    Public Sub StopConnectingEndsTheTries()
        Dim port As Integer = Host.UnusedPort()
        Using host As New Host()
            host.Modbus.WaitNextPing = 1
            host.Modbus.AddLoop("Stopped", 12, 3, 0, 1, {0S})
            host.Modbus.ConnectTCP("127.0.0.1", port, 500, 0)
            ' Waits for the first try, so StopConnecting has tries to end.
            Assert.True(Host.WaitUntil(Function() host.Modbus.TriedToConnect))

            host.Modbus.StopConnecting()
            ' The converter opens only after stopping, so any change reported now would come from
            ' a try that should have ended.
            Dim converter As TcpListener = Host.Converter(port)
            Assert.False(host.WaitFor("TPLChanged", 4))
            converter.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub ConnectOpensASerialPort()
        Using host As New Host()
            host.Modbus.Connect(1, 9600, 0, 8, 1, 500, 0)
            host.Modbus.AddLoop("Serial", 13, 3, 0, 1, {0S})

            Assert.True(host.WaitFor("TPLChanged Serial: 0"))
            ' Both calls return 0 on an open serial line.
            Assert.Equal(0, host.Modbus.SetSerialCfg(19200, 0, 8, 1, True))
            Assert.Equal(0, host.Modbus.SetPasswordInDLL(1, &H1020304))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectModemDialsTheNamedDeviceAndShowsAMessageForAnUnknownOne()
        Using host As New Host()
            ' An unknown device name returns False and runs Msg.exe with the message, which
            ' standins.log records.
            Assert.False(host.Modbus.ConnectModem("No such modem", "0123", 500, 0))
            Assert.True(Host.WaitUntil(Function() StandInCalls().Contains("Msg.exe No Such Modem Installed")))

            Assert.True(host.Modbus.ConnectModem("Modem", "0123", 500, 0))
            host.Modbus.AddLoop("Modem", 14, 3, 0, 1, {0S})
            Assert.True(host.WaitFor("TPLChanged Modem: 0"))
        End Using
    End Sub

    <Fact>
    Public Sub LoopsReportChangesPauseResumeAndStopWhenRemoved()
        Dim converter As TcpListener = Host.Converter()
        Dim answer() As Short = Nothing
        Using host As New Host()
            host.ConnectTCP(converter)
            host.Modbus.AddLoop("First", 15, 3, 0, 2, {0S})
            host.Modbus.AddLoop("Second", 16, 3, 0, 1, {0S})
            Assert.True(host.WaitFor("TPLChanged First: 0 0"))
            Assert.True(host.WaitFor("TPLChanged Second: 0"))
            ' True while loops are queued for polling.
            Assert.True(host.Modbus.PollingQueueNotEmpty)

            ' While paused the loops report nothing, although WriteSync still writes 4 and 5 to
            ' the device.
            host.Modbus.ShouldPause = True
            host.Modbus.WriteSync(15, 16, 0, 2, {4S, 5S}, "Paused", answer)
            Assert.False(host.WaitFor("TPLChanged First: 4 5", 1))
            host.Modbus.ShouldPause = False
            ' Resuming reports the values written during the pause.
            Assert.True(host.WaitFor("TPLChanged First: 4 5"))

            ' After First is removed, both controllers are written but only Second reports.
            ' Waiting for Second first gives First time to show up if it were still polled.
            host.Modbus.RemoveLoop("First")
            host.Modbus.WriteSync(15, 16, 0, 2, {6S, 7S}, "Removed", answer)
            host.Modbus.WriteSync(16, 16, 0, 1, {8S}, "Kept", answer)
            Assert.True(host.WaitFor("TPLChanged Second: 8"))
            Assert.False(host.WaitFor("TPLChanged First: 6 7", 1))

            host.Modbus.RemoveALLLoop()
            ' The queue empties some time after RemoveALLLoop, hence the wait.
            Assert.True(Host.WaitUntil(Function() Not host.Modbus.PollingQueueNotEmpty))
        End Using
        converter.Stop()
    End Sub

    <Fact>
    Public Sub ALoopOnAMissingControllerReportsItsErrorOnce()
        Using host As New Host()
            host.Modbus.minSecondError = 0
            host.Modbus.Connect(1, 9600, 0, 8, 1, 100, 0)
            ' Controller 250 never answers, and minSecondError 0 lets its error be reported
            ' without delay.
            host.Modbus.AddLoop("Missing", 250, 3, 0, 1, {0S})

            Assert.True(host.WaitFor("TPLErrorLoop Missing: " & &H107))
            Threading.Thread.Sleep(1500)
            ' After 1.5 seconds more the loop still fails, yet TPLErrorLoop appears once.
            Assert.Single(host.Events(), Function(line) line.StartsWith("TPLErrorLoop"))
        End Using
    End Sub

    <Fact>
    Public Sub ALoopAddedInErrorReportsLoopOKWhenItAnswers()
        Using host As New Host()
            host.Modbus.Connect(1, 9600, 0, 8, 1, 100, 0)
            ' Added as already in error, so the first answer raises TPLLoopOK before the usual
            ' change.
            host.Modbus.AddLoop("InError", 17, 3, 0, 1, {0S}, InComError:=True)

            Assert.True(host.WaitFor("TPLLoopOK InError"))
            Assert.True(host.WaitFor("TPLChanged InError: 0"))
        End Using
    End Sub

    <Fact>
    Public Sub ALoopThatGetsOnlyEmptyAnswersIsDropped()
        Using host As New Host()
            host.Modbus.Connect(1, 9600, 0, 8, 1, 100, 0)
            ' A count of 0 gets empty answers. After five in a row the loop is marked to delete,
            ' as RulesTests shows, and it leaves the queue.
            host.Modbus.AddLoop("Empty", 18, 3, 0, 0, {0S})
            Assert.True(host.Modbus.PollingQueueNotEmpty)

            Assert.True(Host.WaitUntil(Function() Not host.Modbus.PollingQueueNotEmpty))
        End Using
    End Sub

    <Fact>
    Public Sub WriteOnceWritesAndReportsAndADuplicateIdIsAnError()
        Dim answer() As Short = Nothing
        Using host As New Host(startThreads:=False)
            ' Before Init the writes only queue, yet the second with the same id is reported as an
            ' error at once.
            host.Modbus.WriteOnce(19, 16, 0, 2, {1S, 2S}, "Twice", 0, False)
            host.Modbus.WriteOnce(19, 16, 0, 2, {1S, 2S}, "Twice", 0, False)
            Assert.True(host.WaitFor("errortrt UCModbusNet WriteOnce"))

            ' Init starts the worker, and the queued write goes out once the line opens.
            host.Init()
            host.Modbus.Connect(1, 9600, 0, 8, 1, 500, 0)
            Assert.True(host.WaitFor("TPLWriteDone Twice: 0"))
            ' Reading back shows the values written.
            Assert.Equal(0, host.Modbus.ReadSync(19, 3, 0, 2, "Check", answer))
            Assert.Equal({1S, 2S}, answer)
            ' Controller 252 never answers, so the write ends with the result &H107.
            host.Modbus.WriteOnce(252, 16, 0, 1, {1S}, "Lost", 0, False)
            Assert.True(host.WaitFor("TPLWriteDone Lost: " & &H107))
        End Using
    End Sub

    <Fact>
    Public Sub WriteOnceImmediatelyGoesBeforeAllButTheFirstWaiting()
        Using host As New Host(startThreads:=False)
            host.Modbus.WriteOnce(20, 16, 0, 1, {1S}, "A", 0, False)
            host.Modbus.WriteOnce(20, 16, 0, 1, {2S}, "B", 0, False)
            ' The last argument True puts C ahead of B but behind A, which was first in the queue.
            host.Modbus.WriteOnce(20, 16, 0, 1, {3S}, "C", 0, True)

            host.Init()
            host.Modbus.Connect(1, 9600, 0, 8, 1, 500, 0)
            ' B is reported last, so waiting for it waits for all three.
            Assert.True(host.WaitFor("TPLWriteDone B"))
            Assert.Equal({"TPLWriteDone A: 0", "TPLWriteDone C: 0", "TPLWriteDone B: 0"}, host.Events().Where(Function(line) line.StartsWith("TPLWriteDone")).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub WriteSyncAndReadSyncReturnTheResultAndTheDevicesData()
        Dim answer() As Short = Nothing
        Using host As New Host()
            host.Modbus.Connect(1, 9600, 0, 8, 1, 500, 0)

            ' The answer of a write holds the values written.
            Assert.Equal(0, host.Modbus.WriteSync(21, 16, 5, 3, {7S, 8S, 9S}, "Write", answer))
            Assert.Equal({7S, 8S, 9S}, answer)
            ' Registers 5, 6 and 7 hold 7, 8 and 9, so two values from 6 give 8 and 9.
            Assert.Equal(0, host.Modbus.ReadSync(21, 3, 6, 2, "Read", answer))
            Assert.Equal({8S, 9S}, answer)
        End Using
    End Sub

    <Fact>
    Public Sub ReadSyncFromAMissingControllerGivesTheTimeoutAfterTheRetries()
        Dim answer() As Short = Nothing
        Using host As New Host()
            host.Modbus.Connect(1, 9600, 0, 8, 1, 100, 0)

            ' Controller 251 never answers; after the retries the result is &H107.
            Assert.Equal(&H107, host.Modbus.ReadSync(251, 3, 0, 1, "Lost", answer))
        End Using
    End Sub

    <Fact>
    Public Sub ADuplicateSyncMessageIdIsAnError()
        Dim answer() As Short = Nothing
        Using host As New Host(startThreads:=False)
            ' Without the worker thread the first query stays queued after its wait ends.
            Assert.Equal(-1, host.Modbus.ReadSync(22, 3, 0, 1, "Same", answer))
            ' The same id, sent while the first query is still queued, is reported through
            ' errortrt.
            host.Modbus.ReadSync(22, 3, 0, 1, "Same", answer)

            Assert.True(host.WaitFor("errortrt UCModbusNet ReadSync"))
            ' Init sets initialized, so Dispose also deconnects and terminates this control.
            host.Init()
        End Using
    End Sub

    ''' <summary>Reports the event again and again until it is raised, once the line listens.</summary>
    Private Shared Function ReportUntilRaised(ByVal host As Host, ByVal address As Integer, ByVal kind As Integer, ByVal data() As Short, ByVal raised As String) As Boolean
        ' Each pass reports the event again, then waits up to a second for it to be raised. This
        ' repeats for up to 10 seconds, until the control listens.
        Return Host.WaitUntil(Function() Host.DeviceReportEvent(address, kind, data(0), data.Length) >= 0 AndAlso host.WaitFor(raised, 1))
    End Function

    <Fact>
    Public Sub ListenRaisesTheControllersEventsUntilStopped()
        Dim converter As TcpListener = Host.Converter()
        Using host As New Host()
            ' StartListen only asks; the pass that connects starts listening.
            host.Modbus.StartListen()
            host.ConnectTCP(converter)
            Dim data() As Short = {7, 8, 9}
            ' Kind 6 is raised as GotEvent with the three values and their count.
            Assert.True(ReportUntilRaised(host, 23, 6, data, "GotEvent 23: 7 8 9 (3)"))
            ' Kinds 5 and 7 are raised as NeedPolling and AlarmOnBus2. The length argument limits
            ' the values sent to "7 8" and "7".
            Host.DeviceReportEvent(24, 5, data(0), 2)
            Host.DeviceReportEvent(25, 7, data(0), 1)

            Assert.True(host.WaitFor("NeedPolling 24: 7 8 (2)"))
            Assert.True(host.WaitFor("AlarmOnBus2 25: 7 (1)"))
            host.Modbus.StopListen()
            ' Gives StopListen time to take effect before the next report.
            Threading.Thread.Sleep(200)
            Host.DeviceReportEvent(28, 6, data(0), 3)
            Assert.False(host.WaitFor("GotEvent 28", 1))
        End Using
        converter.Stop()
    End Sub

    <Fact>
    Public Sub ListenReopensTheLineWhenNoEventCameForTheKeepAlive()
        Dim converter As TcpListener = Host.Converter()
        Using host As New Host()
            ' Keep-alive is on, with a 500 ms listen timer, so a quiet line is soon reopened.
            host.Modbus.EventModeKeepAliveYesNo = True
            host.Modbus.EventModeKeepAlive = 1
            host.Modbus.TimerListen.Interval = 500
            ' StartListen only asks; the pass that connects starts listening.
            host.Modbus.StartListen()
            host.ConnectTCP(converter)
            ' The control's first line; the second accept waits for the reopened one.
            Dim first As TcpClient = converter.AcceptTcpClient()
            Dim second As Task(Of TcpClient) = converter.AcceptTcpClientAsync()

            ' The read ends with 0 bytes when the control closes this line for lack of events.
            Dim closed As Task(Of Integer) = first.GetStream().ReadAsync(New Byte(0) {}, 0, 1)
            Assert.True(Host.WaitUntil(Function() closed.IsCompleted))
            Assert.Equal(0, closed.Result)
            ' Once is enough here: the line stays open from now on.
            host.Modbus.EventModeKeepAliveYesNo = False
            ' The control has opened a new line, and events then arrive on it.
            Assert.True(Host.WaitUntil(Function() second.IsCompleted))
            Assert.True(ReportUntilRaised(host, 26, 6, {1S}, "GotEvent 26"))
        End Using
        converter.Stop()
    End Sub

    <Fact>
    Public Sub SerialSettingsOverTCPGoThroughTheConverterTool()
        Dim converter As TcpListener = Host.Converter()
        Using host As New Host()
            ' ResetTibbo makes the connection run udp_conf.exe with the converter's address, as
            ' standins.log records.
            host.Modbus.ResetTibbo = True
            host.ConnectTCP(converter)
            Assert.True(Host.WaitUntil(Function() StandInCalls().Contains("udp_conf.exe /ip:127.0.0.1 /cd:_LR /ex")))

            ' Over TCP both calls return 0 and run udp_conf.exe, each with a code of its own.
            Assert.Equal(0, host.Modbus.SetSerialCfg(9600, 0, 8, 1, True))
            Assert.Equal(0, host.Modbus.SetSerialCfg(19200, 0, 8, 1, False))
            Assert.True(Host.WaitUntil(Function() StandInCalls().Contains("udp_conf.exe /ip:127.0.0.1 /cd:_BR3 /ex") And StandInCalls().Contains("udp_conf.exe /ip:127.0.0.1 /cd:PBR4 /ex")))
        End Using
        converter.Stop()
    End Sub

    ''' <summary>
    ''' dup and dup2 come from the C library; they copy and replace file descriptors, and descriptor
    ''' 2 is standard error.
    ''' </summary>
    Private Declare Function dup Lib "libc.so.6" (ByVal fd As Integer) As Integer
    Private Declare Function dup2 Lib "libc.so.6" (ByVal oldfd As Integer, ByVal newfd As Integer) As Integer

    ''' <summary>What the action writes to the process's native standard error.</summary>
    Private Shared Function NativeErrorOutput(ByVal action As Action) As String
        Dim file As String = Path.GetTempFileName()
        Using capture As New FileStream(file, FileMode.Create)
            ' A copy of standard error, kept so it can be restored afterwards.
            Dim saved As Integer = dup(2)
            ' Standard error now writes into the temp file.
            dup2(capture.SafeFileHandle.DangerousGetHandle().ToInt32(), 2)
            Try
                action()
            Finally
                ' Restored in Finally, so a failing action does not leave standard error
                ' redirected.
                dup2(saved, 2)
            End Try
        End Using
        ' Read after Using has closed the stream.
        Return IO.File.ReadAllText(file)
    End Function

    <Fact>
    Public Sub DebugLevelFiltersTheDebugOutput()
        Using host As New Host()
            ' StopListen serves as a call whose entry is traced.
            Dim quiet As String = NativeErrorOutput(Sub()
                                                        host.Modbus.DebugLevel = UCModbusNet.DebugLevelType.None
                                                        host.Modbus.StopListen()
                                                    End Sub)
            Dim told As String = NativeErrorOutput(Sub()
                                                       host.Modbus.DebugLevel = UCModbusNet.DebugLevelType.Functional
                                                       host.Modbus.StopListen()
                                                   End Sub)

            ' Setting the level is printed even at None, as level 0. The entry of StopListen is
            ' printed only at Functional.
            Assert.Contains("Debug Level is set to:0", quiet)
            Assert.DoesNotContain("StopListen::Entered", quiet)
            Assert.Contains("StopListen::Entered", told)
        End Using
    End Sub

    <Fact>
    Public Sub DebugSwitchesRaiseFramesInfoAndSentCommands()
        Using host As New Host()
            ' These switches make the control raise UCDebugInfo, dc and DebugSent for the frames
            ' of the loop and the write.
            host.Modbus.isDBCom1 = True
            host.Modbus.isDBCom4 = True
            host.Modbus.wantDebug = True
            host.Modbus.Connect(1, 9600, 0, 8, 1, 500, 0)
            host.Modbus.AddLoop("Debug", 27, 3, &H11, 2, {0S})
            host.Modbus.WriteOnce(27, 16, &H11, 1, {&H1234S}, "Debug", 0, False)

            Assert.True(host.WaitFor("UCDebugInfo"))
            Assert.True(host.WaitFor("dc 27 10 00 10"))
            Assert.True(host.WaitFor("DebugSent 27 10 00 10"))
        End Using
    End Sub
End Class
