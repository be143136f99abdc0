Option Strict Off
Option Explicit On
''' <summary>
''' Carries the details of one event: its type, controller address, message length, result, data and
''' error text.
''' </summary>
Class ClassEventToRaise
    Private mvarCtrAddress As Byte
    Private mvarMsgLength As Byte
    Private mvarResult As Long
    Private pData() As Short
    Private mvarRaiseKey As String
    Private mvarMsgID As String
    ''' <summary>
    ''' Values are explicit, so reordering or inserting members does not change the existing
    ''' numbers.
    ''' </summary>
    Enum RaiseTypes
        TPLWriteDone = 1
        TPLLoopOK = 2
        TPLChanged = 3
        TPLErrorLoop = 4
        NeedPolling = 5
        GotEvent = 6
        AlarmOnBus2 = 7
        errortrt = 8
        DC = 9
        DebugSent = 10
        UCDebugInfo = 11
        TPLLoopPosition = 12
    End Enum
    Private mvarEventType As RaiseTypes  'local copy
    Private mvarLocation As String  'local copy
    Private mvarErrorNumber As String  'local copy

    Public Property EventType() As RaiseTypes
        Set(ByVal Value As RaiseTypes)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.EventType = 5
            mvarEventType = Value
        End Set
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.EventType
            EventType = mvarEventType
        End Get
    End Property
    Public Property MsgID() As String
        Set(ByVal Value As String)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.MsgID = 5
            mvarMsgID = Value
        End Set
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.MsgID
            MsgID = mvarMsgID
        End Get
    End Property

    Public Property RaiseKey() As String
        Set(ByVal Value As String)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.RaiseKey = 5
            mvarRaiseKey = Value
        End Set
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.RaiseKey
            RaiseKey = mvarRaiseKey
        End Get
    End Property

    ''' <summary>
    ''' The setter stores a copy. The getter returns the stored array itself, so edits through it
    ''' change this event.
    ''' </summary>
    Public Property data() As Short()
        Get
            On Error Resume Next
            data = pData
        End Get
        Set(ByVal Value As Short())
            On Error Resume Next
            Dim i As Long
            ReDim pData(UBound(Value))
            For i = LBound(pData) To UBound(pData)
                pData(i) = Value(i)
            Next
        End Set
    End Property
    Property Result() As Long
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.Result
            Result = mvarResult
        End Get
        Set(ByVal Value As Long)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.Result = 5
            mvarResult = Value
        End Set
    End Property
    ''' <summary>
    ''' Byte range is 0 to 255. A larger value overflows, the error is swallowed, and the old
    ''' address stays.
    ''' </summary>
    Property CtrAddress() As Byte
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.CtrAddress
            CtrAddress = mvarCtrAddress
        End Get
        Set(ByVal Value As Byte)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.CtrAddress = 5
            mvarCtrAddress = Value
        End Set
    End Property
    ''' <summary>
    ''' Same Byte limit as CtrAddress. A length above 255 is not stored, and the previous value
    ''' stays.
    ''' </summary>
    Public Property MsgLength() As Byte
        Get
            On Error Resume Next
            MsgLength = mvarMsgLength
        End Get
        Set(ByVal Value As Byte)
            On Error Resume Next
            mvarMsgLength = Value
        End Set
    End Property
    Public Property Location() As String
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.Location
            Location = mvarLocation
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.Location = 5
            mvarLocation = Value
        End Set
    End Property
    ''' <summary>
    ''' Held as text, not as a number.
    ''' </summary>
    Public Property ErrorNumber() As String
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.ErrorNumber
            ErrorNumber = mvarErrorNumber
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.ErrorNumber = 5
            mvarErrorNumber = Value
        End Set
    End Property

End Class
