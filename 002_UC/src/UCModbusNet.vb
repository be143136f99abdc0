' Drives a Modbus network through a native driver, over a serial port, TCP or a dialed modem, and
' turns the driver's answers into events for the host. Init starts two threads: ToSend waits on
' ToSendMutex, picks one transaction per pass (a sync query to retry, colSyncToSend,
' WriteOnceBuff, listen mode, then the polling loops in cl) and calls Notification, which waits on
' NotificationMutex for the answer and queues results on ColEventsToRaise; SendEvents drains that
' collection and raises the public events on its own thread. The public methods only queue work
' and wake ToSend through ConditionalToSend or SetToSendMutex. Connect and ConnectTCP only store
' parameters and set ShouldReconnect, so the connection is opened on the ToSend thread by
' ToSendReconnect. lastQueryType is the state both sides share: any value other than QueryNone
' means a transaction is in flight, and the events and threads exist only between Init and
' UserControl_Terminate.
Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' The ComClass attribute ties the class, its default interface and its event interface to the
''' three GUID constants below, so changing any of them gives COM clients a different type.
''' </summary>
<ComClass(UCModbusNet.ClassId, UCModbusNet.InterfaceId, UCModbusNet.EventsId)> _
Public Class UCModbusNet
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "CommandsEnumeration"

    ''' <summary>
    ''' Kind of transaction in flight. ToSend stores it in lastQueryType and Notification reads it
    ''' to decide how to handle the answer; QueryNone means the line is idle, which is the only
    ''' state in which ConditionalToSend wakes ToSend.
    ''' </summary>
    Public Enum QueryTypes

        QueryNone

        ''' <summary>
        ''' QueryRead and Querywrite are the sync queries of ReadSync and WriteSync; only these are
        ''' retried through lastSyncSent.
        ''' </summary>
        QueryRead

        Querywrite

        ''' <summary>
        ''' QueryLoop is a poll of the entry of cl at currentIndex.
        ''' </summary>
        QueryLoop

        ''' <summary>
        ''' QueryWriteAsync is the head of WriteOnceBuff, sent by ToSend between polls.
        ''' </summary>
        QueryWriteAsync

        ''' <summary>
        ''' QueryListen is the driver's event mode, during which Notification waits without a time
        ''' limit.
        ''' </summary>
        QueryListen

    End Enum

    ''' <summary>
    ''' DebugString prints a message only when its level is not above m_DebugLevel, so None silences
    ''' every DebugString call here and Detailed lets all of them through.
    ''' </summary>
    Public Enum DebugLevelType
        None = 0
        Functional = 1
        Special = 2
        Detailed = 3
    End Enum

#End Region

    Public Delegate Sub aWndProc(ByRef m As Message)

    Public Delegate Function CallBack(ByVal result As Boolean) As Boolean


    Private Sub timer1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer1.Disposed

    End Sub

#Region "   Class Variable declaration"

    ''' <summary>
    ''' Set to AddressOf Response in InitializeThreadsAndMutexes and registered with SetCallback
    ''' after each successful connect; holding the delegate in a field keeps it reachable for as
    ''' long as the native driver can call it.
    ''' </summary>
    Public mycallbackfunc As ModuleModBus.CallbackFunc
    Private Const MaxColToRaise As Integer = 5

#Region "Threads and Mutexes      "

    ''' <summary>
    ''' Created by AsyncOperationManager in InitializeThreadsAndMutexes, so it captures the
    ''' synchronization context of the thread that ran Init; RaiseEventAsync posts through it so
    ''' EventsReport runs in that context, and CompletionMethod ends it when ToSend stops.
    ''' </summary>
    Private ToSendasyncOp As System.ComponentModel.AsyncOperation
    ''' <summary>
    ''' AppThreadID is the thread that ran InitializeThreadsAndMutexes, read by IsAppThread;
    ''' ToSendThreadID is the polling thread, which RaiseErrorEventByThread and RaiseDebugInfoEvent
    ''' compare against to route events away from that thread.
    ''' </summary>
    Private AppThreadID As Integer
    Private ToSendThreadID As Integer
#End Region

#Region "Control Properties      "

    ''' <summary>
    ''' Driver timeout in ms that ReadData uses instead of myTimeout for requests to register
    ''' address &amp;H82 or &amp;HC2.
    ''' </summary>
    Private m_PollingTimeOut As Integer
    Private m_NetID As Integer
    ''' <summary>
    ''' m_lPassword and m_Activated feed PreparePasswordStruct on every connect and reconnect, so a
    ''' change reaches the driver at the next connection or at once through SetPasswordInDLL.
    ''' </summary>
    Private m_lPassword As Integer
    Private m_Activated As Byte  'boolean
    ''' <summary>
    ''' Seconds a connection may stay down, counted from FirstErrorDate, before ToSendReconnect
    ''' raises TPLErrorLoop for the loops; UserControl_Initialize turns 0 into 30, and AddLoop
    ''' passes the value on to each new loop.
    ''' </summary>
    Private m_minSecondError As Integer

    ''' <summary>
    ''' How many polls ToSend makes while WriteOnceBuff holds a write before it sends that write.
    ''' With the value 1 from InitializeVariables and loops present, passes alternate: a poll
    ''' (counter 0 to 1), then the write (counter back to 0), then a poll again.
    ''' </summary>
    Public MaxPollingMsgCounter As Byte
    Public m_DebugLevel As DebugLevelType = DebugLevelType.None
    ''' <summary>
    ''' When m_EventModeKeepAliveYesNo is True, TimerListen_Elapsed restarts the connection after
    ''' m_EventModeKeepAlive seconds without a listen event.
    ''' </summary>
    Private m_EventModeKeepAliveYesNo As Boolean
    Private m_EventModeKeepAlive As Integer

    Dim ConnectionStatus As Boolean
    ''' <summary>
    ''' Loop condition of both ToSend and SendEvents; only UserControl_Terminate sets it.
    ''' </summary>
    Dim CloseThreads As Boolean

    'this is set to true by the thread that sends the data
    'when there are no more messages in the collection to sync with the main thread
    Dim allThreadsAreFree As Boolean
    ''' <summary>
    ''' Set by ReadData or WriteData when IdConnect is 0, together with NotificationMutex, so
    ''' Notification returns at once and treats the transaction as answered with no data;
    ''' Notification reads and clears it before handling the answer.
    ''' </summary>
    Dim Simulated As Boolean
    ''' <summary>
    ''' Set by UserControl_Terminate so that ToSend stops calling ToSendReconnect while the threads
    ''' wind down.
    ''' </summary>
    Dim TryingToTerminate As Boolean
    ''' <summary>
    ''' ToSend counts its passes here but stops counting at 20.
    ''' </summary>
    Dim LoopCounter As Long
    ''' <summary>
    ''' Timeout of ToSend's next WaitOne in ms, where -1 waits until ToSendMutex is signaled. Only
    ''' SetTimeout writes it, and ToSend puts it back to -1 after every wake.
    ''' </summary>
    Dim millisecondsTimeout As Long

    ''' <summary>
    ''' Set by StopConnecting; while it is set, a failed myConnect leaves ShouldReconnect False, so
    ''' no further attempts follow.
    ''' </summary>
    Private bStopConnecting As Boolean
    ''' <summary>
    ''' Time of the last listen event, or of the last keep-alive restart; TimerListen_Elapsed
    ''' measures the silence from it.
    ''' </summary>
    Private ListenEventReceivedDate As Date


    ''' <summary>
    ''' Replaced by a new Ping, after the old one is disposed, at every myConnectTCP attempt.
    ''' </summary>
    Private pingClient As System.Net.NetworkInformation.Ping
    ''' <summary>
    ''' Folder of this assembly as found by GetComponentVersion; UC.dll's version is read there, and
    ''' UserControl_Initialize copies it to myLocalPath for the helper programs.
    ''' </summary>
    Private localFolder As String

    Private m_fileversion As String

#End Region

#Region "Main Thread objects      "
    ''' <summary>
    ''' Alternative event pump through timer1_Elapsed1. It is only created and enabled when
    ''' UseTimer1 is True, so with the constant False the SendEvents thread alone delivers the
    ''' events of ColEventsToRaise.
    ''' </summary>
    Private WithEvents timer1 As System.Timers.Timer
    Private Const UseTimer1 As Boolean = False
    Private myThread As System.Threading.Thread
    Private myEventsThread As System.Threading.Thread
    ''' <summary>
    ''' Lock object that keeps two TPLChanged raises coming through EventsReport from running at the
    ''' same time.
    ''' </summary>
    Private TPLChangedObject As Object = New Object
    ''' <summary>
    ''' Set by RemoveALLLoop and cleared by AddLoop; while it is set, ToSend makes no reconnect
    ''' attempts.
    ''' </summary>
    Private m_bRemoveAllLoopCalled As Boolean
#End Region

#Region "ToSend Thread objects      "
    ''' <summary>
    ''' Listen request: ToSend starts event mode through StartListenDLL only on a pass where no sync
    ''' query or WriteOnce write is waiting.
    ''' </summary>
    Private ShouldListen As Boolean
    ''' <summary>
    ''' Remembers that listen mode was on when AddLoop or StopListen interrupted it, so RemoveLoop
    ''' and RemoveALLLoop can start it again.
    ''' </summary>
    Private WasListen As Boolean
    ''' <summary>
    ''' True from StartListenDLL until StopListenDLL, while the driver runs event mode.
    ''' </summary>
    Private isListening As Boolean
#End Region

#Region "Reconnection objects     "

    ''' <summary>
    ''' Wakes ToSend. It is manual-reset: ToSend resets it after each wake, and SetToSendMutex sets
    ''' it from public calls, the connect methods and the end of Notification. ToSend sets the field
    ''' to Nothing when it ends, which SendEvents checks at its own end.
    ''' </summary>
    Private ToSendMutex As System.Threading.ManualResetEvent
    ''' <summary>
    ''' Notification waits on it for the driver's answer; WndProc, Response, simulated transactions,
    ''' ConditionalToSend in listen mode and the keep-alive restart set it.
    ''' </summary>
    Private NotificationMutex As System.Threading.ManualResetEvent  'used to call the notification thread
    ''' <summary>
    ''' Set when SendEvents leaves its loop; whichever of ToSend and SendEvents ends second sets
    ''' allThreadsAreFree, which UserControl_Terminate waits for.
    ''' </summary>
    Private bSendEventEnded As Boolean
    Private ReconnectMutex As System.Threading.ManualResetEvent
#End Region

#Region "Other objects     "

    ''' <summary>
    ''' Points at EventsReport; RaiseEventAsync posts it through ToSendasyncOp.
    ''' </summary>
    Friend onEventsReportDelegate As System.Threading.SendOrPostCallback

#End Region
#End Region

#Region "   COM Errors       "

    Private ToSendTimer As System.Timers.Timer
    ''' <summary>
    ''' Time of the first reconnect attempt in the current outage; Nothing before any attempt and
    ''' after a successful myConnect. ToSendReconnect uses it to choose between the first-ping and
    ''' next-ping waits and to count m_minSecondError.
    ''' </summary>
    Private FirstErrorDate As Date
    ''' <summary>
    ''' Makes the network-wide TPLErrorLoop of ToSendReconnect fire once per outage; a successful
    ''' myConnect clears it.
    ''' </summary>
    Private ComErrorAlreadyRaised As Boolean
    ''' <summary>
    ''' While True, each ToSend pass calls ToSendReconnect. Connect, ConnectTCP, a failed myConnect
    ''' and the keep-alive restart set it; a successful myConnect and StopConnecting clear it.
    ''' </summary>
    Private ShouldReconnect As Boolean
    ''' <summary>
    ''' False after each connect call and True once ToSend has made its first ToSendReconnect call;
    ''' exposed as TriedToConnect.
    ''' </summary>
    Private m_TriedToConnect As Boolean
    ''' <summary>
    ''' Counts TCP reconnect attempts for the reset message of myConnect, wrapping to 0 after 30000.
    ''' </summary>
    Private TCPReconnectCount As Integer
#End Region

#Region "   Connect  parameters      "

    ''' <summary>
    ''' Serial parameters saved by Connect; myConnect reopens the port with them on every reconnect.
    ''' </summary>
    Private myport As Long
    Private myBaudRate As Long
    Private myParity As Byte
    Private myDatabits As Byte
    Private myStopBits As Byte
    Private myProtocol As Integer
    Private myTimeout As Integer
    Private myLocalPath As String

    Const DefaultParity As Integer = 0
    Const DefaultDataBits As Integer = 8
    Const DefaultStopBits As Integer = 2

    ''' <summary>
    ''' Default of options.PingTimeout in ms, and also the pause myConnect makes between closing and
    ''' reopening a serial port.
    ''' </summary>
    Const DefaultPingTimeout As Integer = 500
    ''' <summary>
    ''' Defaults in seconds for options.WaitNextPing and options.WaitFirstPing, which pace reconnect
    ''' attempts in ToSendReconnect.
    ''' </summary>
    Const DefaultWaitNextPing As Integer = 20
    Const defaultWaitFirstPing As Integer = 5

#End Region

#Region "Control Interface"
    Private HasHook As Boolean
    ''' <summary>
    ''' Counts myConnect TCP attempts; it appears only in UCDebugInfo text.
    ''' </summary>
    Private NbReconnect As Long


#Region "Error Management"

    ''' <summary>
    ''' Total tries for a sync query or a WriteOnce write, and the retry limit AddLoop gives each
    ''' loop; InitializeVariables sets 3.
    ''' </summary>
    Public maxRetry As Integer

    ''' <summary>
    ''' Backing field of the Protocol property; the connect methods take their own Protocol argument
    ''' instead.
    ''' </summary>
    Private m_Protocol As Integer

    ''' <summary>
    ''' Values of ErrorState: ToSendReconnect moves stNone to stLow on a failed connect and back to
    ''' stNone, with ErrorCount 0, on success.
    ''' </summary>
    Const stNone As Integer = 0
    Const stLow As Integer = 1
    Const stHigh As Integer = 2

    Dim ErrorState As Integer
    Dim ErrorCount As Integer
    ''' <summary>
    ''' Time of the last reconnect attempt, from which ToSendReconnect measures WaitFirstPing and
    ''' WaitNextPing; the connect methods put it WaitFirstPing seconds in the past.
    ''' </summary>
    Dim LastErrorDate As Date
#End Region

    Public Const ClassId As String = "9394C3E1-C49F-4a8a-AB8C-BE3E4A0DF270"
    Public Const InterfaceId As String = "4CB244D0-98A7-49a6-BA59-86F4E806B969"
    Public Const EventsId As String = "EC96AC3A-C746-4a41-86C1-ED5289022A22"

    Dim ShouldPollNow As Boolean
    'this collection contains all the async COM message to send synchronously
    Dim lastCommand As QueryTypes
    ''' <summary>
    ''' Shared between ToSend, which sets it when it sends, and Notification, which reads it and
    ''' resets it to QueryNone; StartListenDLL and StopListenDLL also write it. ConditionalToSend
    ''' wakes ToSend only when it is QueryNone.
    ''' </summary>
    Dim lastQueryType As QueryTypes 'PollType
    'synchronous calls
    Dim lastSyncSent As New ClassSynchronQuery
    ''' <summary>
    ''' FIFO of ClassSynchronQuery objects from ReadSync and WriteSync, keyed by MsgID. A Collection
    ''' rejects a key already present, so a MsgID still queued makes the second call fail with
    ''' errortrt.
    ''' </summary>
    Dim colSyncToSend As New Collection
    ''' <summary>
    ''' Time of the last loop answer: LastPollingDate gives whole seconds and LastPollingDateMs the
    ''' millisecond field of GetSystemTime; EllapsedMs measures from the pair to pace polls by
    ''' Delay.
    ''' </summary>
    Dim LastPollingDate As Date
    Dim LastPollingDateMs As Double

    ''' <summary>
    ''' FIFO of ClassWriteOnceBuff objects keyed by MsgDdscomID; the head stays in place until
    ''' Notification sees it answered or out of tries.
    ''' </summary>
    Dim WriteOnceBuff As New Collection

    ''' <summary>
    ''' While True, ToSend neither polls loops nor makes writes wait for polls, and it arms no timed
    ''' wake.
    ''' </summary>
    Private pShouldPause As Boolean       'Default Value
    ''' <summary>
    ''' When True, every TCP myConnect first sends a reset command through the helper program before
    ''' connecting.
    ''' </summary>
    Private pResetTibbo As Boolean

    'Events object in RAM
    Public ColEventsToRaise As New Collection

    ''' <summary>
    ''' Guard that makes a myConnectTCP call made while another one runs return -1.
    ''' </summary>
    Private DuringReconnection As Boolean

    'Events management
    Dim LastRaisedEventTime As Double


    'this delegate holds a method that is called after ToSend is finished
    Friend onToSendCompletedDelegate As System.Threading.SendOrPostCallback

    ''' <summary>
    ''' Transport chosen by the last connect method: TCP, modem, or a serial port when both are
    ''' False; myConnect branches on them.
    ''' </summary>
    Dim isMODEM As Boolean
    Dim isTCP As Boolean
    ''' <summary>
    ''' TCP parameters saved by ConnectTCP and reused by myConnect for every reconnect.
    ''' </summary>
    Private pIP_Addr As String
    Private pIP_Port As Long
    Private pTimeout As Integer
    Private pProtocol As Integer
    ''' <summary>
    ''' Driver connection id passed to every driver call; 0 means not connected, in which case
    ''' ReadData and WriteData simulate and StartListenDLL and StopListenDLL return -1.
    ''' </summary>
    Dim IdConnect As Integer
    Dim lpPrevWndProc As Long
    ''' <summary>
    ''' Polling loops, indexed from 1; ToSend polls them in turn and Notification removes those
    ''' marked ToDelete.
    ''' </summary>
    Dim cl As New CollectionLoop

    ''' <summary>
    ''' Position in cl of the loop to poll next; it stays on a loop while that loop retries and is
    ''' moved by IncrementCurrentIndex.
    ''' </summary>
    Dim currentIndex As Long

    Dim Interrupt As Boolean
    Dim BeetweenNotification As Boolean

    ''' <summary>
    ''' Number of ToSend passes, lowered by one when ToSend ends.
    ''' </summary>
    Dim ToSendNumber As Long

    Dim ReadOnceBuff As New Collection
    Dim queuesHandler As New ClassQueuesHandler

    Dim DLLversion As Long
    ''' <summary>
    ''' Polls made since the last WriteOnce write, compared with MaxPollingMsgCounter; it wraps from
    ''' 251 to 1, so it stays within a Byte.
    ''' </summary>
    Dim PollingMsgCounter As Byte
    Public SleepingDelay As Integer

    Const m_def_wantDebug As Integer = 0
    ''' <summary>
    ''' 50 ms: the default Delay, the sleep of SendEvents and Deconnect, and the driver timeout
    ''' WriteData uses for one particular command.
    ''' </summary>
    Const m_def_Delay As Integer = 50
    'Property Variables:
    Dim m_wantDebug As Boolean
    ''' <summary>
    ''' m_Delay is the minimum time in ms from the last loop answer to the next poll; m_RetryDelay
    ''' replaces it while the current loop is retrying.
    ''' </summary>
    Dim m_Delay As Integer
    Dim m_RetryDelay As Integer


    Dim ctlStartTime As Long
    Dim ctlEndTime As Long

