Imports System.Reflection
Imports Xunit

''' <summary>The rules that the control's jobs rest on.</summary>
Public Class RulesTests

    <Fact>
    Public Sub LoopDataCountsRetriesRaisesOnceAndThrottlesTriesInError()
        ' With maxRetry 3, the third NewError reaches the limit. minSecondError 0 allows a
        ' communication try right after the error has been raised.
        Dim data As New ClassLoopData With {.maxRetry = 3, .minSecondError = 0}

        data.NewError()
        data.NewError()
        Assert.False(data.MaxRetryReached())
        data.NewError()
        Assert.True(data.MaxRetryReached())
        ' ErrorToRaise holds only until ErrorRaised marks the error as reported, so it is raised
        ' once.
        Assert.True(data.ErrorToRaise())
        data.ErrorRaised()
        Assert.False(data.ErrorToRaise())
        Assert.True(data.ShouldTryCommunication())
        ' NoError clears the raised mark.
        data.NoError()
        Assert.False(data.isErrorRaised())

        ' Reported long ago: one try now, the next a minute later.
        data.StartInError()
        Assert.True(data.ShouldTryCommunication())
        Assert.False(data.ShouldTryCommunication())
        ' A maxRetry of 0 is never reached.
        Assert.False(New ClassLoopData With {.maxRetry = 0}.MaxRetryReached())
    End Sub

    <Fact>
    Public Sub ALoopIsMarkedToDeleteOnItsFifthEmptyAnswer()
        Dim request As New ClassLoopBuff

        ' Four empty answers, a reset back to zero, then four more stay below the limit. The fifth
        ' in a row reaches it.
        For count As Integer = 1 To 4
            request.IncrementEmptyMessageCounter()
        Next
        request.ResetEmptyMessageCounter()
        For count As Integer = 1 To 4
            request.IncrementEmptyMessageCounter()
        Next
        Assert.False(request.ToDelete)
        request.IncrementEmptyMessageCounter()
        Assert.True(request.ToDelete)
    End Sub

    <Fact>
    Public Sub ThePasswordIsSplitIntoFourBytesHighestFirst()
        ' PreparePasswordStruct is a private instance method, so it is reached by reflection. No
        ' worker threads are needed for it.
        Dim prepare As MethodInfo = GetType(UCModbusNet).GetMethod("PreparePasswordStruct", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using host As New Host(startThreads:=False)
            ' &H12345678 splits into &H12, &H34, &H56 and &H78; the first argument becomes
            ' Activated.
            Dim full As ModuleModBus.PasswordParams = CType(prepare.Invoke(host.Modbus, New Object() {CByte(1), &H12345678}), ModuleModBus.PasswordParams)
            ' &H4D2 is 1234, which gives 0, 0, 4, &HD2.
            Dim small As ModuleModBus.PasswordParams = CType(prepare.Invoke(host.Modbus, New Object() {CByte(0), &H4D2}), ModuleModBus.PasswordParams)

            Assert.Equal({&H12, &H34, &H56, &H78, 1}, {full.Byte1, full.Byte2, full.Byte3, full.Byte4, full.Activated})
            Assert.Equal({0, 0, 4, &HD2, 0}, {small.Byte1, small.Byte2, small.Byte3, small.Byte4, small.Activated})
        End Using
    End Sub

    <Fact>
    Public Sub COMConvertsBetweenHexBinaryAndText()
        ' Hex2Dec gives a Double, and blank text gives 0.
        Assert.Equal(31.0, COM.Hex2Dec("1F"))
        Assert.Equal(0.0, COM.Hex2Dec(" "))
        Assert.Equal("FF", COM.Dec2Hex("255"))
        Assert.Equal("499602D2", COM.Dec2Hex("1234567890"))
        Assert.Equal("A", COM.Ascii("41"))
        ' Each hex digit gives four bits, in either case. "2G" stops at the first non-hex
        ' character, after "0010".
        Assert.Equal("00101111", COM.Binaire("2F"))
        Assert.Equal("00101010", COM.Binaire("2a"))
        Assert.Equal("0010", COM.Binaire("2G"))
        Assert.Equal("A", COM.Hexa("1010"))
        ' Hexa turns groups of four bits into digits; fewer than four bits give an empty string.
        Assert.Equal("", COM.Hexa("2"))
        Assert.Equal("0005", COM.Zero(5, 4))
        ' Zero pads on the left to the width but never cuts a longer text.
        Assert.Equal("12345", COM.Zero("12345", 4))
        Assert.Equal("1001", COM.BinaryNot("0110"))
        Assert.Equal("0111", COM.BinaryOr("0101", "0011"))
        ' Operands of different lengths give an empty string.
        Assert.Equal("", COM.BinaryOr("01", "011"))
        Assert.True(COM.IsHexDigit(AscW("f")))
        Assert.False(COM.IsDigit(AscW("a")))
    End Sub

    <Fact>
    Public Sub ModGeneralConvertsBytesTextDatesAndNulls()
        ' Byte2Str stops at the first 0 byte, while MyByte2Str skips it and goes on.
        Assert.Equal("AB", Byte2Str(New Byte() {65, 66, 0, 67}))
        Assert.Equal("ABC", MyByte2Str(New Byte() {65, 66, 0, 67}))
        Assert.Equal("0AFF", Byte2ByteStr(New Byte() {10, 255}))
        Dim buffer(1) As Byte
        ' Returns the text's length, 4, and fills the buffer with one byte per two hex digits.
        Assert.Equal(4, ByteStr2Byte("0AFF", buffer))
        Assert.Equal(New Byte() {10, 255}, buffer)
        Dim text(1) As Byte
        MyStr2Byte("AB", text)
        ' The two-byte array comes back holding four bytes: the characters, then zeros.
        Assert.Equal(New Byte() {65, 66, 0, 0}, text)

        Dim moment As New Date(2024, 2, 29, 12, 30, 15)
        ' Date2Str gives the OLE Automation day number. Noon on the first day of 1900 is day 2
        ' plus half a day, "2.5".
        Assert.Equal("2.5", Date2Str(New Date(1900, 1, 1, 12, 0, 0)))
        Assert.Equal(moment, Str2Date("2024-02-29 12:30:15"))
        Assert.Equal(moment, Str2Date(Date2Str(moment)))
        ' The difference in seconds, first minus second.
        Assert.Equal(90, StrCmpDate(moment.AddSeconds(90), moment))
        ' Against DBNull the result is positive.
        Assert.True(StrCmpDate(moment, DBNull.Value) > 0)

        Assert.Equal(DBNull.Value, IIfEmpty(""))
        Assert.Equal(0, IIfEmpty0(""))
        Assert.Equal("", IIfNull(DBNull.Value))
        Assert.Equal(0, IIfNull0(DBNull.Value))
        Assert.False(IIf01(0))
        Assert.Equal(1, IIfTrue(True))
        ' IsInt accepts numeric text even with a fraction; non-numeric text gives False.
        Assert.True(IsInt("12.6"))
        Assert.False(IsInt("twelve"))
    End Sub
End Class
