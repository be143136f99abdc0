Option Strict Off
Option Explicit On
''' <summary>
''' One-off write request. ID is an Object, so any identifier type can be used.
''' </summary>
Public Class ClassWriteOnceBuff
    Private pData() As Short
    Public ID As Object
    Public nbRetry As Integer
    Public AtBaudRate As Integer
    Public Reconnect As Boolean
    Private mvarParams As ClassLoopBuff   'local copy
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
    ''' <summary>
    ''' The setter stores a copy. The getter returns the stored array itself.
    ''' </summary>
    Public Property data() As Short()
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.data
            data = pData
        End Get
        Set(ByVal Value As Short())
            On Error Resume Next
            Dim i As Integer
            ReDim pData(UBound(Value))
            For i = LBound(pData) To UBound(pData)
                pData(i) = Value(i)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Params is created here so its fields can be set without assigning a ClassLoopBuff first.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mvarParams = New ClassLoopBuff
    End Sub

End Class