#End Region

#Region "    Event Declaration       "

    ''' <summary>
    ''' Raised by onErrorTrt for errors posted from the ToSend thread, so in the context captured by
    ''' ToSendasyncOp, and by GenerateGUID on its calling thread.
    ''' </summary>
    Public Event AnError(ByVal Err As ErrorTrt)

    ''' <summary>
    ''' Carries the hex text of a request that ReadData or WriteData builds when an isDBCom flag is
    ''' set.
    ''' </summary>
    Public Event dc(ByVal st As String)

    Public Event DebugSent(ByVal st As String)

    ''' <summary>
    ''' Queued by Notification when a loop's registers differ from the values stored for its key,
    ''' with the new values.
    ''' </summary>
    Public Event TPLChanged(ByVal Key As String, ByRef Data() As Short)

    ''' <summary>
    ''' Result is the driver's error for one loop, or &amp;H107 for every loop when ToSendReconnect
    ''' finds the network down for m_minSecondError seconds.
    ''' </summary>
    Public Event TPLErrorLoop(ByVal result As Integer, ByVal Key As String)

    ''' <summary>
    ''' A loop answered again after TPLErrorLoop had been raised for it.
    ''' </summary>
    Public Event TPLLoopOK(ByVal Key As String)

    ''' <summary>
    ''' A WriteOnce write ended: result 0, or the last error after maxRetry tries, with the
    ''' MsgDdscomID given to WriteOnce.
    ''' </summary>
    Public Event TPLWriteDone(ByVal result As Integer, ByVal MsgDdscomID As String)

    ''' <summary>
    ''' Queued just before TPLChanged, with the TPLCmd GetLoopPosition picks for the key.
    ''' </summary>
    Public Event TPLLoopPosition(ByVal Key As String, ByVal position As Short)

#Region " For Bus Mode"
    ''' <summary>
    ''' The three bus events come from listen mode: Notification queues an answer under the event
    ''' number the driver gives in CmdId.
    ''' </summary>
    Public Event NeedPolling(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)

    Public Event GotEvent(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)

    Public Event AlarmOnBus2(ByVal CtrAddress As Byte, ByRef Data() As Short, ByVal longueur As Short)

    ''' <summary>
    ''' Most methods raise it directly on the thread where the error occurs; errors on the ToSend
    ''' thread mostly go out as AnError through RaiseErrorEventByThread instead.
    ''' </summary>
    Public Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
    ''' <summary>
    ''' Debug trace, mostly when isDBCom4 is set; ControllerID carries the network id.
    ''' </summary>
    Public Event UCDebugInfo(ByVal info As String, ByVal ControllerID As Integer)

#End Region

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "    Events procedures       "

    ''' <summary>
    ''' The driver's MODBUSDLL_RESPONSE_MSG wakes the notification wait. Every message still reaches
    ''' the base class.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim value As Integer
        Dim handle As IntPtr = m.HWnd


        value = m.Msg
        If value = MODBUSDLL_RESPONSE_MSG Then
            Dim mythread As Integer
            mythread = Thread.CurrentThread.ManagedThreadId
            DebugString("WndProc ThreadID is " & mythread & vbCrLf, DebugLevelType.Detailed)
            ' Releases Notification's WaitOne on the ToSend thread as soon as the driver posts its
            ' answer, instead of after myTimeout; the message is only handled while this control's
            ' thread pumps messages.
            NotificationMutex.Set()
        End If

        MyBase.WndProc(m)

    End Sub
#End Region

    ''' <summary>
    ''' Raised on the calling thread; used by the ShouldPause, ResetTibbo, Delay and RetryDelay
    ''' setters.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' File version of UC.dll read by GetComponentVersion; Nothing if it could not be read.
    ''' </summary>
    ReadOnly Property GetVersion() As String
        Get
            Return m_fileversion
        End Get
    End Property

    ''' <summary>
    ''' The setter also passes the level to the driver through setDebugLevel, and myConnect passes
    ''' it again after each successful connect.
    ''' </summary>
    Property DebugLevel() As DebugLevelType
        Get
            DebugLevel = m_DebugLevel
        End Get

        Set(ByVal DebugL As DebugLevelType)
            m_DebugLevel = DebugL
            setDebugLevel(m_DebugLevel)

            ' Written with OutputDebugString directly, so it appears whatever the new level is.
            OutputDebugString("Debug Level is set to:" & m_DebugLevel & vbCrLf)
        End Set
    End Property


    Property Protocol() As Short
        Get
            Return m_Protocol
        End Get

        Set(ByVal p_Protocol As Short)
            m_Protocol = p_Protocol

        End Set
    End Property

    ''' <summary>
    ''' When True, TimerListen_Elapsed restarts a listen connection that stayed silent;
    ''' EventModeKeepAlive gives the silence limit in seconds.
    ''' </summary>
    Property EventModeKeepAliveYesNo() As Boolean
        Get
            EventModeKeepAliveYesNo = m_EventModeKeepAliveYesNo
        End Get

        Set(ByVal EventModeKeepAlive As Boolean)
            m_EventModeKeepAliveYesNo = EventModeKeepAlive

            DebugString(" EventModeKeepAlive is set to " & m_EventModeKeepAliveYesNo & vbCrLf, DebugLevelType.Functional)

        End Set
    End Property
    Property EventModeKeepAlive() As Integer
        Get
            EventModeKeepAlive = m_EventModeKeepAlive
        End Get

        Set(ByVal EventModeKeepAlive As Integer)
            m_EventModeKeepAlive = EventModeKeepAlive

            DebugString(" EventModeKeepAlive is set to " & m_EventModeKeepAlive & vbCrLf, DebugLevelType.Functional)

        End Set
    End Property
    ''' <summary>
    ''' Driver timeout in ms for the two polling addresses of ReadData, applied to the driver before
    ''' each such poll.
    ''' </summary>
    Property PollingTimeout() As Integer
        Get
            PollingTimeout = m_PollingTimeOut
        End Get

        Set(ByVal PollingTO As Integer)
            m_PollingTimeOut = PollingTO

        End Set
    End Property

    ''' <summary>
    ''' Backs m_minSecondError; a change applies to loops added afterwards and to the next outage
    ''' check.
    ''' </summary>
    Property minSecondError() As Integer
        Get
            minSecondError = m_minSecondError
        End Get

        Set(ByVal minERr As Integer)
            m_minSecondError = minERr

        End Set
    End Property

    ''' <summary>
    ''' The network id appears only in debug text, error locations and UCDebugInfo.
    ''' </summary>
    Property NetID() As Integer
        Get
            NetID = m_NetID
        End Get

        Set(ByVal p_vNetID As Integer)
            m_NetID = p_vNetID
        End Set
    End Property

    ''' <summary>
    ''' Activated and lPassword are only stored; they reach the driver at the next connect, or at
    ''' once through SetPasswordInDLL.
    ''' </summary>
    Property Activated() As Byte
        Get
            Activated = m_Activated
        End Get

        Set(ByVal Value As Byte)
            m_Activated = Value

        End Set
    End Property
    Property lPassword() As Integer
        Get
            lPassword = m_lPassword
        End Get

        Set(ByVal Value As Integer)
            m_lPassword = Value

        End Set
    End Property


    ''' <summary>
    ''' Reads and writes m_PingTimeout; the ping in myConnectTCP uses options.PingTimeout, which
    ''' InitializeVariables sets.
    ''' </summary>
    Property PingTimeout() As Integer
        Get
            PingTimeout = m_PingTimeout
        End Get

        Set(ByVal Value As Integer)
            m_PingTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Seconds between reconnect attempts after the first one, kept in options and read by
    ''' ToSendReconnect.
    ''' </summary>
    Property WaitNextPing() As Integer
        Get
            WaitNextPing = options.WaitNextPing
        End Get

        Set(ByVal Value As Integer)

            options.WaitNextPing = Value


        End Set
    End Property

    ''' <summary>
    ''' The isDBCom flags switch debug output: 1 and 2 make ReadData and WriteData queue request
    ''' text as dc events, 8 does so for writes, and 4 turns on the UCDebugInfo traces.
    ''' </summary>
    Property isDBCom1() As Boolean
        Get
            Return options.isDBCom1
        End Get

        Set(ByVal Value As Boolean)

            options.isDBCom1 = Value
        End Set
    End Property

    Property isDBCom2() As Boolean

        Get
            isDBCom2 = options.isDBCom2
        End Get

        Set(ByVal Value As Boolean)

            options.isDBCom2 = Value

        End Set
    End Property

    Property isDBCom4() As Boolean

        Get
            isDBCom4 = options.isDBCom4
        End Get

        Set(ByVal Value As Boolean)
            options.isDBCom4 = Value
        End Set
    End Property

    Property isDBCom8() As Boolean
        Get
            isDBCom8 = options.isDBCom8
        End Get

        Set(ByVal Value As Boolean)

            options.isDBCom8 = Value

        End Set
    End Property

    ''' <summary>
    ''' While True, loops are not polled; sync queries and WriteOnce writes still go out.
    ''' </summary>
    Property ShouldPause() As Boolean
        Get
            On Error Resume Next
            ShouldPause = pShouldPause
        End Get

        Set(ByVal Value As Boolean)
            On Error Resume Next
            ' Only a real change raises PropertyChanged and logs, so setting the same value again
            ' does nothing.
            If Not (pShouldPause = Value) Then
                pShouldPause = Value
                NotifyPropertyChanged("ShouldPause")
                DebugString("ShoulldPause is set to : " & Value & vbCrLf, DebugLevelType.Functional)

                If pShouldPause = False Then
                    ' A paused pass arms no timeout, so ToSend may be waiting without a limit;
                    ' this call wakes it so polling resumes at once.
                    ConditionalToSend(False)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read by myConnect before each TCP reconnect.
    ''' </summary>
    Property ResetTibbo() As Boolean
        Get
            On Error Resume Next
            ResetTibbo = pResetTibbo
        End Get

        Set(ByVal Value As Boolean)
            On Error Resume Next
            If Not (pResetTibbo = Value) Then
                pResetTibbo = Value
                NotifyPropertyChanged("ResetTibbo")
            End If
        End Set
    End Property
    ''' <summary>
    ''' True once ToSend has made its first reconnect call after the last Connect, ConnectTCP or
    ''' ConnectModem.
    ''' </summary>
    ReadOnly Property TriedToConnect() As Boolean
        Get
            Return m_TriedToConnect
        End Get
    End Property
    ''' <summary>
    ''' Minimum ms between the last loop answer and the next poll; ToSend reads it at the start of
    ''' each pass, and UserControl_InitProperties sets 50.
    ''' </summary>
    Public Property Delay() As Integer

        Get
            On Error Resume Next
            Delay = m_Delay
        End Get

        Set(ByVal NewVal As Integer)

            On Error Resume Next
            m_Delay = NewVal

            NotifyPropertyChanged("Delay")
        End Set

    End Property

    ''' <summary>
    ''' Used instead of Delay on a pass whose current loop is marked ToRetry.
    ''' </summary>
    Property RetryDelay() As Integer

        Get
            On Error Resume Next
            RetryDelay = m_RetryDelay
        End Get

        Set(ByVal NewVal As Integer)

            On Error Resume Next
            m_RetryDelay = NewVal
            NotifyPropertyChanged("RetryDelay")
        End Set

    End Property


#Region "Thread Event reporting"


    'All events are reported there
    Private Sub EventsReport(ByVal operationState As Object)
        ' Runs through ToSendasyncOp.Post, in the context captured at Init. It unwraps the
        ' UCProgressChangedEvents posted by RaiseEventAsync and hands the SimpleEventClass to the
        ' on method that raises the matching public event; the six data-carrying kinds share
        ' TPLGenericEvent.
        Dim aResult As SimpleEventClass

        Dim asyncProgress As UCProgressChangedEvents
        Try
            asyncProgress = CType(operationState, UCProgressChangedEvents)
            aResult = CType(asyncProgress.Data, SimpleEventClass)
            Select Case aResult.EventValue
                Case SimpleEventClass.EventType.errortrt
                    onErrorTrt(CType(aResult, errortrtClass))
                Case SimpleEventClass.EventType.TPLLoopPosition
                    onTPLLoopPosition(CType(aResult, TPLLoopPositionClass))
                Case SimpleEventClass.EventType.UCDebugInfo
                    onUCDebugInfo(CType(aResult, UCDebugInfoClass))
                Case SimpleEventClass.EventType.TPLErrorLoop
                    onTPLErrorLoop(CType(aResult, TPLErrorLoopclass))
                Case SimpleEventClass.EventType.DebugSent
                    onDebugSent(CType(aResult, DebugSent))
                Case SimpleEventClass.EventType.dc
                    onDC(CType(aResult, DCClass))
                Case SimpleEventClass.EventType.TPLChanged, SimpleEventClass.EventType.AlarmOnBus2, SimpleEventClass.EventType.NeedPolling, SimpleEventClass.EventType.GotEvent, SimpleEventClass.EventType.TPLLoopOK, SimpleEventClass.EventType.TPLWriteDone
                    TPLGenericEvent(CType(aResult, TPLGenericEventClass))

                ' Other kinds are dropped.
                Case Else

            End Select

        Catch ex1 As Exception
            ' A failing cast or an exception thrown by an event handler ends here and is only
            ' logged at Detailed level.
            DebugString("EventsReport:::" & ex1.Message & vbCrLf, DebugLevelType.Detailed)

        End Try

    End Sub
    'this thread handles the events properly
    Private Sub onErrorTrt(ByVal err As errortrtClass)
        ' Rewraps the posted error as an ErrorTrt for AnError; if a handler throws, the error is
        ' only logged.
        Try
            DebugString("onErrorTrt::Caught onErrorTrt" & vbCrLf, DebugLevelType.Detailed)
            DebugString("onErrorTrt::Error: " & err.m_Description.ToString & err.m_Description.ToString & " Context " & err.m_DDSContext & vbCrLf, DebugLevelType.Detailed)
            RaiseEvent AnError(New ErrorTrt(err.m_Number, err.m_Description, err.m_DDSContext))
        Catch ex As Exception
            DebugString("onErrorTrt::Failed to throw exception: " & err.m_Description.ToString & " Context " & err.m_DDSContext & vbCrLf, DebugLevelType.Detailed)
        End Try

    End Sub

    Private Sub onDebugSent(ByVal anEvent As DebugSent)

        RaiseEvent DebugSent(anEvent.m_str)

    End Sub
    Private Sub onDC(ByVal anEvent As DCClass)

        RaiseEvent dc(anEvent.m_str)

    End Sub

    Private Sub onTPLLoopPosition(ByVal anEvent As TPLLoopPositionClass)

        RaiseEvent TPLLoopPosition(anEvent.m_Key, anEvent.m_position)

    End Sub
#Region "Debug   "

    Private Sub onUCDebugInfo(ByVal anEvent As UCDebugInfoClass)

        RaiseEvent UCDebugInfo(anEvent.m_Message, anEvent.m_NetID)

    End Sub

#End Region

    Private Sub onTPLErrorLoop(ByVal err As TPLErrorLoopclass)

        'raise an AnError Event
        RaiseEvent TPLErrorLoop(err.m_result, err.m_Key)

    End Sub

    ''' <summary>
    ''' Dispatches the TPLGenericEventClass kinds to their events, using the ClassEventToRaise held
    ''' in m_event.
    ''' </summary>
    Private Sub TPLGenericEvent(ByVal anEvent As TPLGenericEventClass)
        DebugString("TPLGenericEvent:: Entered " & vbCrLf, DebugLevelType.Functional)

        Select Case anEvent.EventValue
            Case SimpleEventClass.EventType.AlarmOnBus2
                RaiseEvent AlarmOnBus2(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)

            Case SimpleEventClass.EventType.GotEvent
                RaiseEvent GotEvent(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)

            Case SimpleEventClass.EventType.NeedPolling
                RaiseEvent NeedPolling(anEvent.m_event.CtrAddress, anEvent.m_event.data, anEvent.m_event.MsgLength)

            Case SimpleEventClass.EventType.TPLLoopOK
                RaiseEvent TPLLoopOK(anEvent.m_event.RaiseKey)


            Case SimpleEventClass.EventType.TPLWriteDone
                RaiseEvent TPLWriteDone(anEvent.m_event.Result, anEvent.m_event.MsgID)

            Case SimpleEventClass.EventType.TPLChanged
                ' Serializes the TPLChanged handlers run through this path.
                SyncLock TPLChangedObject
                    RaiseEvent TPLChanged(anEvent.m_event.RaiseKey, anEvent.m_event.data)
                End SyncLock

        End Select

        DebugString("TPLGenericEvent:: exited" & vbCrLf, DebugLevelType.Functional)
    End Sub

