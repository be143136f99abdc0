Option Strict Off
Option Explicit On
''' <summary>
''' One cyclic request. Its values live in the shared ClassLoopData under the same Key, and this
''' object holds only addressing and parameters.
''' </summary>
Public Class ClassLoopBuff
    Public Key As String
    Public CtlAddr As Byte
    Public ModBusFunction As Byte
    Public TPLCmd As Integer
    Public ToRetry As Boolean
    Public NbrRetry As Integer
    Public ToDelete As Boolean
    Public ReadMemoryOnly As Boolean
    Private EmptyMessageCounter As Integer
    Private myLength As Integer
    Private pData() As Short

    Public Property Length() As Integer
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.Length
            Length = myLength
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.Length = 5
            myLength = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores a copy. The getter returns the stored array itself, so edits to it change
    ''' this request.
    ''' </summary>
    Public Property paramData() As Short()
        Get
            On Error Resume Next
            paramData = pData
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

    Public Function isReadingMemory() As Boolean
        On Error Resume Next
        isReadingMemory = ReadMemoryOnly
    End Function

    Public Sub ResetEmptyMessageCounter()
        On Error Resume Next
        EmptyMessageCounter = 0
    End Sub

    ''' <summary>
    ''' ToDelete is set on exactly the fifth call since the last reset. ResetEmptyMessageCounter
    ''' does not clear it again.
    ''' </summary>
    Public Sub IncrementEmptyMessageCounter()
        On Error Resume Next
        EmptyMessageCounter = EmptyMessageCounter + 1
        If EmptyMessageCounter = 5 Then
            ToDelete = True
        End If
    End Sub

End Class
