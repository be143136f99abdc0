''' <summary>
''' Holds program-wide option settings and paths, plus shared helpers: a blocking pause and
''' conversions between empty strings, DBNull and zero, Booleans and integers, dates and OLE
''' Automation numbers, and byte arrays and text or hexadecimal pairs. Most helpers run under On
''' Error Resume Next, so a failing statement is skipped and execution goes on with the next.
''' </summary>
Public Module modGeneral
    Public optionDebugCom As Byte
    Public optionCom_ShowCommands As Boolean
    Public OptionTPLChangedStop As Boolean
    Public OptionSpecialDays As Boolean
    Public OptionWaitNextPing As Integer
    Public optionCom_OldRelayCmd As Boolean ' Para compatibilidad con modems implementados entes de marzo del 2009
    Public optionisSQLServer As Boolean
    Public OptionPingTimeout As Long
    Public localFolder As String
    Public INIFILE As String

    Public Declare Function timeGetTime Lib "winmm.dll" () As Integer
    Public Declare Sub OutputDebugString Lib "kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Int32)
    'time capture specification 
    Public Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer

    Public Sub Pause(ByVal Seconds As Integer)
        Dim t0 As Date

        On Error Resume Next
        t0 = Now
        ' The deadline is fixed from t0, so Pause(2) begun at 10:00:00 returns at the first check
        ' from 10:00:02; zero or fewer seconds return at once.
        Do While Now < DateAdd("s", Seconds, t0)
            Sleep(5)
        Loop
    End Sub

    Public Function IIfEmpty(ByVal st As String) As Object
        On Error Resume Next
        Return IIf(st = "", DBNull.Value, st)
    End Function

    Public Function IIfEmpty0(ByVal st As String) As Object
        Try
            Return IIf(st = "", 0, st)
        Catch e As System.InvalidCastException
            Return st
        End Try
    End Function

    Public Function IIfNull(ByVal st As Object) As Object
        On Error Resume Next
        Return IIf(IsDBNull(st), "", st)
    End Function

    Public Function IIfNull0(ByVal st As Object) As Object
        On Error Resume Next
        ' A value that is not DBNull reaches IIfEmpty0 converted to String, so 5 comes back as
        ' "5", while DBNull becomes "" and then 0.
        Return IIfEmpty0(IIfNull(st))
    End Function

    Public Function IIf01(ByVal B As Object) As Boolean
        On Error Resume Next
        ' The late-bound compare treats 0, 0.0 and "0" as zero; if it throws, the Return is
        ' skipped and the function yields False.
        Return IIf(B = 0, False, True)
    End Function

    Public Function IIfTrue(ByVal B As Boolean) As Integer
        On Error Resume Next
        Return IIf(B, 1, 0)
    End Function

    Public Function IsInt(ByVal B As Object) As Boolean
        Dim l As Integer
        On Error GoTo e
        ' CInt rounds, so IsInt(2.5) is True; overflow or non-numeric text jumps to e and gives
        ' False.
        l = CInt(B)
        Return True