#End Region

#Region "   Misc routines       "

    ''' <summary>
    ''' Clamps values below -1 to 1 ms, since WaitOne accepts -1 but no other negative value.
    ''' Example: -250 becomes 1, 0 stays 0 and makes the next WaitOne return at once, and 200 waits
    ''' at most 200 ms.
    ''' </summary>
    Private Sub SetTimeout(ByVal newTimeout As Long, Optional ByVal FromWhere As String = "")

        If newTimeout < -1 Then newTimeout = 1
        millisecondsTimeout = newTimeout
    End Sub

    'find the minimum number of ms that will allow
    'us to launch  a query

    Private Sub ConditionalToSend(Optional ByVal InternalCall As Boolean = False)

        ' Wakes ToSend after new work is queued. In listen mode it first ends event mode and
        ' releases Notification's unlimited wait; it then sets ToSendMutex only when the line is
        ' idle, because a transaction in flight ends with Notification setting it anyway and the
        ' queued work is picked up on that next pass.
        On Error GoTo errors

        Dim myDebuglevel As DebugLevelType

        ' InternalCall only picks the level of the debug line below.
        If InternalCall Then
            myDebuglevel = DebugLevelType.Detailed

        Else
            myDebuglevel = DebugLevelType.Functional
        End If


        ' StopListenDLL, when connected, also resets lastQueryType to QueryNone, so the check
        ' below can wake ToSend in the same call.
        If (lastQueryType = QueryTypes.QueryListen) Then
            'We stop the listen loop
            'because we're going to do another read.
            StopListenDLL()

            'we set the notification mutex for Adjusting the sleep on listen
            NotificationMutex.Set()

        End If


        If lastQueryType = QueryTypes.QueryNone Then 'if we can't wait, just send it
            If Not ToSendMutex Is Nothing Then

                DebugString("ConditionalToSend::Release ToSendMutex" & vbCrLf, DebugLevelType.Detailed)
                SetToSendMutex("ConditionalToSend")


            Else
                DebugString("ToSendMutex not defined" & vbCrLf, DebugLevelType.Functional)
            End If

        Else
            DebugString("ToSendMutex not set because lastQueryType is:" & lastQueryType & vbCrLf, myDebuglevel)
        End If
        Return

errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet ConditionalToSend  m_NetID " & m_NetID)
    End Sub

    ''' <summary>
    ''' On the ToSend thread the error is posted as an errortrtClass and comes out as AnError in the
    ''' captured context; on any other thread errortrt is raised directly, so hosts see the two
    ''' events from different places.
    ''' </summary>
    Private Sub RaiseErrorEventByThread(ByVal number As String, ByVal Desc As String, ByVal Context As String)

        Dim mythread As Integer
        mythread = Thread.CurrentThread.ManagedThreadId

        Select Case mythread
            Case ToSendThreadID
                RaiseEventAsync(New errortrtClass(number, Desc, Context), ToSendasyncOp)
            Case Else
                RaiseEvent errortrt(number, Desc, Context)
        End Select

    End Sub

    ''' <summary>
    ''' On the ToSend thread the message is queued for SendEvents, with the network id in
    ''' CtrAddress; elsewhere UCDebugInfo is raised at once.
    ''' </summary>
    Private Sub RaiseDebugInfoEvent(ByVal msg As String, ByVal NetID As Integer)

        Dim mythread As Integer
        mythread = Thread.CurrentThread.ManagedThreadId

        Select Case mythread
            Case ToSendThreadID
                AddEventToCollection(ClassEventToRaise.RaiseTypes.UCDebugInfo, 0, msg, NetID)

            Case Else
                RaiseEvent UCDebugInfo(msg, NetID)
        End Select

    End Sub

    'Main Loop to send and receive data from controllers
    Private Sub ToSend()

        ' Body of myThread. Each pass handles at most one transaction: sync queries and their
        ' retries go out whatever ShouldPause and Delay say, a WriteOnce write may first give way
        ' to a poll, and a loop is polled only once Delay, or RetryDelay, has passed since the
        ' last loop answer. A sent transaction is finished by Notification on this same thread
        ' before the next pass starts.
        Dim waitNextQuery As Double
        Dim ex As Exception


        Dim tempDelay As Integer
        Dim workerThreads As Integer
        Dim r As Long
        Dim completioPortThreads As Integer

        On Error GoTo errors '

        ' Recorded first so RaiseErrorEventByThread and RaiseDebugInfoEvent recognize this thread.
        ToSendThreadID = Thread.CurrentThread.ManagedThreadId
        allThreadsAreFree = False
        DebugString("ToSend:: Entered, for Network: " & m_NetID & " On ThreadID " & ToSendThreadID & vbCrLf, DebugLevelType.Functional)
        ' The first wait has no limit: it ends when a connect method or a queued request signals
        ' ToSendMutex.
        SetTimeout(-1, "")

        While Not CloseThreads

            If LoopCounter < 20 Then LoopCounter = LoopCounter + 1
            DebugString("WriteOnceBug.counter " & WriteOnceBuff.Count & " colSyncToSend.Count:" & colSyncToSend.Count & "  ColEventsToRaise.Count : " & ColEventsToRaise.Count & " ReadOnceBuff " & ReadOnceBuff.Count & vbCrLf, DebugLevelType.Detailed)

            ' Only a warning in the debug output when the pool has fewer than 5 free worker
            ' threads.
            ThreadPool.GetAvailableThreads(workerThreads, completioPortThreads)
            If workerThreads < 5 Then
                DebugString(vbCrLf & " ********WARNING: workerThreads:" & workerThreads & vbCrLf, DebugLevelType.Functional)
            End If

            DebugString("ToSend:: Waiting for signaling of mutex for " & millisecondsTimeout & " milliseconds...." & vbCrLf, DebugLevelType.Detailed)
            DebugString("ToSend ThreadID is " & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
            ' A signal and a timeout both lead to a full pass, so the return value is not needed.
            ToSendMutex.WaitOne(millisecondsTimeout, False)
            ' Back to no limit, so the next wait stays unlimited unless this pass arms a timeout
            ' on the nodata path or after a refused request.
            SetTimeout(-1, "ToSend")
            DebugString("ToSend:: Finished Waiting for mutex...." & vbCrLf, DebugLevelType.Detailed)
            ToSendNumber = ToSendNumber + 1

            tempDelay = Delay

            ' Reset here, before the work, so that the SetToSendMutex done by Notification at the
            ' end of this pass stays set and the next WaitOne returns at once.
            ToSendMutex.Reset()

            ' A loop that failed and waits for its retry is paced by RetryDelay instead of Delay.
            If cl.Count > 0 Then
                If cl.Item(currentIndex).ToRetry = True Then
                    tempDelay = RetryDelay
                End If
            End If

            ' Reconnect attempts run on this thread; ToSendReconnect returns early until its wait
            ' since LastErrorDate has passed.
            If (ShouldReconnect And Not TryingToTerminate And Not m_bRemoveAllLoopCalled) Then
                DebugString("Calling ToSendReconnect on thread:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                ToSendReconnect()
                If (m_TriedToConnect = False) Then
                    m_TriedToConnect = True
                End If
            End If

            ' Example: Delay 50 and EllapsedMs 30 give 20, so this pass does not poll and the
            ' nodata path wakes ToSend again in 20 ms; after 48 ms the value is 2 and the poll
            ' goes out.
            waitNextQuery = tempDelay - EllapsedMs()


            ' -1 marks that nothing was sent; checkResult ignores it.
            r = -1
            ' Within 3 ms of the due time counts as due.
            ShouldPollNow = (waitNextQuery <= 3) And (cl.Count > 0) And Not ShouldPause
            DebugString("ShouldPollNow " & ShouldPollNow & vbCrLf, DebugLevelType.Detailed)


            ' lastQueryType still names the failed sync query, because Notification keeps it while
            ' ToRetry is set.
            If lastSyncSent.ToRetry Then
                DebugString("lastSyncSent.ToRetry=true" & vbCrLf, DebugLevelType.Detailed)
                Select Case lastQueryType
                    Case QueryTypes.QueryRead
                        r = ReadData(lastSyncSent.Params, ToSendThreadID)

                    Case QueryTypes.Querywrite

                        r = WriteData(lastSyncSent.writeParams, ToSendThreadID)

                End Select
            Else

                ' Sync queries come before everything else except their own retry.
                If colSyncToSend.Count > 0 Then
                    DebugString("colSyncToSend.Count > 0 ,ThreadID :" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                    ' The query leaves the queue at once; from here on lastSyncSent alone tracks
                    ' it, retries included.
                    lastSyncSent = colSyncToSend.Item(1)

                    colSyncToSend.Remove(1)
                    lastQueryType = lastSyncSent.qType

                    Select Case lastQueryType
                        Case QueryTypes.QueryRead

                            r = ReadData(lastSyncSent.Params, ToSendThreadID)


                        Case QueryTypes.Querywrite

                            DebugString("Writing sync" & vbCrLf, DebugLevelType.Functional)
                            r = WriteData(lastSyncSent.writeParams, ToSendThreadID)

                    End Select
                ElseIf (WriteOnceBuff.Count > 0) Then

                    ' The poll runs first while fewer than MaxPollingMsgCounter polls were made
                    ' since the last write, so loop values keep coming while writes are queued;
                    ' with no loops, a pause or a listen request, the write goes out now.
                    DebugString("WriteOnceBuff.Count, ThreadID: " & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)

                    'writeonce is not immediately sent because we
                    'need to read values from the controllers
                    If cl.Count > 0 And Not ShouldPause And PollingMsgCounter < MaxPollingMsgCounter And Not (ShouldListen) Then
                        ' Jumps past the Delay check, so this poll goes out even before Delay has
                        ' passed.
                        GoTo pollNow
                    Else
                        lastCommand = QueryTypes.QueryWriteAsync
                        lastQueryType = QueryTypes.QueryWriteAsync
                        ' The head is sent but stays in WriteOnceBuff; Notification removes it.
                        r = WriteData(getNextWriteBuff, ToSendThreadID)

                        ' The next write waits for MaxPollingMsgCounter polls again.
                        PollingMsgCounter = 0

                    End If

                ElseIf ShouldListen Then

                    DebugString("ShouldListen, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                    ' Returns -1 when not connected, having already marked the line idle and woken
                    ' this thread.
                    r = StartListenDLL()

                ElseIf ShouldPollNow Then
pollNow:
                    DebugString("Entered ShouldPollNow, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                    PollingMsgCounter = PollingMsgCounter + 1
                    'this definitely has to be between 0 and 255
                    If (PollingMsgCounter = 251) Then
                        PollingMsgCounter = 1
                    End If

                    lastCommand = QueryTypes.QueryLoop
                    lastQueryType = QueryTypes.QueryLoop
                    ' A loop whose loop data rules out communication is passed over, and the next
                    ' pass comes 200 ms later through the nodata path.
                    If cl.loopData(cl.Item(currentIndex).Key).ShouldTryCommunication Then

                        ' ReadData polls, or writes paramData when the loop's function is 16.
                        r = ReadData(cl.Item(currentIndex), ToSendThreadID)

                    Else
                        DebugString("No communicating with this controller, because its in COM Error, ThreadID:" & ToSendThreadID & vbCrLf, DebugLevelType.Detailed)
                        IncrementCurrentIndex()
                        waitNextQuery = 200
                        GoTo nodata
                    End If

                Else
                    ' Nothing to send on this pass.
                    GoTo nodata
                End If


            End If

            GoTo checkResult

' Nothing was sent: the line goes idle, and a timed wake is armed only when loops can be polled.
' The error handler resumes at the second label, so a pass that fails also ends idle here.
nodata:

NoToSendMutexSet:

            lastQueryType = QueryTypes.QueryNone


            DebugString("lastqueryType is set to QueryNone" & vbCrLf, DebugLevelType.Detailed)

            ' Paused or without loops, no timeout is armed and the next pass waits for a signal.
            If Not ShouldPause And cl.Count > 0 Then
                SetTimeout(waitNextQuery)
                DebugString("Trying Wake up call in Ellapsed Time: " & waitNextQuery & vbCrLf, DebugLevelType.Detailed)
            Else
                DebugString("ShouldPause:" & ShouldPause & " cl.Count:" & cl.Count & vbCrLf, DebugLevelType.Detailed)
            End If

checkResult:

            ' r 0 means the request went out or was simulated; Notification then blocks this
            ' thread until the answer, a timeout or a simulated signal, and sets ToSendMutex.
            If r = 0 Then 'command successfully sent
                DebugString("ToSend:: Calling Notification" & vbCrLf, DebugLevelType.Detailed)
                Notification()
            ElseIf r <> -1 Then

                DebugString("ToSend:: Error r=" & r & vbCrLf, DebugLevelType.Detailed)
                ' Any other result is a refusal by the driver; the next pass comes after 200 ms.
                SetTimeout(200)

            End If

        End While

        ex = Nothing
        ToSendNumber = ToSendNumber - 1
        DebugString("ToSend thread ID " & ToSendThreadID & " has ended" & vbCrLf, DebugLevelType.Functional)

        ' Nothing here tells SendEvents that this thread has ended, so whichever of the two ends
        ' second sets allThreadsAreFree.
        ToSendMutex = Nothing

        If bSendEventEnded = True Then
            DebugString("ToSend:: allThreadsAreFree = True" & vbCrLf, DebugLevelType.Functional)
            allThreadsAreFree = True
        End If
        ex = New Exception()

        ' Ends ToSendasyncOp: ToSendCompleted runs in the captured context, and no further Post on
        ' the operation is possible after this.
        CompletionMethod(ex, TaskCanceled(ToSendasyncOp.UserSuppliedState), ToSendasyncOp, onToSendCompletedDelegate)

        Return

errors:

        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet ToSend - m_NetID " & m_NetID), ToSendasyncOp)

        ' Execution continues at NoToSendMutexSet, so an error ends the pass with the line idle
        ' and the loop keeps running.
        Resume NoToSendMutexSet
    End Sub

    ''' <summary>
    ''' A positive value arms a single shot after that many ms; zero or less disables the timer.
    ''' </summary>
    Private Sub SetToSendTimer(ByVal Ellapsedtime As Integer)

        If (Ellapsedtime > 0) Then

            ToSendTimer.Interval = Ellapsedtime
            ToSendTimer.AutoReset = False
            ToSendTimer.Enabled = True

        Else
            ToSendTimer.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Always False, so the completion posted by ToSend never reports cancellation.
    ''' </summary>
    Private Function TaskCanceled(ByVal taskId As Object) As Boolean

        Return False

    End Function
    ''' <summary>
    ''' PostOperationCompleted delivers CompletionDelegate with these arguments in the operation's
    ''' context and ends the operation.
    ''' </summary>
    Private Sub CompletionMethod(ByVal exc As Exception, _
        ByVal canceled As Boolean, _
        ByVal asyncOp As AsyncOperation, _
        ByVal CompletionDelegate As SendOrPostCallback)

        Dim e As AsyncCompletedEventArgs = New AsyncCompletedEventArgs( _
            exc, canceled, asyncOp.UserSuppliedState)


        asyncOp.PostOperationCompleted(CompletionDelegate, e)

    End Sub

    ''' <summary>
    ''' Milliseconds since the last loop answer: whole seconds between LastPollingDate and Now,
    ''' times 1000, plus the change of the millisecond field. Example: an answer at :05 with field
    ''' 900 and now :06 with field 100 give 1000 + (100 - 900) = 200.
    ''' </summary>
    Private Function EllapsedMs() As Double

        Dim lpSystemTime As ModuleModBus.SYSTEMTIME

        On Error GoTo errors

        ModuleModBus.GetSystemTime(lpSystemTime)
        Dim c As Date
        c = Now

        ' CStr drops fractions of a second, so DateDiff counts whole-second boundaries and the
        ' millisecond fields make up the rest.
        Return (Math.Abs(DateDiff("s", CStr(LastPollingDate), CStr(c)) * 1000) + (lpSystemTime.wMilliseconds - LastPollingDateMs))

errors:
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet EllapsedMs - m_NetID " & m_NetID), ToSendasyncOp)

    End Function

    ''' <summary>
    ''' Response handling, called by ToSend after each transaction that went out or was simulated.
    ''' It waits for the driver's answer (at most myTimeout ms, without limit while listening), takes
    ''' it with MODBUSResponse and handles it by the kind of transaction. Its events are queued on
    ''' ColEventsToRaise for SendEvents. It then leaves the line idle and wakes ToSend for the next
    ''' pass; only a sync query still to retry keeps lastQueryType, on which ToSend's retry selects.
    ''' A simulated transaction (no connection) counts as answered with result 0 and no data; for a
    ''' loop it is only passed over, since ToSendReconnect reports the loops while disconnected.
    ''' </summary>
    Private Sub Notification()

        Dim queryType As QueryTypes
        Dim wasSimulated As Boolean
        Dim result As Integer
        Dim answerMsg As ModuleModBus.ModbusMsg
        Dim data() As Short = Nothing
        Dim changed As Boolean
        Dim clb As ClassLoopBuff
        Dim objLoopData As ClassLoopData
        Dim cwob As ClassWriteOnceBuff
        Dim lpSystemTime As ModuleModBus.SYSTEMTIME
        Dim Localindex As Integer

        On Error GoTo errors

        queryType = lastQueryType
        If queryType = QueryTypes.QueryListen Then
            ' Events come whenever a device sends one, so no timeout applies; the wait is released
            ' by an answer, by ConditionalToSend, by the keep-alive restart or by termination.
            NotificationMutex.WaitOne()
        Else
            ' On a timeout the wait simply ends; TakeAnswer is called anyway and its result
            ' decides the outcome.
            NotificationMutex.WaitOne(myTimeout, False)
        End If
        ' Manual-reset: without this the set state would satisfy the next wait at once.
        NotificationMutex.Reset()
        DebugString("Notification:: answer for " & queryType & vbCrLf, DebugLevelType.Detailed)

        ' Read and cleared first, so the next transaction starts as a real one.
        wasSimulated = Simulated
        Simulated = False
        If wasSimulated Then
            result = 0
            data = New Short() {}
        Else
            result = TakeAnswer(answerMsg, data)
        End If

        Select Case queryType
            Case QueryTypes.QueryLoop
                ' currentIndex still points at the loop ToSend polled.
                clb = cl.Item(currentIndex)
                objLoopData = cl.loopData(clb.Key)
                ' A loop marked for deletion gets no events; its answer is dropped.
                If wasSimulated Or clb.ToDelete Then
                    IncrementCurrentIndex()
                ElseIf result = 0 Then
                    If objLoopData.isErrorRaised Then
                        AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLLoopOK, 0, clb.Key)
                    End If
                    objLoopData.NoError()
                    objLoopData.ToRetry = False
                    clb.ToRetry = False
                    clb.NbrRetry = 0
                    If data.Length = 0 Then
                        clb.IncrementEmptyMessageCounter()
                    Else
                        clb.ResetEmptyMessageCounter()
                    End If
                    ' AndAlso keeps an empty answer from counting as a change, so the stored
                    ' registers stay as they were.
                    changed = data.Length > 0 AndAlso compareData(cl.data(clb.Key), data)
                    If changed Then cl.data(clb.Key) = data
                    ' GetLoopPosition reads the index already moved on. The position goes just before
                    ' the data, so a key polled by several requests tells which one changed.
                    IncrementCurrentIndex()
                    If changed Then
                        AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLLoopPosition, GetLoopPosition(clb.Key), clb.Key)
                        AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLChanged, 0, clb.Key, , , , , data)
                    End If
                Else
                    objLoopData.NewError()
                    clb.NbrRetry = clb.NbrRetry + 1
                    If objLoopData.ErrorToRaise Then
                        objLoopData.ErrorRaised()
                        AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLErrorLoop, result, clb.Key)
                    End If
                    If objLoopData.MaxRetryReached Then
                        ' This round of retries is over; the loop comes again in its turn.
                        objLoopData.ToRetry = False
                        clb.ToRetry = False
                        IncrementCurrentIndex()
                    Else
                        ' Polled again on the next pass, after RetryDelay.
                        objLoopData.ToRetry = True
                        clb.ToRetry = True
                    End If
                End If
                ' Set after every loop answer, good or bad, so Delay and RetryDelay count from it.
                LastPollingDate = Now
                ModuleModBus.GetSystemTime(lpSystemTime)
                LastPollingDateMs = lpSystemTime.wMilliseconds

                ' Loops marked ToDelete (RemoveLoop, RemoveALLLoop, five empty answers) leave cl here.
                For Localindex = cl.Count To 1 Step -1
                    If cl.Item(Localindex).ToDelete Then
                        cl.Remove(Localindex)
                        ' Keeps currentIndex on the same loop. Example: five loops, currentIndex 4
                        ' and loop 2 removed: currentIndex becomes 3, which is the former fourth
                        ' loop.
                        If Localindex < currentIndex Then currentIndex = currentIndex - 1
                    End If
                Next
                ' Wraps to the first loop when the loops at the end were removed.
                If currentIndex > cl.Count Then currentIndex = 1

            Case QueryTypes.QueryRead, QueryTypes.Querywrite
                If result = 0 Then
                    lastSyncSent.ToRetry = False
                    ' AnswerData first: the waiting ReadSync or WriteSync reads it once Result is set.
                    lastSyncSent.AnswerData = data
                    lastSyncSent.Result = 0
                Else
                    ' Sync queries and WriteOnce writes get maxRetry tries in all, as loops do.
                    lastSyncSent.nbRetry = lastSyncSent.nbRetry + 1
                    ' Example with maxRetry 3: failures on tries 1 and 2 set nbRetry to 1 and 2
                    ' and keep ToRetry; the third gives 3, ToRetry becomes False and Result takes
                    ' the error, which releases the waiting caller.
                    lastSyncSent.ToRetry = lastSyncSent.nbRetry < maxRetry
                    If Not lastSyncSent.ToRetry Then lastSyncSent.Result = result
                End If

            Case QueryTypes.QueryWriteAsync
                cwob = WriteOnceBuff.Item(1)
                ' Example with maxRetry 3: failures move nbRetry to 1, then 2; on the third
                ' failure 2 + 1 >= 3 ends the write with that error.
                If result = 0 Or cwob.nbRetry + 1 >= maxRetry Then
                    WriteOnceBuff.Remove(1)
                    AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLWriteDone, result, "", , , , , , cwob.ID)
                Else
                    ' Stays first in WriteOnceBuff and goes out again.
                    cwob.nbRetry = cwob.nbRetry + 1
                End If

            Case QueryTypes.QueryListen
                ' The driver gives the event kind in CmdId, as the number of the event to raise:
                ' NeedPolling, GotEvent or AlarmOnBus2. Other kinds are dropped.
                Do While result = 0
                    ' Each event received counts as activity for the keep-alive check.
                    ListenEventReceivedDate = Now
                    Select Case answerMsg.CmdId
                        Case ClassEventToRaise.RaiseTypes.NeedPolling, ClassEventToRaise.RaiseTypes.GotEvent, ClassEventToRaise.RaiseTypes.AlarmOnBus2
                            AddEventToCollection(answerMsg.CmdId, 0, "", answerMsg.SlaveId, , , , data)
                    End Select
                    ' Takes every answer the driver holds, until it reports none with a non-zero
                    ' result.
                    result = TakeAnswer(answerMsg, data)
                Loop
        End Select

