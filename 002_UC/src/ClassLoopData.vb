Option Strict Off
Option Explicit On
''' <summary>
''' Values and error state shared by all requests with the same Key. NbrRetry counts failed
''' attempts, and ComErrorAlreadyRaised makes an error be reported once until NoError runs.
''' </summary>
Public Class ClassLoopData
    Public Key As String
    Public RefCount As Integer
    Public maxRetry As Integer
    Public minSecondError As Long
    Private ComErrorAlreadyRaised As Boolean
    Private FirstErrorDate As Date
    Private pData() As Short
    Private mvarToRetry As Boolean  'local copy
    Private mvarNbrRetry As Long  'local copy
    Private LastSec As Long
    Private Const DelayTryingCommunication As Integer = 120 'seconds

    ''' <summary>
    ''' Marks the entry as already reported, so ErrorToRaise stays False until NoError runs.
    ''' </summary>
    Public Sub StartInError()
        On Error Resume Next
        NbrRetry = maxRetry
        ComErrorAlreadyRaised = True
        FirstErrorDate = #11/4/2005#
    End Sub

    Public Sub NoError()
        On Error Resume Next
        NbrRetry = 0
        ComErrorAlreadyRaised = False
        FirstErrorDate = #1/1/2005#
    End Sub

    ''' <summary>
    ''' Wraps from 25000 back to 1. Each time the count becomes 1, including after the wrap, the
    ''' first-error time is taken from Now.
    ''' </summary>
    Public Sub NewError()
        On Error Resume Next
        NbrRetry = NbrRetry + 1
        If NbrRetry = 25000 Then NbrRetry = 1
        If NbrRetry = 1 Then
            FirstErrorDate = Now
        End If
    End Sub

    ''' <summary>
    ''' True on every multiple of maxRetry, e.g. maxRetry 3 gives True at 3, 6 and 9. With maxRetry
    ''' 0 the Mod raises, the error is swallowed and the result is False.
    ''' </summary>
    Public Function MaxRetryReached() As Boolean
        On Error Resume Next
        MaxRetryReached = NbrRetry Mod maxRetry = 0
    End Function

    ''' <summary>
    ''' True once at least minSecondError seconds have passed since the first error and it has not
    ''' been reported yet. ErrorRaised then keeps it False.
    ''' </summary>
    Public Function ErrorToRaise() As Boolean
        On Error Resume Next
        ErrorToRaise = (DateDiff("s", FirstErrorDate, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) >= minSecondError) And Not ComErrorAlreadyRaised
    End Function

    Public Function isErrorRaised() As Boolean
        On Error Resume Next
        isErrorRaised = ComErrorAlreadyRaised
    End Function

    Public Sub ErrorRaised()
        On Error Resume Next
        ComErrorAlreadyRaised = True
    End Sub

    ''' <summary>
    ''' After an error is reported, tries are allowed for the first 120 seconds, then at most once
    ''' per 60 seconds. E.g. with LastSec 120, Sec 150 gives False, and Sec 181 gives True and sets
    ''' LastSec to 181.
    ''' </summary>
    Public Function ShouldTryCommunication() As Boolean
        On Error Resume Next
        Dim Sec As Long
        If ComErrorAlreadyRaised Then
            On Error Resume Next
            Sec = DateDiff("s", FirstErrorDate, Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            If Sec <= DelayTryingCommunication Then
                ShouldTryCommunication = True
                LastSec = Sec
            Else
                ShouldTryCommunication = Sec > (LastSec + 60) 'if CMR is active, driver should answers 
                If Sec > (LastSec + 60) Then LastSec = Sec
            End If
        Else
            ShouldTryCommunication = True
            ' Resetting LastSec lets the throttling start fresh after the next reported error.
            LastSec = 0
        End If
    End Function

    Private Property NbrRetry() As Long
        Set(ByVal Value As Long)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.NbrRetry = 5
            mvarNbrRetry = Value
        End Set
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.NbrRetry
            NbrRetry = mvarNbrRetry
        End Get
    End Property

    Public Property ToRetry() As Boolean
        Get
            On Error Resume Next
            'used when retrieving value of a property, on the right side of an assignment.
            'Syntax: Debug.Print X.ToRetry
            ToRetry = mvarToRetry
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next
            'used when assigning a value to the property, on the left side of an assignment.
            'Syntax: X.ToRetry = 5
            mvarToRetry = Value
        End Set
    End Property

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

    Public Sub New()
        On Error Resume Next
        FirstErrorDate = #1/1/2005#
    End Sub

End Class