e:
        Return False
    End Function


    Public Function Date2Str(ByVal d As Date) As String
        On Error Resume Next
        Return d.ToOADate
    End Function

    Public Function Str2Date(ByVal s As String) As Date
        Dim sDec As String
        On Error Resume Next
        If Not IsNumeric(s) Then
            ' Formatting 0.5 and taking its second character yields the local decimal separator,
            ' which replaces "." when s is not numeric as given.
            sDec = Mid(0.5, 2, 1)
            s = Replace(s, ".", sDec)
        End If
        ' Numeric text is read as an OLE Automation date, so "2.5" gives noon on 1 Jan 1900; other
        ' text goes to CDate.
        If IsNumeric(s) Then Return Date.FromOADate(CDbl(s))
        Return (CDate(s))
    End Function

    Public Function Byte2Str(ByVal Str() As Byte) As String
        ' este procedimiento coge cadenas terminadas en cero
        Dim st As String, Length As Long, i As Long
        st = ""
        Length = UBound(Str)
        i = 0
        ' Stops at the first zero byte or at the array end, so {72, 105, 0, 65} gives "Hi".
        While i <= Length AndAlso Str(i) > 0
            st = st + Chr(Str(i))
            i = i + 1
        End While
        Return (st)
    End Function

    Public Function Byte2ByteStr(ByVal Str() As Byte, Optional ByVal length As Long = 0) As String
        ' esta funcion convierte un Stream de bytes en su representacion en hexadecimal en string
        ' en tramas S36 por ejemplo.
        On Error Resume Next
        Dim s As String, st As String, Length2 As Long, i As Long
        st = ""
        ' A nonzero length is taken as the last index; each byte yields two uppercase hex digits,
        ' so {10, 255} gives "0AFF".
        If length = 0 Then length = UBound(Str)
        i = 0
        While i <= length
            s = Hex(Str(i) \ 16) + Hex(Str(i) Mod 16)
            st = st + s
            i = i + 1
        End While
        Return (st)
    End Function

    Public Function ByteStr2Byte(ByVal ByteStr As String, ByRef buffer() As Byte) As Long
        On Error Resume Next
        Dim lCnt As Long, lMax As Long
        Dim lIdx As Long
        Dim s As String

        lCnt = 1
        lMax = Len(ByteStr) / 2
        For lIdx = lCnt To lMax
            ' buffer is not resized and must already hold Len / 2 bytes; writes past its end are
            ' skipped.
            buffer(lIdx - 1) = CByte("&H" & Mid$(ByteStr, 1 + ((lIdx - 1) * 2), 2))
        Next lIdx
        ' Returns the character count, twice the bytes written: "0AFF" fills 2 bytes and returns
        ' 4.
        ByteStr2Byte = Len(ByteStr)
    End Function

    Public Function StrCmpDate(ByVal Date1 As Object, ByVal Date2 As Object) As Long
        ' returns the seconds from Date2 to Date1:
        '   negative if  Date1  < Date2
        '   positive if  Date1  > Date2 
        ' A null date counts as date 0 (30 Dec 1899).
        On Error Resume Next
        StrCmpDate = DateDiff(DateInterval.Second, CDate(IIf(IsDBNull(Date2), Date.FromOADate(0), Date2)), CDate(IIf(IsDBNull(Date1), Date.FromOADate(0), Date1)))
    End Function

    Public Function MyByte2Str(ByVal Str() As Byte, Optional ByVal length As Long = 0) As String
        ' Este procedimiento convierte un Stream de Bytes en una cadena ascii
        ' quitando los ceros
        Dim st As String, i As Long
        On Error Resume Next
        st = ""
        If length = 0 Then length = UBound(Str)
        For i = 0 To length
            ' Zero bytes are dropped rather than ending the text, so {72, 0, 105} gives "Hi".
            st = st & (IIf(Str(i) = 0, "", Chr(Str(i))))
        Next i
        Return (st)
    End Function

    Public Sub MyStr2Byte(ByVal st As String, ByRef ByteArray() As Byte)
        ' Este procedimiento convierte un Ascii en un stream de bytes,
        ' es decir, en un array de bytes terminado por 0
        ' ini los demas a cero
        Dim i As Long
        On Error Resume Next

        If UBound(ByteArray) < Len(st) Then
            ' ReDim gives last index Len(st) + 1, all zero; a larger array is cleared instead, so
            ' the terminator at index Len(st) has room.
            ReDim ByteArray(Len(st) + 1)
        Else
            For i = 0 To UBound(ByteArray)
                ByteArray(i) = 0
            Next i
        End If

        For i = 0 To Len(st) - 1
            ByteArray(i) = Asc(Mid(st, i + 1, 1))
        Next i
        ByteArray(Len(st)) = 0

    End Sub

End Module