finish:
        ' Keeps lastQueryType for a sync query still to retry, so ToSend's retry branch knows
        ' whether to read or write.
        If Not (lastSyncSent.ToRetry And (queryType = QueryTypes.QueryRead Or queryType = QueryTypes.Querywrite)) Then
            lastQueryType = QueryTypes.QueryNone
        End If
        ' Starts ToSend's next pass at once, whatever happened to this answer.
        SetToSendMutex("Notification")
        Return

errors:
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet Notification - m_NetID " & m_NetID), ToSendasyncOp)
        ' An error still ends in the normal exit, so the line is released and ToSend is woken.
        Resume finish
    End Sub

    ''' <summary>
    ''' One answer from the driver: its result, with answerMsg and data holding the message and the
    ''' registers given (none unless the result is 0).
    ''' </summary>
    Private Function TakeAnswer(ByRef answerMsg As ModuleModBus.ModbusMsg, ByRef data() As Short) As Integer
        ' 221 registers is the largest answer taken.
        Dim answer(220) As Short
        Dim answerLength As Short

        answerLength = answer.Length
        TakeAnswer = MODBUSResponse(IdConnect, answerMsg, answer(0), answerLength)
        ' After a failed take nothing is kept: ReDim Preserve to upper bound -1 leaves an empty
        ' array. Example: result 0 with answerLength 10 after the call keeps answer(0) to
        ' answer(9).
        If TakeAnswer <> 0 Then answerLength = 0
        ReDim Preserve answer(answerLength - 1)
        data = answer
    End Function

#Region "Reconnection   "

    ''' <summary>
    ''' Paces and runs a reconnect; called by ToSend while ShouldReconnect is set and by WriteData
    ''' for a write flagged Reconnect, and does nothing when options.woReconnect is set. The first
    ''' attempt of an outage waits options.WaitFirstPing seconds after LastErrorDate, later ones
    ''' options.WaitNextPing seconds give or take one; an attempt resets LastErrorDate, may raise
    ''' TPLErrorLoop for the loops and calls myConnect.
    ''' </summary>
    Private Sub ToSendReconnect()

        Dim waitNextPing As Short
        Dim tempvalue As Integer
        Dim ErrorLoop() As Integer
        Dim Localindex As Integer


        On Error GoTo errors

        'first time we try to connect to the tibbo,
        'we do not do any query LastErrorDate is the laste time we tried to send a query
        If options.woReconnect Then Return

        If LastErrorDate = Nothing Then
            LastErrorDate = Now
        End If

        DebugString("ToSendReconnect" & vbCrLf, DebugLevelType.Detailed)

        'how many ms before the next query
        If FirstErrorDate = Nothing Then
            ' Example: WaitFirstPing 5 and 2 s since LastErrorDate: waitNextPing becomes 3000 and
            ' the attempt is put off. The connect methods put LastErrorDate 5 s back, so their
            ' first attempt goes ahead at once.
            If Math.Abs(DateDiff("s", Now, LastErrorDate)) < options.WaitFirstPing Then
                waitNextPing = (options.WaitFirstPing - Math.Abs(DateDiff("s", LastErrorDate, Now))) * 1000

                DebugString("Haven't yet WaitFirstPing (  " & options.WaitFirstPing & ") " & vbCrLf & " Reached Waiting for ( " & waitNextPing & ") for next ToSend " & vbCrLf, DebugLevelType.Detailed)

                Return
            Else
                LastErrorDate = Now
            End If
        Else

            ' Rnd is in [0, 1), so 1 - 2 * Rnd is in (-1, 1] and rounds to -1, 0 or 1. Example:
            ' WaitNextPing 20 with -1 allows the attempt after 19 s.
            tempvalue = CType(1.0! - (2.0! * Rnd()), Integer)

            If Math.Abs(DateDiff("s", Now, LastErrorDate)) < (options.WaitNextPing + tempvalue) Then


                ' waitNextPing is a Short, so a remaining time of 32768 ms or more overflows here
                ' and goes to the error handler; the value is only logged.
                waitNextPing = CType((options.WaitNextPing - Math.Abs(DateDiff("s", Now, LastErrorDate))) * 1000, Short)
                DebugString("Haven't yet reached WaitPing (  " & options.WaitNextPing & ") " & vbCrLf & " Reached Waiting for ( " & waitNextPing & ") for next ToSend , margin: " & tempvalue & vbCrLf, DebugLevelType.Detailed)

                Return
            Else
                LastErrorDate = Now
            End If
        End If

        If isTCP Then


            TCPReconnectCount = TCPReconnectCount + 1
            If TCPReconnectCount > 30000 Then
                TCPReconnectCount = 0
            End If

        End If

        'These two lines cancel the possibility to enter into this function
        'until this function is finished
        If FirstErrorDate = Nothing Then FirstErrorDate = Now
        ' Example with m_minSecondError 30: the first attempt that finds FirstErrorDate 30 s or
        ' more in the past raises TPLErrorLoop with &H107 for each loop whose key does not start
        ' with "IO" and has no error raised yet; ComErrorAlreadyRaised keeps this to once per
        ' outage.
        If DateDiff("s", FirstErrorDate, Now) >= m_minSecondError And Not ComErrorAlreadyRaised Then
            ComErrorAlreadyRaised = True
            ReDim ErrorLoop(1)

            For Localindex = 1 To cl.Count
                If Not (Strings.Left(cl.Item(Localindex).Key, 2) = "IO") And Not cl.loopData(cl.Item(Localindex).Key).isErrorRaised Then

                    cl.loopData(cl.Item(Localindex).Key).ErrorRaised()
                    AddEventToCollection(ClassEventToRaise.RaiseTypes.TPLErrorLoop, &H107, cl.Item(Localindex).Key)
                End If

            Next Localindex
        End If
        DebugString("Trying to reconnect" & vbCrLf, DebugLevelType.Functional)

        ' myConnect opens the transport, updates ShouldReconnect and clears the outage state on
        ' success.
        ConnectionStatus = myConnect()

        ' IdConnect 0 means the connect failed.
        If IdConnect = 0 Then

            If ErrorState = stNone Then ErrorState = stLow

        Else
            ErrorState = stNone
            ErrorCount = 0

        End If


        Return

errors:

        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet ToSendReconnect - m_NetID " & m_NetID), ToSendasyncOp)

    End Sub

#End Region

    ''' <summary>
    ''' Builds one ClassEventToRaise and appends it to ColEventsToRaise. Called from the ToSend
    ''' thread and from public methods, it takes the same lock SendEvents takes to remove events, so
    ''' adding here and removing there do not overlap.
    ''' </summary>
    Private Sub AddEventToCollection(ByVal EventType As ClassEventToRaise.RaiseTypes, ByVal Result As Long, ByVal Key As String, Optional ByVal CtrAddress As Long = 0, Optional ByVal ErrorNumber As String = "", Optional ByVal ErrorDesc As String = "", Optional ByVal Location As String = "", Optional ByVal data() As Short = Nothing, Optional ByVal MsgID As String = "")

        Dim [raiseevent] As New ClassEventToRaise

        [raiseevent].Result = Result
        [raiseevent].RaiseKey = Key
        [raiseevent].EventType = EventType
        [raiseevent].ErrorNumber = ErrorNumber
        [raiseevent].Location = Location
        [raiseevent].CtrAddress = CtrAddress
        [raiseevent].MsgID = MsgID
        ' MsgLength is the element count of a 0-based array: UBound 9 gives 10, and an empty array
        ' gives 0.
        If Not data Is Nothing Then
            [raiseevent].data = data
            [raiseevent].MsgLength = UBound(data) + 1
        End If

        Monitor.Enter(ColEventsToRaise)
        ColEventsToRaise.Add([raiseevent])
        Monitor.Exit(ColEventsToRaise)



    End Sub

    ''' <summary>
    ''' Moves currentIndex to the next loop, wrapping from the last to 1. For a key whose loop data
    ''' is marked ToRetry it stops only on an entry that is itself marked ToRetry, so the other
    ''' entries of that key are passed over; with a single loop the index stays put.
    ''' </summary>
    Private Sub IncrementCurrentIndex()

        On Error GoTo errors

        'no need to increment if only one loop
        If cl.Count = 1 Then Exit Sub

        ' Example: three loops and currentIndex 3: the index wraps to 1.
        Do
            currentIndex = currentIndex + 1
            If currentIndex = cl.Count + 1 Then currentIndex = 1

            If cl.loopData(cl.Item(currentIndex).Key).ToRetry = True Then
                If cl.Item(currentIndex).ToRetry = True Then Exit Do
            Else
                Exit Do
            End If
        Loop

        Return
errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet IncrementCurrentIndex - m_NetID " & m_NetID)
    End Sub

    ''' <summary>
    ''' True at the first index of data1 whose value differs in data2, False when all of data1
    ''' matches. Example: {1, 2, 3} against {1, 5, 3} gives True at index 1.
    ''' </summary>
    Private Function compareData(ByVal data1() As Short, ByVal data2() As Short) As Boolean

        On Error GoTo errors

        Dim loca As Long

        For loca = LBound(data1) To UBound(data1)
            If data1(loca) <> data2(loca) Then
                Return True
            End If
        Next

        Return False

errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet compareData - m_NetID " & m_NetID)
    End Function

#End Region

#Region "  Modbus Interface       "


    ''' <summary>
    ''' Queues a write with no caller waiting; Notification queues TPLWriteDone with MsgDdscomID
    ''' when it ends. The data is copied element by element into a new array, so the caller's array
    ''' can change afterwards, and a MsgDdscomID already queued makes the Add fail with errortrt.
    ''' </summary>
    Public Sub WriteOnce(ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Integer, ByVal Length As Integer, ByRef Data() As Short, ByVal MsgDdscomID As String, ByVal AtBaudRate As Integer, ByVal Immediately As Boolean)

        Dim AddrData As Long

        Dim writeobj As ClassLoopBuff

        Dim ObjWriteOnce As ClassWriteOnceBuff

        Dim ArrayData() As Short

        On Error GoTo errors

        writeobj = New ClassLoopBuff

        AtBaudRate = 0

        writeobj.CtlAddr = CtlAddr
        writeobj.ModBusFunction = ModBusFunction
        writeobj.TPLCmd = TPLCmd
        writeobj.Length = Length


        ObjWriteOnce = New ClassWriteOnceBuff
        ObjWriteOnce.Params = writeobj
        ' ReDim with upper bound Length: Length 4 gives indexes 0 to 4. A Data longer than that
        ' raises an index error, reported through errortrt.
        ReDim ArrayData(Length)


        For AddrData = LBound(Data) To UBound(Data)
            ArrayData(AddrData) = Data(AddrData)
        Next

        ObjWriteOnce.data = ArrayData
        ObjWriteOnce.ID = MsgDdscomID
        ObjWriteOnce.AtBaudRate = AtBaudRate

        ' Inserted just after the head, which may already be in flight. Example: a queue A, B, C
        ' and an Immediately write D give A, D, B, C; with fewer than two queued, D is appended.
        If (Immediately = True) And (WriteOnceBuff.Count >= 2) Then
            WriteOnceBuff.Add(ObjWriteOnce, MsgDdscomID, 2)
        Else
            WriteOnceBuff.Add(ObjWriteOnce, MsgDdscomID)
        End If

        ConditionalToSend(False)

        Return
errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet WriteOnce - m_NetID " & m_NetID)
    End Sub

    ''' <summary>
    ''' Queues a write ahead of polling and blocks the caller until Notification sets Result: 0, or
    ''' the driver's error after maxRetry tries. After 25 times myTimeout without an answer it
    ''' returns -1, and AnswerData gets the registers of the answer.
    ''' </summary>
    Public Function WriteSync(ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Short, ByVal Length As Short, ByRef Data() As Short, ByVal MsgID As String, ByRef AnswerData() As Short, Optional ByVal AtBaudRate As Integer = 0, Optional ByVal Reconnect As Boolean = False, Optional ByVal strTaskId As String = "") As Short

        Dim AddrData As Long
        Dim StartDate As Date
        Dim writeobj As ClassLoopBuff

        Dim ObjWriteOnce As ClassWriteOnceBuff
        Dim ArrayData() As Short
        Dim WriteSy As ClassSynchronQuery

        On Error GoTo errors

        writeobj = New ClassLoopBuff

        writeobj.CtlAddr = CtlAddr
        writeobj.ModBusFunction = ModBusFunction
        writeobj.TPLCmd = TPLCmd
        writeobj.Length = Length
        DebugString(Now & " Entered Write Sync " & vbCrLf, DebugLevelType.Functional)
        ObjWriteOnce = New ClassWriteOnceBuff
        ObjWriteOnce.Params = writeobj
        ReDim ArrayData(Length)


        For AddrData = LBound(Data) To UBound(Data)
            ArrayData(AddrData) = Data(AddrData)
        Next

        ObjWriteOnce.data = ArrayData
        ObjWriteOnce.ID = MsgID
        ObjWriteOnce.AtBaudRate = AtBaudRate
        ObjWriteOnce.Reconnect = Reconnect

        WriteSy = New ClassSynchronQuery

        WriteSy.writeParams = ObjWriteOnce
        WriteSy.Result = -1
        WriteSy.nbRetry = 0
        WriteSy.qType = QueryTypes.Querywrite
        ' A MsgID already in colSyncToSend makes this Add fail, and the call reports errortrt.
        colSyncToSend.Add(WriteSy, MsgID)
        If strTaskId = "" Then
            strTaskId = GenerateGUID()

        End If
        ConditionalToSend(False)
        StartDate = Now
        ' Result starts at -1 and only Notification on the ToSend thread changes it.
        While WriteSy.Result = -1
            ' Pumps messages so that, when the caller is the control's thread, WndProc can still
            ' receive the driver's answer message and release Notification.
            Application.DoEvents()
            ' Example: myTimeout 1000 ms gives a 25 s limit; DateDiff counts whole seconds, so the
            ' loop ends in the 26th second.
            If Math.Abs(DateDiff("s", StartDate, Now)) > (25 * (myTimeout / 1000)) Then
                DebugString(Now & " Write Sync exit abnormally on Timeout " & (25 * (myTimeout / 1000)) & vbCrLf, DebugLevelType.Functional)
                Exit While
            End If
        End While
        DebugString(Now & " Write Sync exited normally" & vbCrLf, DebugLevelType.Functional)
        ' Filled by Notification only on success.
        AnswerData = WriteSy.AnswerData
        WriteSync = WriteSy.Result

        Return WriteSync

errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet WriteSync - m_NetID " & m_NetID)
        Return WriteSync
    End Function

    ''' <summary>
    ''' Same handshake as WriteSync for a read: the query joins colSyncToSend and the caller waits,
    ''' pumping messages every 10 ms, until Result leaves -1 or 25 times myTimeout has passed.
    ''' </summary>
    Public Function ReadSync(ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Short, ByVal Length As Short, ByVal MsgID As String, ByRef AnswerData() As Short, Optional ByVal Reconnect As Boolean = False, Optional ByVal strTaskId As String = "") As Short

        Dim StartDate As Date
        Dim ReadClass As ClassLoopBuff
        Dim SynchSent As ClassSynchronQuery
        On Error GoTo errors

        ReadClass = New ClassLoopBuff

        DebugString(Now & " ReadSync Entered: CtrlAdd:" & CtlAddr - 1 & " TPLCmd:" & TPLCmd & vbCrLf, DebugLevelType.Functional)

        ReadClass.CtlAddr = CtlAddr
        ReadClass.ModBusFunction = ModBusFunction
        ReadClass.TPLCmd = TPLCmd
        ReadClass.Length = Length
        SynchSent = New ClassSynchronQuery
        SynchSent.Params = ReadClass
        SynchSent.nbRetry = 0
        SynchSent.Result = -1
        SynchSent.qType = QueryTypes.QueryRead
        SynchSent.Reconnect = Reconnect

        colSyncToSend.Add(SynchSent, MsgID)

        ConditionalToSend(False)
        StartDate = Now
        While (SynchSent.Result = -1)
            System.Threading.Thread.Sleep(10)

            Application.DoEvents()
            If Math.Abs(DateDiff("s", StartDate, Now)) > (25 * (myTimeout / 1000)) Then

                DebugString("UCModbusNet.ReadSync Exit timeout*25", DebugLevelType.Detailed)
                Exit While
            End If
        End While
        ' On a timeout Result is still -1 and AnswerData is whatever the query holds.
        AnswerData = SynchSent.AnswerData
        ReadSync = SynchSent.Result

        DebugString(Now & " ReadSync exited " & vbCrLf, DebugLevelType.Functional)
        Return ReadSync
errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet ReadSync - m_NetID " & m_NetID)
        Return ReadSync
    End Function


    ''' <summary>
    ''' Drops a message whose level is above m_DebugLevel, then writes it with a timestamp,
    ''' IdConnect and m_NetID through OutputDebugString.
    ''' </summary>
    Private Sub DebugString(ByVal msg As String, Optional ByVal Level As DebugLevelType = DebugLevelType.Detailed)

        If Level > m_DebugLevel Then
            Exit Sub
        End If

        OutputDebugString(Format(Now, "yyyy-MM-dd hh-mm-ss") & ":  " & "Syrotec.Net:  " & "ConnectionID " & IdConnect & " NetID" & m_NetID & ":  " & msg)
    End Sub

    ''' <summary>
    ''' Adds a polling loop with the current maxRetry and m_minSecondError, clears
    ''' m_bRemoveAllLoopCalled so reconnects resume, ends listen mode and wakes ToSend; the loop is
    ''' then polled in its turn once Delay has passed.
    ''' </summary>
    Public Sub AddLoop(ByVal Key As String, ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, ByVal TPLCmd As Short, ByVal Length As Short, ByRef paramData() As Short, Optional ByVal ReadMemoryOnly As Boolean = False, Optional ByVal InComError As Boolean = False, Optional ByVal strTaskId As String = "")

        On Error GoTo errors

        If cl Is Nothing Then Exit Sub


        DebugString("Key " & Key & " CtrAdd " & CtlAddr & vbCrLf, DebugLevelType.Functional)
        If isDBCom4 Then
            RaiseDebugInfoEvent(Now & " Addloop " & Key, m_NetID)
        End If


        cl.Add(Key, CtlAddr, ModBusFunction, TPLCmd, Length, maxRetry, m_minSecondError, paramData, ReadMemoryOnly, InComError, "")

        m_bRemoveAllLoopCalled = False

        ' WasListen is set before StopListen so that RemoveLoop or RemoveALLLoop can restart
        ' listen mode later.
        If ShouldListen Or isListening Then
            WasListen = True

        End If
        StopListen()
        ConditionalToSend(False)
        Return
errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet AddLoop - m_NetID " & m_NetID)
    End Sub


    ''' <summary>
    ''' Returns an empty string on failure, with AnError raised.
    ''' </summary>
    Public Function GenerateGUID() As String
        Dim res As String

        res = ""
        Try
            res = System.Guid.NewGuid.ToString
        Catch ex As Exception
            RaiseEvent AnError(New ErrorTrt(0, ex.Message, "GenerateGUID"))
        End Try
        Return res

    End Function


    ''' <summary>
    ''' Only marks every entry with this key ToDelete; the entries leave cl during Notification's
    ''' next loop answer, and until then ToSend can still poll them, with their answers dropped.
    ''' </summary>
    Public Sub RemoveLoop(ByVal Key As String)

        Dim Localindex As Integer
        On Error GoTo errors

        If cl Is Nothing Then Exit Sub

        For Localindex = 1 To cl.Count
            If cl.Item(Localindex).Key = Key Then
                cl.Item(Localindex).ToDelete = True
            End If
        Next

        If WasListen Then
            StartListen()
            WasListen = False
        End If
        Return
errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet RemoveLoop - m_NetID " & m_NetID)
    End Sub


    ''' <summary>
    ''' Marks every loop for deletion and lifts any pause, since a paused ToSend polls nothing and
    ''' deletions only happen in Notification's loop branch.
    ''' </summary>
    Public Sub RemoveALLLoop()
        Dim Localindex As Integer
        On Error GoTo errors


        DebugString("Enterd RemoveALLLooop" & vbCrLf, DebugLevelType.Functional)
        If Not cl Is Nothing Then

            ShouldPause = False

            For Localindex = 1 To cl.Count
                cl.Item(Localindex).ToDelete = True
                If cl.Item(Localindex).ToRetry And cl.loopData(cl.Item(Localindex).Key).isErrorRaised Then
                    cl.loopData(cl.Item(Localindex).Key).NoError()
                    cl.loopData(cl.Item(Localindex).Key).NewError()
                    cl.loopData(cl.Item(Localindex).Key).ErrorRaised()
                End If

            Next

            ' Stops reconnect attempts in ToSend until AddLoop clears it.
            m_bRemoveAllLoopCalled = True
            If WasListen Then
                StartListen()
                WasListen = False
            End If
        End If
        DebugString("Exited RemoveALLLooop" & vbCrLf, DebugLevelType.Functional)
        Return
errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet RemoveALLLoop - m_NetID " & m_NetID)
    End Sub

    ''' <summary>
    ''' Over TCP the new rate goes to the device through SetTibboBaudRate and 0 is returned; on a
    ''' serial port the configuration is passed to the driver for the current connection and its
    ''' result is returned. Only the serial branch keeps the baud rate for later reconnects.
    ''' </summary>
    Public Function SetSerialCfg(ByVal BdRate As Integer, ByVal bParity As Integer, ByVal bDataBits As Integer, ByVal bStopBits As Integer, ByVal Definitif As Boolean) As Integer
        Dim Ans As Integer
        Dim lpCurrentSerialConfig As ModuleModBus.SerialConfig
        On Error GoTo errors

        Ans = -1

        If (isTCP) Then
            SetTibboBaudRate(BdRate, Definitif)
            Return 0
        Else
            lpCurrentSerialConfig = New ModuleModBus.SerialConfig()


            myBaudRate = BdRate
            lpCurrentSerialConfig.dwBaudRate = BdRate

            lpCurrentSerialConfig.bParity = bParity
            lpCurrentSerialConfig.bDataBits = bDataBits
            lpCurrentSerialConfig.bStopBits = bStopBits


            Return ModuleModBus.SetSerialCfg(IdConnect, lpCurrentSerialConfig)
        End If

errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet SetSerialCfg - m_NetID " & m_NetID)
        Return Ans
    End Function

    ''' <summary>
    ''' Maps a baud rate to a code for the helper program and runs it for the saved IP address: a
    ''' permanent change uses the "_BR" command with one-second pauses around it, a temporary one
    ''' "PBR". Example: 19200 gives code 4; a rate outside the table leaves code 0.
    ''' </summary>
    Private Sub SetTibboBaudRate(ByVal BdRate As Long, ByVal Definitif As Boolean)
        Dim newBaudrate As Integer
        Dim AppName As String
        Dim TaskID As Long
        Dim TaskCheck As Long
        Dim myTime As Object
        'change baudrate
        On Error GoTo errors

        Select Case BdRate
            Case 4800
                newBaudrate = 2
            Case 9600
                newBaudrate = 3
            Case 19200
                newBaudrate = 4
            Case 38400
                newBaudrate = 5
            Case 57600
                newBaudrate = 6
            Case 115200
                newBaudrate = 7
        End Select

        ' Nothing is run unless pIP_Addr parses as an IP address.
        If Not System.Net.IPAddress.TryParse(pIP_Addr, Nothing) Then Return

        If Definitif Then
            myTime = Now
            Pause(1)
            AppName = myLocalPath & "\udp_conf.exe /ip:" & pIP_Addr & " /cd:_BR" & newBaudrate & " /ex"
            TaskID = Shell(AppName, AppWinStyle.MinimizedFocus)
            TaskCheck = AsyncShell.WaitOnProgram(TaskID, False)
            Pause(1)
            DebugString("SetTibboBaudRate " & DateDiff("s", myTime, Now), DebugLevelType.Detailed)
        Else
            AppName = myLocalPath & "\udp_conf.exe /ip:" & pIP_Addr & " /cd:PBR" & newBaudrate & " /ex"
            TaskID = Shell(AppName, AppWinStyle.MinimizedFocus)
            TaskCheck = AsyncShell.WaitOnProgram(TaskID, False)
        End If
        Return
errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet SetTibboBaudRate - m_NetID " & m_NetID)
    End Sub

    ''' <summary>
    ''' Stores the password settings and sends them to the driver for the current connection,
    ''' returning its result; later connects reuse the stored values.
    ''' </summary>
    Public Function SetPasswordInDLL(ByVal Activated As Byte, ByVal lPassword As Integer) As Integer
        Dim ans As Integer
        On Error GoTo errors


        Dim lpPasswordParamsq As ModuleModBus.PasswordParams


        ans = -1
        lpPasswordParamsq = PreparePasswordStruct(Activated, lPassword)

        m_Activated = Activated
        m_lPassword = lPassword
        DebugString("SetPasswordInDLL Activated:" & Activated & " value " & lPassword & vbCrLf, DebugLevelType.Functional)
        Return setPassword(IdConnect, lpPasswordParamsq)

errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet SetPasswordInDLL - m_NetID " & m_NetID)
        Return ans
    End Function

    ''' <summary>
    ''' Splits the password's hex digits into four bytes, Byte1 highest. Example: &amp;H12345678
    ''' gives Byte1 &amp;H12, Byte2 &amp;H34, Byte3 &amp;H56, Byte4 &amp;H78, and &amp;H4D2 gives 0, 0, 4
    ''' and &amp;HD2. A negative value yields eight digits, since Hex gives the two's-complement form.
    ''' </summary>
    Private Function PreparePasswordStruct(ByVal Activated As Byte, ByVal lPassword As Integer) As ModuleModBus.PasswordParams
        On Error GoTo errors


        Dim lpPasswordParams As ModuleModBus.PasswordParams

        lpPasswordParams.Activated = Activated
        Dim HexaValue As String = Hex(lPassword)
        lpPasswordParams.Byte4 = COM.Hex2Dec(Strings.Right(HexaValue, 2))
        If Len(HexaValue) > 2 Then
            HexaValue = Strings.Left(HexaValue, Len(HexaValue) - 2)
        Else
            HexaValue = ""
        End If
        lpPasswordParams.Byte3 = COM.Hex2Dec(Strings.Right(HexaValue, 2))
        If Len(HexaValue) > 2 Then
            HexaValue = Strings.Left(HexaValue, Len(HexaValue) - 2)
        Else
            HexaValue = ""
        End If
        lpPasswordParams.Byte2 = COM.Hex2Dec(Strings.Right(HexaValue, 2))
        If Len(HexaValue) > 2 Then
            HexaValue = Strings.Left(HexaValue, Len(HexaValue) - 2)
        Else
            HexaValue = ""
        End If
        lpPasswordParams.Byte1 = COM.Hex2Dec(HexaValue)

        Return lpPasswordParams

errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet PreparePasswordStruct - m_NetID " & m_NetID)
        Return lpPasswordParams
    End Function

    ''' <summary>
    ''' Only sets ShouldListen; ToSend starts event mode on a later pass when nothing else is
    ''' waiting. Returns 0.
    ''' </summary>
    Public Function StartListen(Optional ByVal strTaskId As String = "") As Integer
        On Error GoTo errors

        DebugString("*** StartListen::ShouldListen=True ***" & vbCrLf, DebugLevelType.Functional)
        ShouldListen = True
        ' start event mode is sent with ConditionalToSend

        Exit Function
errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet StartListen - m_NetID " & m_NetID)
    End Function

    ''' <summary>
    ''' Clears the listen request and, while event mode runs, ends it in the driver; WasListen
    ''' records that listen mode was on so it can be restarted.
    ''' </summary>
    Public Function StopListen() As Integer
        On Error GoTo errors


        DebugString("StopListen::Entered" & vbCrLf, DebugLevelType.Functional)
        If (ShouldListen Or isListening) Then
            WasListen = True
        End If
        ShouldListen = False


        DebugString("StopListen::ShouldListen=False " & vbCrLf, DebugLevelType.Functional)

        If (lastQueryType = QueryTypes.QueryListen) Then
            'We stop the listen loop
            'because we're going to do another read.
            StopListenDLL()
        End If

        If isDBCom4 Then
            RaiseDebugInfoEvent(Now & " Stop Listen", m_NetID)
        End If

        DebugString("StopListen::Exited" & vbCrLf, DebugLevelType.Functional)

        Exit Function
errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet StopListen  - m_NetID " & m_NetID)
    End Function

    ''' <summary>
    ''' Starts driver event mode. Without a connection it marks the line idle and signals ToSend
    ''' itself, returning -1 so ToSend skips Notification; otherwise lastQueryType becomes
    ''' QueryListen and the driver's result decides whether Notification waits.
    ''' </summary>
    Private Function StartListenDLL() As Long
        On Error GoTo errors
        Dim ret As Long

        If (IdConnect = 0) Then
            ret = -1
            lastQueryType = QueryTypes.QueryNone
            DebugString("StartListenDLL:: NotConnected" & vbCrLf, DebugLevelType.Detailed)
            SetToSendMutex("StartListenDLL")
            Return -1
        End If
        If isDBCom4 Then
            RaiseDebugInfoEvent(Now & " Start Listen", m_NetID)
        End If
        lastQueryType = QueryTypes.QueryListen
        ret = StartEventMode(IdConnect)
        isListening = True
        WasListen = False
        DebugString("TimerListen.Enabled" & vbCrLf, DebugLevelType.Detailed)

        ' Starts the keep-alive checks of TimerListen_Elapsed.
        TimerListen.Enabled = True

        Return ret

errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet StartListen  - m_NetID " & m_NetID)
        Return ret
    End Function

    ''' <summary>
    ''' Ends driver event mode and marks the line idle; with no connection it returns -1 and changes
    ''' nothing.
    ''' </summary>
    Private Function StopListenDLL() As Integer
        On Error GoTo errors

        DebugString("StopListenDLL" & vbCrLf, DebugLevelType.Functional)

        If (IdConnect = 0) Then
            Return -1
        End If

        Dim ret As Integer
        ret = StopEventMode(IdConnect)
        isListening = False
        lastQueryType = QueryTypes.QueryNone
        Return ret
errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet StopListen - m_NetID " & m_NetID)
        Return ret
    End Function


    ''' <summary>
    ''' Stores the serial parameters and arms a reconnect; no driver call happens here.
    ''' SetToSendMutex wakes ToSend, which opens the port through ToSendReconnect and myConnect.
    ''' Returns True unless an error occurs.
    ''' </summary>
    Public Function Connect(ByVal Port As Integer, ByVal BaudRate As Integer, ByVal Parity As Byte, ByVal Databits As Byte, ByVal StopBits As Byte, ByVal Timeout As Short, ByVal Protocol As Short) As Boolean

        On Error GoTo errors

        DebugString("Connect:: Entered. COM Port: " & Port & vbCrLf, DebugLevelType.Functional)
        FirstErrorDate = Nothing

        myTimeout = Timeout
        myport = Port
        myBaudRate = BaudRate
        myParity = Parity
        myDatabits = Databits
        myStopBits = StopBits
        myProtocol = Protocol
        isTCP = False
        isMODEM = False
        m_TriedToConnect = False

        Dim lpPasswordParams As ModuleModBus.PasswordParams

        lpPasswordParams = PreparePasswordStruct(m_Activated, m_lPassword)

        lastQueryType = QueryTypes.QueryNone


        Dim lpSerialConfig As ModuleModBus.SerialConfig

        lpSerialConfig.dwBaudRate = BaudRate

        lpSerialConfig.bParity = Parity
        lpSerialConfig.bDataBits = Databits
        lpSerialConfig.bStopBits = StopBits

        ' Polling restarts from the first loop.
        currentIndex = 1

        Connect = True

        ShouldReconnect = True

        bStopConnecting = False

        ' Example: WaitFirstPing 5 puts LastErrorDate 5 s back, so ToSendReconnect's first check
        ' finds 5 s passed and connects at once.
        LastErrorDate = DateAdd(DateInterval.Second, -options.WaitFirstPing, Now)
        FirstErrorDate = Nothing
        SetTimeout(-1, "Connect")

        SetToSendMutex("Connect")

        'if first create, the timer will be created disabled by default.
        'if already created, we enable it if we just changed the configuration (connect=true)

        DebugString("Timer1 Enabled " & vbCrLf, DebugLevelType.Detailed)
        EnableTimer1(True)
        DebugString("Connect:: Left" & vbCrLf, DebugLevelType.Functional)
        Exit Function

errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet Connect - m_NetID " & m_NetID)

    End Function

    ''' <summary>
    ''' Driver callback registered through SetCallback: releases Notification's wait for the answer.
    ''' </summary>
    Public Sub Response()
        Simulated = False
        Dim mythread As Integer
        mythread = Thread.CurrentThread.ManagedThreadId

        DebugString("Response ThreadID is " & mythread & vbCrLf, DebugLevelType.Detailed)
        SetNotificationMutex()
    End Sub

    ''' <summary>
    ''' TCP form of Connect: stores the address and arms a reconnect that ToSend performs through
    ''' myConnect and myConnectTCP.
    ''' </summary>
    Public Function ConnectTCP(ByVal IP_Addr As String, ByVal IP_Port As Integer, ByVal Timeout As Integer, ByVal Protocol As Integer) As Boolean

        On Error GoTo errors

        DebugString("ConnectTCP:: Entered: IPADDRESS" & IP_Addr & vbCrLf, DebugLevelType.Functional)
        FirstErrorDate = Nothing
        myTimeout = Timeout
        'tcp and modem are contradictory
        isMODEM = False
        isTCP = True
        m_TriedToConnect = False

        pIP_Addr = IP_Addr
        pIP_Port = IP_Port
        pTimeout = Timeout
        pProtocol = Protocol
        'reset indicators
        lastQueryType = QueryTypes.QueryNone

        currentIndex = 1


        ConnectTCP = True
        ShouldReconnect = True
        bStopConnecting = False

        SetTimeout(-1, "ConnectTCP")
        'lastErrorDate=-60s initially. It will try to connect in less than 1s (time to call tibbo and to get answer)
        LastErrorDate = DateAdd(DateInterval.Second, -options.WaitFirstPing, Now)
        FirstErrorDate = Nothing
        EnableTimer1(True)


        SetToSendMutex("ConnectTCP")

        DebugString("TCPConnect:: Left" & vbCrLf, DebugLevelType.Functional)

        Exit Function

errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet ConnectTCP - m_NetID " & m_NetID)

    End Function


    ''' <summary>
    ''' Closes the current connection, then connects only if a ping answers within
    ''' options.PingTimeout. Returns -1 on a failed ping (one that cannot be sent too), a failed
    ''' connect, or a call made while another is running. DuringReconnection is cleared on every
    ''' exit. IP_Addr goes through inet_addr, so it has to be a dotted IPv4 address. The callback is
    ''' registered again for each new connection id.
    ''' </summary>
    Private Function myConnectTCP(ByVal IP_Addr As String, ByVal IP_Port As Long, ByVal Timeout As Integer, ByVal Protocol As Integer) As Long

        Dim Res As Boolean
        Dim TempAnswer As Long
        On Error GoTo errors

        DebugString(" myConnectTCP:Entered " & vbCrLf, DebugLevelType.Functional)

        If (DuringReconnection) Then
            DebugString(" myConnectTCP:DuringReconnection=true " & vbCrLf, DebugLevelType.Detailed)
            Return -1
        End If
        DuringReconnection = True


        If isDBCom4 Then
            RaiseDebugInfoEvent(Now & " Close Connection " & IP_Addr, m_NetID)
        End If

        TempAnswer = CloseConnection(IdConnect)

        IdConnect = 0
        TempAnswer = -1


        If pingClient IsNot Nothing Then pingClient.Dispose()
        pingClient = New System.Net.NetworkInformation.Ping

        Dim lpPasswordParams As ModuleModBus.PasswordParams

        DebugString(" myConnectTCP:Pinging  " & IP_Addr & " timeout: " & options.PingTimeout & vbCrLf, DebugLevelType.Functional)
        ' Ping.Send blocks for up to options.PingTimeout ms; an exception from it goes to the
        ' handler, which returns -1.
        Dim reply As System.Net.NetworkInformation.PingReply = pingClient.Send(IP_Addr, options.PingTimeout)

        If reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
            Res = True
        Else
            Res = False
        End If

        If Not Res Then
            TempAnswer = -1
            DebugString(" myConnectTCP::=> Ping is not ok yet " & IP_Addr & vbCrLf, DebugLevelType.Functional)
            DuringReconnection = False
            Return TempAnswer
        Else
            If isDBCom4 Then
                RaiseEvent UCDebugInfo(Now & " Pinging succeeded for:" & IP_Addr, NetID)
            End If
        End If

        lpPasswordParams = PreparePasswordStruct(m_Activated, m_lPassword)
        ctlStartTime = timeGetTime
        DebugString("Try to reconnect to TCP Port:" & IP_Addr & vbCrLf, DebugLevelType.Functional)


        TempAnswer = new2ConnectDDS2(inet_addr(IP_Addr), IP_Port, Timeout, 0, Protocol, lpPasswordParams)

        If isDBCom4 Then
            RaiseDebugInfoEvent(" Open Connection " & IP_Addr & " result " & TempAnswer & " Network ", m_NetID)
        End If


        If TempAnswer <> -1 Then
            DebugString("Connected successfully. Connection ID " & TempAnswer & "  TCP:" & IP_Addr & vbCrLf, DebugLevelType.Functional)

            IdConnect = TempAnswer
            SetCallback(IdConnect, mycallbackfunc)
        Else
            DebugString("Failed to connect to TCP Port:" & IP_Addr & vbCrLf, DebugLevelType.Functional)
        End If
        myConnectTCP = TempAnswer
        DuringReconnection = False
        Exit Function
errors:

        DuringReconnection = False

        Dim myerr As String

        myerr = Err.Description
        DebugString(" myConnectTCP::Error:" & myerr & " " & IP_Addr & vbCrLf, DebugLevelType.Functional)
        RaiseErrorEventByThread(Err.Number, myerr, "UCModbusNet myConnectTCP - m_NetID " & m_NetID)
        Return TempAnswer
    End Function

    ''' <summary>
    ''' Unlike Connect, dials at once on the calling thread: it finds the line device by name,
    ''' dials, and polls the call state for up to 45 s while pumping messages. On success it
    ''' registers the callback, on failure it sets ShouldReconnect. It replaces cl with an empty
    ''' collection, so loops added earlier are gone.
    ''' </summary>
    Public Function ConnectModem(ByVal ModemDeviceName As String, ByVal PhoneNumber As String, ByVal Timeout As Integer, ByVal Protocol As Integer) As Boolean

        Dim retorn As Long
        Dim DialParameters As ModuleModBus.DialParams
        Dim newString As String
        Dim j As Integer
        Dim ModemIndex As Integer
        Dim DateDeb As Date
        Dim NumberOfInstalledDevices As Integer

        On Error GoTo errors
        FirstErrorDate = Nothing

        myTimeout = Timeout
        'tcp and modem are contradictory
        isTCP = False
        isMODEM = True
        m_TriedToConnect = False

        bStopConnecting = False

        ' A non-zero IdConnect counts as already connected; nothing is dialed and True is
        ' returned.
        If IdConnect Then
            ConnectModem = True
            Exit Function
        End If

        DialParameters.PhoneNumber = PhoneNumber
        DialParameters.Protocol = Protocol
        DialParameters.hWnd = Me.Handle
        DialParameters.Timeout = Timeout

        'this should be freed when terminate
        cl = New CollectionLoop
        currentIndex = 1

        ModemIndex = -1
        NumberOfInstalledDevices = NumberOfLineDevices()


        ' Device names are read into a 40-character buffer; a device matches when its name starts
        ' with ModemDeviceName.
        For j = 0 To NumberOfInstalledDevices - 1
            newString = "0123456789012345678901234567890123456789012345678901234567890"
            GetLineDeviceName(j, newString, 40)

            If Mid(newString, 1, Len(ModemDeviceName)) = ModemDeviceName Then

                ModemIndex = j
                Exit For
            End If
        Next j

        ' Without a match, a message program from localFolder is started and DialCall still gets
        ' index -1.
        If ModemIndex = -1 Then

            'Msg.Exe file has to be started in separate process
            Shell(localFolder & "\Msg.exe  No Such Modem Installed", AppWinStyle.NormalFocus)
        End If

        newString = "0123456789012345678901234567890123456789012345678901234567890"
        retorn = DialCall(ModemIndex, DialParameters)

        If (retorn <> -1) Then
            DateDeb = Now
            Do

                ' GetCallState fills newString with the call state text; the loop ends when that
                ' text starts with "Connected!" or after 45 s.
                GetCallState(newString, 40)


                Application.DoEvents()
            Loop Until (Mid(newString, 1, 10) = "Connected!") Or (Math.Abs(DateDiff("s", DateDeb, Now)) > 45)

            If Mid(newString, 1, 10) <> "Connected!" Then

                retorn = -1

            End If
        End If


        If retorn <> -1 Then
            IdConnect = retorn

            SetCallback(IdConnect, mycallbackfunc)

            EnableTimer1(False)

            ConnectModem = True

            ConnectionStatus = True
        Else
            newString = "0123456789012345678901234567890123456789012345678901234567890"
            GetCallState(newString, 40)
            ConnectModem = False
            ' ToSend will call ToSendReconnect on its next pass.
            ShouldReconnect = True
        End If


        Exit Function

errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet ConnectModem - m_NetID " & m_NetID)

    End Function


    ''' <summary>
    ''' Waits up to about 6 s for queued writes and events to drain, checking every 50 ms, then
    ''' stops the keep-alive timer, aborts a modem call and closes the connection. Returns the
    ''' driver's close result, or 0 when nothing was open.
    ''' </summary>
    Public Function Deconnect() As Short

        On Error GoTo errors

        Dim start1 As Date

        DebugString("Deconnect::Entered" & vbCrLf, DebugLevelType.Functional)

        start1 = Now


        DebugString("WriteOnceBuff.Count:" & WriteOnceBuff.Count & " EventsToRaise: " & ColEventsToRaise.Count & vbCrLf, DebugLevelType.Functional)
        Do While (WriteOnceBuff.Count = 0) = False Or ColEventsToRaise.Count > 0
            DebugString("WriteOnceBuff.:" & WriteOnceBuff.Count & " EventsToRaise: " & ColEventsToRaise.Count & vbCrLf, DebugLevelType.Functional)
            System.Threading.Thread.Sleep(m_def_Delay)
            ' DateDiff counts whole seconds, so the wait ends in the sixth second.
            If DateDiff("s", start1, Now) > 5 Then Exit Do
        Loop

        ' From here on errors are ignored, so the close always runs.
        On Error Resume Next
        TimerListen.Enabled = False
        If isDBCom4 Then
            RaiseDebugInfoEvent(Now & " Deconnect Unhook ", m_NetID)
        End If

        If isMODEM Then
            AbortTheCall(IdConnect)
        End If


        If (IdConnect > 0) Then
            Deconnect = CloseConnection(IdConnect)
            IdConnect = 0

            'onlu when disconnect, no problem with Read + Write
            lastQueryType = QueryTypes.QueryNone
        End If


        FirstErrorDate = Nothing
        DebugString("Deconnect::Exit  " & vbCrLf, DebugLevelType.Functional)
        EnableTimer1(False)
        Return Deconnect

errors:
        Return Deconnect

    End Function

    ''' <summary>
    ''' Head of the queue without removing it; an empty queue raises errortrt and returns Nothing.
    ''' </summary>
    Private Function getNextReadBuff() As ClassLoopBuff


        On Error GoTo errors

        getNextReadBuff = ReadOnceBuff.Item(1)
        Exit Function

errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet getNextReadBuff - m_NetID " & m_NetID)

        Return getNextReadBuff
    End Function

    ''' <summary>
    ''' Head of WriteOnceBuff without removing it; Notification removes it once the write ends. An
    ''' empty queue raises errortrt and returns Nothing.
    ''' </summary>
    Private Function getNextWriteBuff() As ClassWriteOnceBuff


        On Error GoTo errors

        getNextWriteBuff = WriteOnceBuff.Item(1)

        Exit Function

errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet getNextWriteBuff - m_NetID " & m_NetID)

        Return getNextWriteBuff
    End Function

#End Region

#Region " Ctl's events    "

    ''' <summary>
    ''' Sets defaults before Init: no connection, m_minSecondError 30 when unset, SleepingDelay 1,
    ''' the driver revision, and myLocalPath from the folder found by the constructor.
    ''' </summary>
    Public Sub UserControl_Initialize()

        On Error GoTo errors


        DebugString("UserControl_Initialize" & vbCrLf, DebugLevelType.Functional)

        lastQueryType = QueryTypes.QueryNone

        IdConnect = 0

        HasHook = False

        myLocalPath = localFolder
        myBaudRate = 0
        If m_minSecondError = 0 Then
            m_minSecondError = 30
        End If

        DLLversion = Get_Modbus_DLL_Revision()

        TryingToTerminate = False



        SleepingDelay = 1 'Minimum sleeping Time

        ' Also assigned by InitializeThreadsAndMutexes.
        onToSendCompletedDelegate = New SendOrPostCallback(AddressOf ToSendCompleted)

        Return

errors:

        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet UserControl_Initialize - m_NetID " & m_NetID)

    End Sub

#Region "Delegates management "
    ''' <summary>
    ''' Runs in the captured context once ToSend has ended.
    ''' </summary>
    Public Sub ToSendCompleted(ByVal state As Object)

        DebugString("ToSend Completed" & vbCrLf, DebugLevelType.Detailed)

    End Sub

    Public Sub NotificationCompleted(ByVal state As Object)

        DebugString("Notification Completed" & vbCrLf, DebugLevelType.Detailed)

    End Sub

#End Region

    ''' <summary>
    ''' Stops reconnect attempts: a pending one is dropped and a failed one is not repeated. An open
    ''' connection stays open.
    ''' </summary>
    Public Sub StopConnecting()
        ShouldReconnect = False
        bStopConnecting = True
        SetTimeout(-1, "StopConnecting")
    End Sub

    ''' <summary>
    ''' Does nothing while UseTimer1 is False.
    ''' </summary>
    Private Sub EnableTimer1(ByVal state As Boolean)
        If UseTimer1 Then
            timer1.Enabled = state
        End If
    End Sub

    ''' <summary>
    ''' Stops both threads: CloseThreads ends their loops, the two events are set once so ToSend
    ''' leaves its wait and any Notification wait, and messages are pumped until allThreadsAreFree.
    ''' There is no time limit; SendEvents ends after its current drain or sleep, and ToSend after
    ''' finishing its current pass.
    ''' </summary>
    Public Sub UserControl_Terminate()

        On Error GoTo errors


        EnableTimer1(False)

        CloseThreads = True
        DebugString("UserControl_Terminate Entered" & vbCrLf, DebugLevelType.Functional)
        TryingToTerminate = True
        Dim queryMutexIsSet As Boolean


        queryMutexIsSet = False
        bStopConnecting = False
        ' Pumping lets WndProc and the posted completion run while waiting.
        While allThreadsAreFree = False

            If Not queryMutexIsSet Then
                SetToSendMutex("UserControl_Terminate")
                SetNotificationMutex()
                queryMutexIsSet = True
            End If

            Application.DoEvents()

        End While

        If Not ToSendMutex Is Nothing Then
            ToSendMutex = Nothing

        End If
        If Not NotificationMutex Is Nothing Then
            NotificationMutex = Nothing
        End If

        DebugString(vbCrLf & "*** UserControl_Terminate Killed all threads. ***" & vbCrLf, DebugLevelType.Functional)
        MyBase.Finalize()
        Return
errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet UserControl_Terminate - m_NetID " & m_NetID)

    End Sub


    ''' <summary>
    ''' Both setters check for Nothing: the events exist only after Init, and ToSend and
    ''' UserControl_Terminate set them to Nothing.
    ''' </summary>
    Public Sub SetNotificationMutex()
        If Not NotificationMutex Is Nothing Then
            NotificationMutex.Set()
            DebugString("SetNotificationMutex" & vbCrLf, DebugLevelType.Detailed)
        End If

    End Sub

    Public Sub SetToSendMutex(ByVal FromFunc As String)
        If Not ToSendMutex Is Nothing Then
            ToSendMutex.Set()
            DebugString("SetToSendMutex. Called from " & FromFunc & "  Timeout is :" & millisecondsTimeout & vbCrLf, DebugLevelType.Detailed)
        End If

    End Sub

    'Initialize properties for the control instance.

    Public Sub UserControl_InitProperties()
        On Error GoTo errors

        BeetweenNotification = False

        ' Delay starts at 50 ms.
        m_Delay = m_def_Delay
        m_wantDebug = m_def_wantDebug

        Return
errors:
        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet UserControl_InitProperties - m_NetID " & m_NetID)

    End Sub

    ''' <summary>
    ''' When True, WriteData posts each request's text as a DebugSent event.
    ''' </summary>
    Public Property wantDebug() As Boolean
        Get
            On Error Resume Next

            wantDebug = m_wantDebug

        End Get

        Set(ByVal NewVal As Boolean)

            On Error Resume Next
            m_wantDebug = NewVal


        End Set

    End Property

    ''' <summary>
    ''' Picks the TPLCmd reported with TPLChanged when several loops share a key. It records the
    ''' TPLCmd and ToRetry of the first entry with the key and of the last later one, then returns
    ''' the first if it retries, else the later one if it retries, else the first if it sits just
    ''' before currentIndex (the poll just answered, since Notification already moved on), else the
    ''' later one.
    ''' </summary>
    Private Function GetLoopPosition(ByVal Key As String) As Integer
        On Error GoTo errors

        Dim Localindex As Integer
        Dim Current As Integer
        Dim Current2 As Integer
        Dim FirstTimeCmd As Integer
        Dim FirstTimeRt As Boolean
        Dim Retry2 As Boolean


        If cl Is Nothing Then Exit Function

        Current = 0

        ' Example: key K at entries 2 (TPLCmd 10) and 4 (TPLCmd 20), neither retrying: after entry
        ' 2 answered currentIndex is 3, so 10 is returned; after entry 4 it has moved past 4, so
        ' 20. Returns 0 when cl is Nothing.
        For Localindex = 1 To cl.Count

            If cl.Item(Localindex).Key = Key Then
                If Current = 0 Then

                    Current = Localindex
                    FirstTimeCmd = cl.Item(Localindex).TPLCmd
                    FirstTimeRt = cl.Item(Localindex).ToRetry
                Else

                    Current2 = cl.Item(Localindex).TPLCmd
                    Retry2 = cl.Item(Localindex).ToRetry
                End If
            End If

        Next

        'if both current and current2 are set
        If FirstTimeRt Then
            Return FirstTimeCmd

        ElseIf Retry2 Then
            Return Current2

        ElseIf Current = currentIndex - 1 Then
            Return FirstTimeCmd

        Else
            Return Current2

        End If

errors:

        RaiseEvent errortrt(Err.Number, Err.Description, "UCModbusNet GetLoopPosition - m_NetID " & m_NetID)

    End Function

    ''' <summary>
    ''' Sends one loop request: PollMODBUS for a read, WriteMODBUS with paramData for function 16.
    ''' Returns the driver's result (0 when sent), 0 for a simulated transaction when not connected,
    ''' or -1 on error; threadID only appears in the debug text.
    ''' </summary>
    Private Function ReadData(ByVal clb As ClassLoopBuff, ByVal threadID As Short) As Long


        Dim currentAnswer As Long
        Dim messageToStuct As ModuleModBus.ModbusMsg
        Dim AddrData As Long
        Dim WordtoSend As String
        Dim DataWrite() As Short

        On Error GoTo errors

        If clb Is Nothing Then Exit Function
        DebugString("ReadData:: Entered, threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)


        ' The loop's TPLCmd becomes the message address, ModBusFunction its command and CtlAddr
        ' its slave.
        messageToStuct.Address = clb.TPLCmd
        messageToStuct.CmdId = clb.ModBusFunction
        messageToStuct.Length = clb.Length
        messageToStuct.SlaveId = clb.CtlAddr



        If clb.ModBusFunction = 16 Then ' =16 to write

            DataWrite = clb.paramData
        Else
            ReDim DataWrite(220)
        End If

        ' Builds spaced hex text of the request for dc events: the slave, two fixed bytes, TPLCmd
        ' - 1, the length, twice the length as byte count and, for function 16, each register as
        ' two bytes.
        If isDBCom1 Or isDBCom2 Then
            WordtoSend = COM.Zero(clb.CtlAddr, 0) & " 10 00 " & Strings.Right(COM.Zero(Hex(clb.TPLCmd - 1), 0), 2)
            WordtoSend = WordtoSend & " 00 " & COM.Zero(Hex(clb.Length), 0) & " "
            WordtoSend = WordtoSend & COM.Zero(Hex(2 * clb.Length), 0) & " "

            If clb.ModBusFunction = 16 Then ' =16 to write
                For AddrData = LBound(DataWrite) To UBound(DataWrite)
                    WordtoSend = WordtoSend & Mid(COM.Zero(Hex(DataWrite(AddrData)), 4), 1, 2) & " " & Mid(COM.Zero(Hex(DataWrite(AddrData)), 4), 3, 2) & " "

                Next
            End If
            WordtoSend = Mid(WordtoSend, 1, Len(WordtoSend) - 7)
            AddEventToCollection(ClassEventToRaise.RaiseTypes.DC, 0, WordtoSend, 0)
            DebugString("ReadData:: Cmd Sent: " & WordtoSend & vbCrLf, DebugLevelType.Detailed)
        End If

        'Write cannot be simulated as a read
        If IdConnect = 0 Then
            ' Notification is signaled right away, so it returns without a real answer and treats
            ' the poll as simulated.
            Simulated = True
            SetNotificationMutex()
            ReadData = 0
            Return ReadData
        End If
        'Timeout is different when polling and when reading

        If messageToStuct.Address = &H82 Or messageToStuct.Address = &HC2 Then

            ' The driver timeout is set per request: PollingTimeout for these two addresses,
            ' myTimeout otherwise.
            currentAnswer = ModuleModBus.SetTimeout(IdConnect, m_PollingTimeOut)
        Else
            currentAnswer = ModuleModBus.SetTimeout(IdConnect, myTimeout)
        End If

        messageToStuct.BaudRate = 0

        If clb.ModBusFunction = 16 Then ' =16 to write
            currentAnswer = WriteMODBUS(IdConnect, messageToStuct, DataWrite(0))
        Else
            currentAnswer = PollMODBUS(IdConnect, messageToStuct)
        End If

        DebugString("Exiting ReadData , threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)
        Return currentAnswer

errors:

        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet ReadData - m_NetID " & m_NetID), ToSendasyncOp)

        Return -1
    End Function

    ''' <summary>
    ''' Sends a queued write through WriteMODBUS. It sets the driver timeout, may reconnect first,
    ''' queues debug text, switches a TCP device to AtBaudRate for this write and back to myBaudRate
    ''' after it, and reports any non-zero driver result as errortrt. Returns the driver result, 0
    ''' when simulated, or -1 on error.
    ''' </summary>
    Private Function WriteData(ByVal cwob As ClassWriteOnceBuff, ByVal threadID As Short) As Short

        Dim r As Long
        Dim messageToStuct As ModuleModBus.ModbusMsg
        Dim AddrData As Long
        Dim WordtoSend As String
        Dim DataWrite() As Short
        Dim timeoutv As Long

        On Error GoTo errors

        If cwob Is Nothing Then Exit Function
        DebugString("Entering WriteData , IDConnect = " & IdConnect & ", threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)


        'timeout différent si vitesse
        If IdConnect <> 0 Then
            If cwob.Params.TPLCmd - 1 = 87 Then   ' if cmos
                timeoutv = ModuleModBus.SetTimeout(IdConnect, m_def_Delay)
            Else
                timeoutv = ModuleModBus.SetTimeout(IdConnect, myTimeout)
            End If
        End If

        ' ToSendReconnect still paces itself, so this call may not reconnect.
        If cwob.Reconnect Then
            ToSendReconnect()

        End If

        messageToStuct.Address = cwob.Params.TPLCmd
        messageToStuct.CmdId = cwob.Params.ModBusFunction
        messageToStuct.Length = cwob.Params.Length
        messageToStuct.SlaveId = cwob.Params.CtlAddr

        DataWrite = cwob.data


        ' Same request text as in ReadData, posted as DebugSent when wantDebug is set and queued
        ' as dc for the isDBCom1, 2 or 8 flags.
        If wantDebug Or isDBCom1 Or isDBCom2 Or isDBCom8 Then
            WordtoSend = COM.Zero(cwob.Params.CtlAddr, 0) & " 10 00 " & COM.Zero(Hex(cwob.Params.TPLCmd - 1), 0)
            WordtoSend = WordtoSend & " 00 " & COM.Zero(Hex(cwob.Params.Length), 0) & " "
            WordtoSend = WordtoSend & COM.Zero(Hex(2 * cwob.Params.Length), 0) & " "


            For AddrData = LBound(DataWrite) To UBound(DataWrite)
                WordtoSend = WordtoSend & Mid(COM.Zero(Hex(DataWrite(AddrData)), 4), 1, 2) & " " & Mid(COM.Zero(Hex(DataWrite(AddrData)), 4), 3, 2) & " "

            Next

            WordtoSend = Mid(WordtoSend, 1, Len(WordtoSend) - 7)

            If wantDebug Then
                RaiseEventAsync(New DebugSent(WordtoSend), ToSendasyncOp)
            End If

            If isDBCom1 Or isDBCom2 Or isDBCom8 Then
                AddEventToCollection(ClassEventToRaise.RaiseTypes.DC, 0, WordtoSend, 0)
            End If

        End If

        'Write cannot be simulated as a read
        If IdConnect = 0 Then

            ' Flagging and signaling Notification makes the write count as done with result 0.
            Simulated = True
            DebugString("WriteData:Not Connected, creating a simulated transaction, and exiting" & vbCrLf, DebugLevelType.Detailed)
            SetNotificationMutex()
            WriteData = 0
            Return WriteData

        End If

        If cwob.AtBaudRate <> 0 Then
            messageToStuct.BaudRate = cwob.AtBaudRate
            If isTCP Then
                SetTibboBaudRate(cwob.AtBaudRate, False)

            End If
        End If

        ' A function-16 message longer than 128 registers gets its length replaced by 1 + 2 *
        ' UBound(DataWrite), and the change is reported. Example: DataWrite with upper bound 64
        ' gives 129.
        If messageToStuct.CmdId = 16 And messageToStuct.Length > 128 Then

            WordtoSend = COM.Zero(Hex(cwob.Params.TPLCmd - 1), 2) & " "
            For AddrData = LBound(DataWrite) To UBound(DataWrite)
                WordtoSend = WordtoSend & Mid(COM.Zero(Hex(DataWrite(AddrData)), 4), 1, 2) & " " & Mid(COM.Zero(Hex(DataWrite(AddrData)), 4), 3, 2) & " "

            Next
            WordtoSend = Mid(WordtoSend, 1, Len(WordtoSend) - 7)


            Dim length1 As Integer
            length1 = 1 + 2 * UBound(DataWrite)
            RaiseEventAsync(New errortrtClass("--1", Now & " Correction of the msg.length in WriteData from " & messageToStuct.Length & " to " & length1 & " - Msg: " & WordtoSend, "UCModbusNet WriteData"), ToSendasyncOp)
            messageToStuct.Length = length1
        End If

        r = WriteMODBUS(IdConnect, messageToStuct, DataWrite(0))
        DebugString("Writing data , WriteArray(0): " & DataWrite(0) & " threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)

        ' Any non-zero result is reported with the hex text of the command and data.
        If r Then

            WordtoSend = COM.Zero(Hex(cwob.Params.TPLCmd - 1), 2) & " "

            For AddrData = LBound(DataWrite) To UBound(DataWrite)
                WordtoSend = WordtoSend & Mid(COM.Zero(Hex(DataWrite(AddrData)), 4), 1, 2) & " " & Mid(COM.Zero(Hex(DataWrite(AddrData)), 4), 3, 2) & " "
            Next
            WordtoSend = Mid(WordtoSend, 1, Len(WordtoSend) - 7)

            RaiseEventAsync(New errortrtClass("--1", Now & " WriteData error No:" & r & ": " & WordtoSend, "UCModbusNet WriteData"), ToSendasyncOp)
            If isDBCom4 Then
                RaiseDebugInfoEvent(Now & " WriteData error No:" & r & ": " & WordtoSend, NetID)
            End If

        End If

        If cwob.AtBaudRate <> 0 Then

            messageToStuct.BaudRate = 0

            If isTCP Then
                SetTibboBaudRate(myBaudRate, False)
            End If
        End If
        ' Cleared so that a retry of the same object goes out at the normal rate without switching
        ' again.
        cwob.AtBaudRate = 0

        DebugString("Exiting WriteData threadID:" & threadID & vbCrLf, DebugLevelType.Detailed)

        WriteData = r

        Return WriteData
errors:
        RaiseErrorEventByThread(Err.Number, Err.Description, "UCModbusNet WriteData - m_NetID " & m_NetID)

        Return -1
    End Function

    ''' <summary>
    ''' Opens the connection for the current transport and returns whether it succeeded. TCP may
    ''' first run the reset command and then calls myConnectTCP; a modem does nothing and fails; a
    ''' serial port is closed, then reopened with the saved parameters. Success pushes the debug
    ''' level to the driver and clears the outage state.
    ''' </summary>
    Private Function myConnect() As Boolean

        Dim r As Boolean

        Dim answer As Long

        On Error GoTo errors


        If isTCP Then

            If pResetTibbo Then

                RaiseEventAsync(New errortrtClass("--1", Now & " Reset Tibbo No:" & TCPReconnectCount, "UCModbusNet WriteData"), ToSendasyncOp)

                If System.Net.IPAddress.TryParse(pIP_Addr, Nothing) Then
                    answer = Shell(myLocalPath & "\udp_conf.exe /ip:" & pIP_Addr & " /cd:_LR /ex", AppWinStyle.MinimizedFocus)
                    answer = AsyncShell.WaitOnProgram(answer, False)
                End If

            End If

            answer = myConnectTCP(pIP_Addr, pIP_Port, pTimeout, pProtocol)
            NbReconnect = NbReconnect + 1

            If isDBCom4 Then
                RaiseDebugInfoEvent(Now & " " & pIP_Addr & " Reconnect result " & answer & " Number:" & NbReconnect, m_NetID)
            End If
            r = (answer <> -1)


        ElseIf isMODEM Then

        Else

            RaiseDebugInfoEvent(Now & " Close Connection  COM" & myport, m_NetID)

            'desactivate by dll
            answer = CloseConnection(IdConnect)


            ' Waits 500 ms between closing and reopening the port.
            System.Threading.Thread.Sleep(DefaultPingTimeout) 'Epson need this

            IdConnect = 0
            Dim lpSerialConfig As ModuleModBus.SerialConfig
            lpSerialConfig.dwBaudRate = myBaudRate
            lpSerialConfig.bParity = myParity
            lpSerialConfig.bDataBits = myDatabits
            lpSerialConfig.bStopBits = myStopBits

            Dim lpPasswordParams As ModuleModBus.PasswordParams
            lpPasswordParams = PreparePasswordStruct(m_Activated, m_lPassword)

            DebugString("Before ConnectDDS" & vbCrLf, DebugLevelType.Functional)


            ' The saved serial configuration and password go to the driver; -1 means failure.
            answer = new2ConnectDDS(0, myport, myTimeout, lpSerialConfig, myProtocol, lpPasswordParams)
            DebugString("After ConnectDDS" & vbCrLf, DebugLevelType.Functional)

            If isDBCom4 Then
                RaiseDebugInfoEvent(Now & " ReOpen Connection COM" & myport & " result " & answer, m_NetID)
            End If
            If answer <> (-1) Then
                IdConnect = answer
                SetCallback(IdConnect, mycallbackfunc)

                r = True

            Else
                r = False

            End If
        End If

        If r Then
            'We are not in simulation mode
            ModuleModBus.setDebugLevel(m_DebugLevel)
        End If

        ' Example: a failure while bStopConnecting is set still clears ShouldReconnect, so ToSend
        ' stops trying.
        If (r = True) Or bStopConnecting Then
            ShouldReconnect = False
        Else
            ShouldReconnect = True
        End If

        If r = False Then
            DebugString("Reconnection failed." & vbCrLf, DebugLevelType.Functional)
        Else
            FirstErrorDate = Nothing
            ComErrorAlreadyRaised = False
        End If


        Return r

errors:
        RaiseEventAsync(New errortrtClass(Err.Number, Err.Description, "UCModbusNet myConnect - m_NetID " & m_NetID), ToSendasyncOp)

        Return r
    End Function

#Region "Events thread helper"

    ''' <summary>
    ''' Wraps the event in UCProgressChangedEvents and posts EventsReport through the operation;
    ''' Post is asynchronous, so the calling thread does not wait for the handlers.
    ''' </summary>
    Private Sub RaiseEventAsync(ByVal aResult As SimpleEventClass, ByVal asyncop As System.ComponentModel.AsyncOperation)

        Dim lpAsyncRes As ProgressChangedEventArgs = Nothing

        lpAsyncRes = New UCProgressChangedEvents(aResult, 0, asyncop.UserSuppliedState)

        asyncop.Post(onEventsReportDelegate, lpAsyncRes)

    End Sub

#End Region


    ''' <summary>
    ''' True while any loop is registered.
    ''' </summary>
    Public Function PollingQueueNotEmpty() As Boolean
        On Error Resume Next
        'check if the error raised to know if we should keep connected
        Return (cl.Count > 0)
    End Function
    ''' <summary>
    ''' Used for debug text only.
    ''' </summary>
    Private Function GetThreadName() As String

        If Thread.CurrentThread.IsThreadPoolThread Then
            Return "WorkerThread"
        Else
            Return Thread.CurrentThread.Name
        End If

    End Function

#Region "       IUC Implementation      "

    ''' <summary>
    ''' Backing field of PingTimeout.
    ''' </summary>
    Dim m_PingTimeout As Integer
