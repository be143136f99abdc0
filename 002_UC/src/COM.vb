' Converts hex digit strings to a Double value, to characters and to four-bit binary text,
' converts decimal text to hex, and negates or ORs strings of '0' and '1' one position at a time.
' Hex2Dec and Binaire both recurse by splitting off the last character. Hexa maps four-bit groups
' back to hex digits, the reverse of Binaire. Most routines use On Error Resume Next and return a
' default instead of raising, while Zero reports a failure by throwing ErrorTrt.
Option Explicit On 

Imports System.Runtime.InteropServices

Module COM

    ''' <summary>
    ''' The value builds up as 16 times the value of all but the last digit plus the last digit, so
    ''' "2F" gives 16*2 + 15 = 47 and "1A3" gives 16*26 + 3 = 419. A blank string returns 0, and any
    ''' character that is not a hex digit counts as 0.
    ''' </summary>
    Public Function Hex2Dec(ByVal H As String) As Double
        On Error Resume Next
        Dim Dec As Double

        If Trim$(H) = "" Then Exit Function

        Select Case H
            Case "0" : Dec = 0
            Case "1" : Dec = 1
            Case "2" : Dec = 2
            Case "3" : Dec = 3
            Case "4" : Dec = 4
            Case "5" : Dec = 5
            Case "6" : Dec = 6
            Case "7" : Dec = 7
            Case "8" : Dec = 8
            Case "9" : Dec = 9
            Case "A", "a" : Dec = 10
            Case "B", "b" : Dec = 11
            Case "C", "c" : Dec = 12
            Case "D", "d" : Dec = 13
            Case "E", "e" : Dec = 14
            Case "F", "f" : Dec = 15
            Case Else
                If Len(H) = 1 Then
                    Dec = 0
                Else
                    Dec = 16 * Hex2Dec(Mid$(H, 1, Len(H) - 1)) + Hex2Dec(Mid$(H, Len(H), 1))
                End If
        End Select
        Hex2Dec = Dec
    End Function

    ''' <summary>
    ''' Strings under ten characters go straight to Hex. Longer ones are split into the whole
    ''' quotient by 16 and the fractional remainder, and each part is converted on its own, so
    ''' "4294967311" gives "10000000" followed by 0.9375*16 = 15 = "F".
    ''' </summary>
    Public Function Dec2Hex(ByVal H As String) As String
        On Error Resume Next

        If Len(H) < 10 Then
            Dec2Hex = Hex(CDbl(H))
            Exit Function
        End If
        Dim Int16 As Double
        Dim reste As Double
        Int16 = Int(CDbl(H) / 16)
        reste = CDbl(H) / 16 - Int16
        ' ici on a le plus significatif
        Dim strret As String
        strret = Hex(Int16)
        ' ici le moins significatif
        strret = strret & Hex(reste * 16)
        Dec2Hex = strret
        Exit Function
    End Function
    ''' <summary>
    ''' Reads H as a hex code and returns that character, so "41" gives "A".
    ''' </summary>
    Public Function Ascii(ByVal H As String) As String
        On Error Resume Next
        Ascii = Chr(Hex2Dec(H))
    End Function

    ''' <summary>
    ''' Each hex digit, in either case, maps to four bits, and longer strings are expanded digit by
    ''' digit, so "2F" gives "00101111". Any other single character gives nothing.
    ''' </summary>
    Public Function Binaire(ByVal s As String) As String
        On Error Resume Next
        Select Case UCase(s)
            Case "0" : Binaire = "0000"
            Case "1" : Binaire = "0001"
            Case "2" : Binaire = "0010"
            Case "3" : Binaire = "0011"
            Case "4" : Binaire = "0100"
            Case "5" : Binaire = "0101"
            Case "6" : Binaire = "0110"
            Case "7" : Binaire = "0111"
            Case "8" : Binaire = "1000"
            Case "9" : Binaire = "1001"
            Case "A" : Binaire = "1010"
            Case "B" : Binaire = "1011"
            Case "C" : Binaire = "1100"
            Case "D" : Binaire = "1101"
            Case "E" : Binaire = "1110"
            Case "F" : Binaire = "1111"
            Case Else
                ' An invalid character inside a longer string adds no bits, so "2G" gives "0010".
                If Len(s) > 1 Then Binaire = Binaire(Mid$(s, 1, Len(s) - 1)) + Binaire(Mid$(s, Len(s), 1))
        End Select
    End Function

    ''' <summary>
    ''' Two-bit strings "00" to "11" are also accepted as 0 to 3, and any other input gives an empty
    ''' string.
    ''' </summary>
    Public Function Hexa(ByVal s As String) As String
        On Error Resume Next
        Hexa = ""
        Select Case s
            Case "0000", "00" : Hexa = "0"
            Case "0001", "01" : Hexa = "1"
            Case "0010", "10" : Hexa = "2"
            Case "0011", "11" : Hexa = "3"
            Case "0100" : Hexa = "4"
            Case "0101" : Hexa = "5"
            Case "0110" : Hexa = "6"
            Case "0111" : Hexa = "7"
            Case "1000" : Hexa = "8"
            Case "1001" : Hexa = "9"
            Case "1010" : Hexa = "A"
            Case "1011" : Hexa = "B"
            Case "1100" : Hexa = "C"
            Case "1101" : Hexa = "D"
            Case "1110" : Hexa = "E"
            Case "1111" : Hexa = "F"
        End Select
    End Function

    ''' <summary>
    ''' Pads the text of s with zeros on the left up to Length characters, where 0 means 2, so
    ''' Zero(7, 3) gives "007" and longer text comes back unchanged.
    ''' </summary>
    Public Function Zero(ByVal s As Object, Optional ByVal Length As Integer = 0) As String
        On Error GoTo L0
        Dim st As String
        If Length = 0 Then Length = 2
        st = s
        Do While Len(st) < Length
            st = "0" & st
        Loop
        Zero = st
        Exit Function
L0:
        ' Any conversion failure comes back as ErrorTrt, with the padding state as context.
        Throw New ErrorTrt(Str(Err.Number), Err.Description, "Com Zero st= " & st & " Length = " & Length)
        Resume Next
        Exit Function
    End Function

    ''' <summary>
    ''' Accepts backspace (8), '0' to '9', 'a' to 'f' and 'A' to 'F', so a key filter still allows
    ''' deletion.
    ''' </summary>
    Public Function IsHexDigit(ByVal KeyAscii As Integer) As Boolean
        On Error Resume Next
        If (KeyAscii = 8) Or ((KeyAscii >= 48) And (KeyAscii <= 57)) Or ((KeyAscii >= 97) And (KeyAscii <= 102)) Or ((KeyAscii >= 65) And (KeyAscii <= 70)) Then
            IsHexDigit = True
        Else
            IsHexDigit = False
        End If
    End Function

    Public Function IsDigit(ByVal KeyAscii As Integer) As Boolean
        On Error Resume Next
        If (KeyAscii = 8) Or ((KeyAscii >= 48) And (KeyAscii <= 57)) Then
            IsDigit = True
        Else
            IsDigit = False
        End If
    End Function

    ''' <summary>
    ''' Characters other than '0' or '1' are dropped, so "10x1" gives "010".
    ''' </summary>
    Public Function BinaryNot(ByVal s As String) As String
        On Error Resume Next
        Dim i As Integer
        Dim buf As String
        buf = ""
        For i = 1 To Len(s)
            If Mid(s, i, 1) = "0" Then buf += "1"
            If Mid(s, i, 1) = "1" Then buf += "0"
        Next
        BinaryNot = buf
        Exit Function
    End Function

    Public Function BinaryOr(ByVal s As String, ByVal s2 As String) As String
        On Error Resume Next
        Dim i As Integer
        Dim buf As String
        BinaryOr = ""
        ' Operands of unequal length give an empty string.
        If Len(s) <> Len(s2) Then Exit Function
        buf = ""
        For i = 1 To Len(s)
            ' A position gives '1' if either side has '1', and a position that holds anything
            ' other than '0' or '1' adds nothing.
            If Mid(s, i, 1) = "0" And Mid(s2, i, 1) = "0" Then buf += "0"
            If Mid(s, i, 1) = "0" And Mid(s2, i, 1) = "1" Then buf += "1"
            If Mid(s, i, 1) = "1" And Mid(s2, i, 1) = "0" Then buf += "1"
            If Mid(s, i, 1) = "1" And Mid(s2, i, 1) = "1" Then buf += "1"
        Next
        BinaryOr = buf
    End Function
End Module

''' <summary>
''' Carries an error number as text, a description and a context string, all fixed by the
''' constructor.
''' </summary>
Public Class ErrorTrt
    Inherits System.ApplicationException
    Private m_Num As String
    Private m_ErrDescription As String
    Private m_DDSContext As String

    Public ReadOnly Property Num() As String
        Get
            Num = m_Num
        End Get
    End Property
    Public ReadOnly Property ErrDescription() As String
        Get
            ErrDescription = m_ErrDescription
        End Get
    End Property
    Public ReadOnly Property DDSContext() As String
        Get
            DDSContext = m_DDSContext
        End Get
    End Property
    Public Sub New(ByVal Num As String, ByVal ErrDescription As String, ByVal DDSContext As String)
        m_Num = Num
        m_ErrDescription = ErrDescription
        m_DDSContext = DDSContext
    End Sub

End Class
