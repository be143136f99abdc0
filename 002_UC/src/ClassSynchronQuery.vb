Option Strict Off
Option Explicit On
''' <summary>
''' Synchronous query. Params stays Nothing until assigned, while writeParams is created in New.
''' </summary>
Class ClassSynchronQuery
    Public qType As UCModbusNet.QueryTypes
    Public Result As Integer
    Public nbRetry As Integer
    Public ToRetry As Boolean
    Public Reconnect As Boolean
    Private mvarParams As ClassLoopBuff   'local copy
    Private mvarWriteParams As ClassWriteOnceBuff   'local copy
    Private pAnswerData() As Short
    Public Property Params() As ClassLoopBuff
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.Params
            Params = mvarParams
        End Get
        Set(ByVal Value As ClassLoopBuff)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.Params = 5
            mvarParams = Value
        End Set
    End Property

    Public Property writeParams() As ClassWriteOnceBuff
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.writeParams
            writeParams = mvarWriteParams
        End Get
        Set(ByVal Value As ClassWriteOnceBuff)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.writeParams = 5
            mvarWriteParams = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores a copy. The getter returns the stored array, so edits through it change
    ''' the answer held here.
    ''' </summary>
    Public Property AnswerData() As Short()
        Get
            On Error Resume Next
            AnswerData = pAnswerData
        End Get
        Set(ByVal Value As Short())
            On Error Resume Next
            Dim i As Integer
            ReDim pAnswerData(UBound(Value))
            For i = LBound(pAnswerData) To UBound(pAnswerData)
                pAnswerData(i) = Value(i)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Creating writeParams here lets callers set its fields directly, and it creates its own
    ''' Params in turn.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mvarWriteParams = New ClassWriteOnceBuff
    End Sub

End Class