#End Region

    ''' <summary>
    ''' The constructor only builds the designer components and reads the version; no thread runs
    ''' until Init.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        GetComponentVersion()
    End Sub

    ''' <summary>
    ''' CodeBase is a URI, so GetDirectoryName leaves "file:\" (under Mono "file:") in front of the
    ''' folder, and that prefix is cut off. Example: "file:\C:\App" becomes "C:\App", and "file:/app"
    ''' becomes "/app". If uc.dll cannot be read,
    ''' GetVersion stays Nothing.
    ''' </summary>
    Private Sub GetComponentVersion()

        Dim executionFiles As String
        Dim execFileVersion As FileVersionInfo


        localFolder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)

        Dim ret As Integer

        ret = InStr(localFolder, "file:", CompareMethod.Binary)
        If ret > 0 Then
            localFolder = Mid(localFolder, (ret + 5))
            If Strings.Left(localFolder, 1) = "\" Then localFolder = Mid(localFolder, 2)
        End If
        executionFiles = localFolder & "\UC.dll"

        Try
            execFileVersion = FileVersionInfo.GetVersionInfo(executionFiles)
            With execFileVersion
                m_fileversion = .FileVersion.ToString
            End With


        Catch ex As System.SystemException

        End Try
    End Sub


    ''' <summary>
    ''' Order matters: InitializeVariables runs first, so maxRetry and the ping options are set
    ''' before ToSend and SendEvents start in InitializeThreadsAndMutexes.
    ''' </summary>
    Public Sub Init()

        InitializeVariables()

        InitializeThreadsAndMutexes()

        InitializeTimers()

        DebugString(vbCrLf & "******************************" & vbCrLf & " File: " & localFolder & "\uc.dll " & vbCrLf & " Version number:" & m_fileversion & vbCrLf & "****************************" & vbCrLf, DebugLevelType.Functional)
    End Sub


    ''' <summary>
    ''' Builds timer1 only when UseTimer1 is True.
    ''' </summary>
    Public Sub InitializeTimers()
        Try
            If UseTimer1 Then

                timer1 = New System.Timers.Timer(50)
            End If

        Catch ex As Exception
            RaiseEvent errortrt(0, ex.Message, "UC:InitializeTimers")
        End Try
    End Sub

    ''' <summary>
    ''' Defaults: 3 tries, one poll between writes, and ping pacing of 20 s, 500 ms and 5 s.
    ''' </summary>
    Public Sub InitializeVariables()
        maxRetry = 3
        LoopCounter = 0
        MaxPollingMsgCounter = 1

        options.WaitNextPing = DefaultWaitNextPing
        options.PingTimeout = DefaultPingTimeout
        options.WaitFirstPing = defaultWaitFirstPing


    End Sub

    ''' <summary>
    ''' Creates the events, the async operation and the two threads. It has to run on the thread
    ''' whose context should receive AnError and the completion, since ToSendasyncOp captures that
    ''' context here.
    ''' </summary>
    Public Sub InitializeThreadsAndMutexes()
        Dim maxWorkerThreads As Integer
        Dim worker1IsNew As Boolean
        Dim completionPortThreads As Integer

        DebugString("Entered InitializeThreadsAndMutexes" & vbCrLf, DebugLevelType.Functional)

        Try
            ThreadPool.GetMaxThreads(maxWorkerThreads, completionPortThreads)
            DebugString(" MaxThreads is: " & maxWorkerThreads & vbCrLf, DebugLevelType.Functional)


            ' Both start unsignaled, so ToSend's first pass and Notification's first wait block
            ' until signaled; ReconnectMutex starts signaled.
            ToSendMutex = New System.Threading.ManualResetEvent(False)
            NotificationMutex = New System.Threading.ManualResetEvent(False)
            ReconnectMutex = New System.Threading.ManualResetEvent(True)

            If Not ToSendMutex Is Nothing And Not NotificationMutex Is Nothing Then
                DebugString("All mutex initialized successfully" & vbCrLf, DebugLevelType.Functional)
            Else
                DebugString(vbCrLf & "*** Failed to initialize mutexes *** " & vbCrLf, DebugLevelType.Functional)
            End If
            CloseThreads = False


            ' The new GUID serves as the operation's user state.
            ToSendasyncOp = AsyncOperationManager.CreateOperation(GenerateGUID)



            ' ToSend starts at once and waits on ToSendMutex without a limit.
            myThread = New System.Threading.Thread(AddressOf ToSend)
            myThread.Start()

            worker1IsNew = True 'should start a "Modbus Poll thread"

            If worker1IsNew Then
                myEventsThread = New System.Threading.Thread(AddressOf SendEvents)
                myEventsThread.Name = "Events Thread"
                myEventsThread.Start()


            End If

            onEventsReportDelegate = New SendOrPostCallback(AddressOf EventsReport)
            onToSendCompletedDelegate = New SendOrPostCallback(AddressOf ToSendCompleted)

            AppThreadID = Thread.CurrentThread.ManagedThreadId

            ' Registered with the driver on each successful connect.
            mycallbackfunc = AddressOf Response
            DebugString("Exited InitializeThreadsAndMutexes" & vbCrLf, DebugLevelType.Functional)

        Catch ex As Exception
            RaiseEvent errortrt(0, ex.Message, "UC:InitializeThreadsAndMutexes")
        End Try
    End Sub


    ''' <summary>
    ''' True on the thread that ran InitializeThreadsAndMutexes.
    ''' </summary>
    Public Function IsAppThread() As Boolean
        Return (AppThreadID = Thread.CurrentThread.ManagedThreadId)
    End Function

    ''' <summary>
    ''' Keep-alive check for listen mode, run on each TimerListen tick. Example: EventModeKeepAlive
    ''' 60 and the last event 61 s ago: the timer stops, listen mode ends, the connection is closed
    ''' with IdConnect 0 and ShouldReconnect set, the listen request is renewed and
    ''' NotificationMutex releases Notification's unlimited wait, so ToSend reconnects and listens
    ''' again. Errors are ignored.
    ''' </summary>
    Private Sub TimerListen_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerListen.Elapsed
        Dim retorn As Long
        On Error Resume Next


        DebugString("TimerListen_Tick Entered " & vbCrLf, DebugLevelType.Detailed)
        'this function is useful to know when next query to the tibbo should be sent.
        If m_EventModeKeepAliveYesNo And isListening Then
            DebugString("Checking if to reconnect? " & vbCrLf, DebugLevelType.Detailed)
            If DateDiff("s", ListenEventReceivedDate, Now) >= m_EventModeKeepAlive Then
                DebugString("TimerListen_Tick Entered " & vbCrLf, DebugLevelType.Functional)
                DebugString(" EventModeKeepAlive delay expire. Close and reOpen connection" & vbCrLf, DebugLevelType.Functional)
                If isDBCom4 Then
                    RaiseEvent UCDebugInfo(Now & " EventModeKeepAlive delay expire. Close and reOpen connection", NetID)
                End If
                ' no reason to  open the connection, the thread is already doing it
                ListenEventReceivedDate = Now
                ' StartListenDLL enables the timer again once listening resumes.
                TimerListen.Enabled = False
                ShouldReconnect = True
                ' Called while IdConnect is still valid, so the driver's event mode ends before
                ' the close.
                StopListen()
                retorn = CloseConnection(IdConnect)
                IdConnect = 0
                StartListen()
                NotificationMutex.Set()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Raises one queued event per tick, dispatched like SendEvents; the timer is off while the
    ''' handler runs and on again at the end.
    ''' </summary>
    Private Sub timer1_Elapsed1(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timer1.Elapsed

        Dim EventsToRaise As ClassEventToRaise
        Dim count As Integer
        Dim ex2 As Exception
        Dim errordesc2 As String
        Dim stacktrace2 As String
        ' The Event message will be loaded to these variables.
        timer1.Enabled = False
        count = ColEventsToRaise.Count
        If count > 0 Then

            Try

                DebugString("Timer1_Elapsed::Entered Timer1_Elapsed , thread name " & GetThreadName() & " Events in collection: " & count & vbCrLf, DebugLevelType.Functional)


                EventsToRaise = ColEventsToRaise.Item(1)
                ColEventsToRaise.Remove(1)
                DebugString("Timer1_Elapsed:Event EventsToRaise:" & count & "type received: " & EventsToRaise.EventType & vbCrLf, DebugLevelType.Functional)
                Select Case EventsToRaise.EventType

                    Case ClassEventToRaise.RaiseTypes.TPLWriteDone
                        RaiseEvent TPLWriteDone(EventsToRaise.Result, EventsToRaise.MsgID)

                    Case ClassEventToRaise.RaiseTypes.TPLLoopOK
                        RaiseEvent TPLLoopOK(EventsToRaise.RaiseKey)

                    Case ClassEventToRaise.RaiseTypes.TPLChanged
                        If isDBCom4 Then
                            If Strings.Left(EventsToRaise.RaiseKey, 2) <> "IO" Then
                                RaiseEvent UCDebugInfo(Now & " UC.RE " & ColEventsToRaise.Count + 1 & "->" & ColEventsToRaise.Count & ": " & EventsToRaise.RaiseKey, m_NetID)

                            Else
                                RaiseEvent UCDebugInfo(Now & " UC.RE TPLChanged : " & EventsToRaise.RaiseKey, m_NetID)
                            End If
                        End If

                        RaiseEvent TPLChanged(EventsToRaise.RaiseKey, EventsToRaise.data)

                    Case ClassEventToRaise.RaiseTypes.TPLErrorLoop
                        RaiseEvent TPLErrorLoop(EventsToRaise.Result, EventsToRaise.RaiseKey)

                    Case ClassEventToRaise.RaiseTypes.AlarmOnBus2
                        RaiseEvent AlarmOnBus2(EventsToRaise.CtrAddress, EventsToRaise.data, EventsToRaise.MsgLength)
                    Case ClassEventToRaise.RaiseTypes.NeedPolling
                        RaiseEvent NeedPolling(EventsToRaise.CtrAddress, EventsToRaise.data, EventsToRaise.MsgLength)
                    Case ClassEventToRaise.RaiseTypes.GotEvent
                        RaiseEvent GotEvent(EventsToRaise.CtrAddress, EventsToRaise.data, EventsToRaise.MsgLength)
                    Case ClassEventToRaise.RaiseTypes.errortrt
                        RaiseEvent errortrt(EventsToRaise.Result, EventsToRaise.MsgID, EventsToRaise.Location)
                    Case ClassEventToRaise.RaiseTypes.DC
                        RaiseEvent dc(EventsToRaise.RaiseKey)
                    Case ClassEventToRaise.RaiseTypes.DebugSent
                        RaiseEvent DebugSent(EventsToRaise.RaiseKey)

                    Case ClassEventToRaise.RaiseTypes.UCDebugInfo
                        RaiseEvent UCDebugInfo(EventsToRaise.RaiseKey, EventsToRaise.CtrAddress)

                    Case ClassEventToRaise.RaiseTypes.TPLLoopPosition
                        RaiseEvent TPLLoopPosition(EventsToRaise.RaiseKey, EventsToRaise.Result)


                End Select

            Catch ex1 As Exception

                ex2 = ex1

                errordesc2 = ""
                stacktrace2 = ""
                If Not ex2.StackTrace Is Nothing Then
                    stacktrace2 = ex2.StackTrace.ToString
                End If
                If Not ex2.Message Is Nothing Then
                    errordesc2 = ex2.Message.ToString
                End If

                If isDBCom4 Then
                    RaiseEvent UCDebugInfo(Now & " UC.Timer1_Elapsed Error " & errordesc2, m_NetID)
                End If
                RaiseEvent errortrt(0, errordesc2, "UCModbusNet Timer1_Elapsed - m_NetID " & m_NetID & " at:" & stacktrace2)

            End Try

            DebugString("Timer1_Elapsed::Exiting, TryingToTerminate:" & TryingToTerminate & vbCrLf, DebugLevelType.Detailed)
        End If
        timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Body of myEventsThread. Events come out in the order they were queued, and all their
    ''' handlers run on this thread rather than the UI thread. An exception from a handler ends the
    ''' current drain; it is reported as errortrt and the remaining events wait for the next round.
    ''' </summary>
    Private Sub SendEvents()
        Dim EventsToRaise As ClassEventToRaise
        Dim count As Integer
        Dim ex2 As Exception
        Dim errordesc2 As String
        Dim stacktrace2 As String
        ' The Event message will be loaded to these variables.

        bSendEventEnded = False
        While CloseThreads = False

            Try
                count = ColEventsToRaise.Count
                If count > 0 Then
                    DebugString("SendEvents::Entered SendEvents , thread name " & GetThreadName() & " Events in collection: " & count & vbCrLf, DebugLevelType.Functional)

                    While (ColEventsToRaise.Count > 0)

                        ' The event leaves the collection under the lock and is raised after the
                        ' lock is released, so a slow handler does not hold up
                        ' AddEventToCollection.
                        Monitor.Enter(ColEventsToRaise)
                        EventsToRaise = ColEventsToRaise.Item(1)
                        ColEventsToRaise.Remove(1)
                        Monitor.Exit(ColEventsToRaise)
                        DebugString("SendEvents:Event EventsToRaise:" & count & "type received: " & EventsToRaise.EventType & vbCrLf, DebugLevelType.Functional)
                        Select Case EventsToRaise.EventType

                            Case ClassEventToRaise.RaiseTypes.TPLWriteDone
                                RaiseEvent TPLWriteDone(EventsToRaise.Result, EventsToRaise.MsgID)

                            Case ClassEventToRaise.RaiseTypes.TPLLoopOK
                                RaiseEvent TPLLoopOK(EventsToRaise.RaiseKey)

                            Case ClassEventToRaise.RaiseTypes.TPLChanged
                                If isDBCom4 Then
                                    If Strings.Left(EventsToRaise.RaiseKey, 2) <> "IO" Then
                                        RaiseEvent UCDebugInfo(Now & " UC.RE " & ColEventsToRaise.Count + 1 & "->" & ColEventsToRaise.Count & ": " & EventsToRaise.RaiseKey, m_NetID)

                                    Else
                                        RaiseEvent UCDebugInfo(Now & " UC.RE TPLChanged : " & EventsToRaise.RaiseKey, m_NetID)
                                    End If
                                End If

                                RaiseEvent TPLChanged(EventsToRaise.RaiseKey, EventsToRaise.data)

                            Case ClassEventToRaise.RaiseTypes.TPLErrorLoop
                                RaiseEvent TPLErrorLoop(EventsToRaise.Result, EventsToRaise.RaiseKey)

                            Case ClassEventToRaise.RaiseTypes.AlarmOnBus2
                                RaiseEvent AlarmOnBus2(EventsToRaise.CtrAddress, EventsToRaise.data, EventsToRaise.MsgLength)
                            Case ClassEventToRaise.RaiseTypes.NeedPolling
                                RaiseEvent NeedPolling(EventsToRaise.CtrAddress, EventsToRaise.data, EventsToRaise.MsgLength)
                            Case ClassEventToRaise.RaiseTypes.GotEvent
                                RaiseEvent GotEvent(EventsToRaise.CtrAddress, EventsToRaise.data, EventsToRaise.MsgLength)
                            Case ClassEventToRaise.RaiseTypes.errortrt
                                RaiseEvent errortrt(EventsToRaise.Result, EventsToRaise.MsgID, EventsToRaise.Location)
                            Case ClassEventToRaise.RaiseTypes.DC
                                RaiseEvent dc(EventsToRaise.RaiseKey)
                            Case ClassEventToRaise.RaiseTypes.DebugSent
                                RaiseEvent DebugSent(EventsToRaise.RaiseKey)

                            Case ClassEventToRaise.RaiseTypes.UCDebugInfo
                                RaiseEvent UCDebugInfo(EventsToRaise.RaiseKey, EventsToRaise.CtrAddress)

                            Case ClassEventToRaise.RaiseTypes.TPLLoopPosition
                                RaiseEvent TPLLoopPosition(EventsToRaise.RaiseKey, EventsToRaise.Result)


                        End Select
                    End While

                    DebugString("SendEvents::Exiting, TryingToTerminate:" & TryingToTerminate & vbCrLf, DebugLevelType.Detailed)
                End If

            Catch ex1 As Exception

                ' Reports the failure with its stack trace.
                ex2 = ex1

                errordesc2 = ""
                stacktrace2 = ""
                If Not ex2.StackTrace Is Nothing Then
                    stacktrace2 = ex2.StackTrace.ToString
                End If
                If Not ex2.Message Is Nothing Then
                    errordesc2 = ex2.Message.ToString
                End If

                If isDBCom4 Then
                    RaiseEvent UCDebugInfo(Now & " UC.Timer1_Elapsed Error " & errordesc2, m_NetID)
                End If
                DebugString("SendEvents:Error " & vbCrLf, DebugLevelType.Functional)
                RaiseEvent errortrt(0, errordesc2, "UCModbusNet SendEvents - m_NetID " & m_NetID & " at:" & stacktrace2)

            End Try
            DebugString("SendEvents:Before Sleep " & vbCrLf, DebugLevelType.Detailed)
            ' The 50 ms sleep sets how quickly queued events are raised and how soon CloseThreads
            ' is seen.
            System.Threading.Thread.Sleep(m_def_Delay)

        End While
        ' Tells ToSend that this thread has ended.
        bSendEventEnded = True
        DebugString("SendEvents:Exiting" & vbCrLf, DebugLevelType.Functional)

        ' While ToSendMutex still exists, ToSend is running and sets allThreadsAreFree when it
        ' ends; otherwise ToSend ended first and this thread sets it.
        If Not ToSendMutex Is Nothing Then Exit Sub

        allThreadsAreFree = True
        DebugString("SendEvents:allThreadsAreFree = True " & vbCrLf, DebugLevelType.Functional)

    End Sub

#End Region
End Class
