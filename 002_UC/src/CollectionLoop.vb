Option Strict Off
Option Explicit On
''' <summary>
''' Holds the cyclic read requests. Requests with the same Key share one ClassLoopData entry in
''' mColData, and its RefCount counts how many requests in mCol point to it.
''' </summary>
Public Class CollectionLoop
    Private Const mvarConstLoopCount As Integer = 10
    Private mCol As Collection
    Private mColData As Collection

    ''' <summary>
    ''' Errors are swallowed, so a failed step does not stop the rest. maxRetry, minSecondError and
    ''' InComError only take effect when Key is new. An existing data entry keeps its own settings
    ''' and state.
    ''' </summary>
    Public Function Add(ByVal Key As String, ByVal CtlAddr As Byte, ByVal ModBusFunction As Byte, _
                        ByVal TPLCmd As Short, _
                        ByVal Length As Short, ByVal maxRetry As Integer, ByVal minSecondError As Integer, _
                        ByVal paramValue() As Short, ByVal ReadMemoryOnly As Boolean, _
                        ByVal InComError As Boolean, _
                        Optional ByVal sKey As String = "") As ClassLoopBuff
        On Error Resume Next
        'create a new object
        Dim objNewMember As ClassLoopBuff
        Dim objData As ClassLoopData
        Dim i As Integer

        objNewMember = New ClassLoopBuff

        'set the properties passed into the method
        objNewMember.Key = Key
        objNewMember.CtlAddr = CtlAddr
        objNewMember.ModBusFunction = ModBusFunction
        objNewMember.TPLCmd = TPLCmd
        objNewMember.Length = Length
        If InComError Then
            objNewMember.ToRetry = True
            objNewMember.NbrRetry = 100
        Else
            objNewMember.ToRetry = False
            objNewMember.NbrRetry = 0
        End If
        objNewMember.ToDelete = False
        'set the properties passed into the method
        objNewMember.ReadMemoryOnly = ReadMemoryOnly
        ' Copies paramValue so later changes to the caller's array do not reach the request.
        Dim pbParamValue(UBound(paramValue)) As Short
        For i = LBound(pbParamValue) To UBound(pbParamValue)
            pbParamValue(i) = paramValue(i)
        Next
        objNewMember.paramData = pbParamValue
        If mColData.Contains(Key) Then
            objData = CType(mColData.Item(Key), ClassLoopData)
        Else
            objData = New ClassLoopData
            ' Length must be at least 1. With 0 the array is empty, the write to slot 0 fails
            ' silently, and the data stays empty.
            Dim pbValue(Length - 1) As Short
            pbValue(0) = mvarConstLoopCount
            objData.data = pbValue
            objData.RefCount = 0
            objData.ToRetry = False
            objData.maxRetry = maxRetry
            objData.minSecondError = minSecondError
            mColData.Add(objData, Key)
            ' Only a new data entry is put in error state. Joining an existing key leaves its
            ' error state as it is.
            If InComError Then
                objData.ToRetry = True
                objData.StartInError()
            End If
        End If
        ' Counted for every request that goes into mCol, whether the data entry is new or shared.
        If Len(sKey) = 0 OrElse Not mCol.Contains(sKey) Then objData.RefCount = objData.RefCount + 1
        ' A duplicate sKey makes Collection.Add raise. Execution continues and the member is still
        ' returned.
        If Len(sKey) = 0 Then
            mCol.Add(objNewMember)
        Else
            mCol.Add(objNewMember, sKey)
        End If
        'return the object created
        Call OutputDebugString("ClotionLoop.ADD::Adding message " & vbCrLf)
        Add = objNewMember
        objNewMember = Nothing
    End Function

    Public Property Item(ByVal vntIndexKey As Object) As ClassLoopBuff
        Get
            On Error Resume Next
            'used when referencing an element in the collection
            'vntIndexKey contains either the Index or Key to the collection,
            'this is why it is declared as a Variant
            'Syntax: Set foo = x.Item(xyz) or Set foo = x.Item(5)
            Item = mCol.Item(vntIndexKey)
        End Get
        Set(ByVal Value As ClassLoopBuff)
            mCol.Item(vntIndexKey).Params = Value
        End Set
    End Property

    Default Public Property data(ByVal Key As String) As Short()
        Get
            On Error Resume Next
            ' An unknown key returns Nothing instead of raising.
            data = mColData.Item(Key).data
        End Get
        Set(ByVal Value As Short())
            On Error Resume Next
            Dim i As Long
            Dim objLoopData As ClassLoopData
            objLoopData = CType(mColData.Item(Key), ClassLoopData)
            ' Stores a copy, and only for a key already in mColData. An unknown key is ignored.
            Dim pbValue(UBound(Value)) As Short
            For i = LBound(pbValue) To UBound(pbValue)
                pbValue(i) = Value(i)
            Next
            objLoopData.data = pbValue
        End Set
    End Property

    Public ReadOnly Property loopData(ByVal Key As String) As ClassLoopData
        Get
            On Error Resume Next
            loopData = CType(mColData.Item(Key), ClassLoopData)
        End Get
    End Property

    Public ReadOnly Property Count() As Long
        Get
            On Error Resume Next
            Count = mCol.Count
        End Get
    End Property

    Public Sub Remove(ByVal vntIndexKey As Object)
        On Error Resume Next
        'used when removing an element from the collection
        'vntIndexKey contains either the Index or Key, which is why
        'it is declared as a Variant
        'Syntax: x.Remove(xyz)
        Dim objLoopData As ClassLoopData
        Dim objKey As Object
        ' The shared key must be read before mCol.Remove, because the request is gone afterwards.
        objKey = mCol.Item(vntIndexKey).Key
        objLoopData = CType(mColData.Item(objKey), ClassLoopData)
        objLoopData.RefCount = objLoopData.RefCount - 1
        ' The data entry is dropped only when its last request goes, so other requests on the same
        ' key keep their values.
        If objLoopData.RefCount = 0 Then
            mColData.Remove(objKey)
        End If
        Call OutputDebugString("removing message" & vbCrLf)
        mCol.Remove(vntIndexKey)
    End Sub

    Public Sub New()
        On Error Resume Next
        mCol = New Collection
        mColData = New Collection
    End Sub

End Class
