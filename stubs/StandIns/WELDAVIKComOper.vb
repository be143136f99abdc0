' Stand-in for WELDAVIKComOperLib, the program's error channel to the main service. The error goes
' to stderr and to the log that DotNetTools.WELDAVIKUtils.AddLog writes.
Namespace WELDAVIKComOperLib.WELDAVIKComOper

    Public Class WELDAVIKComOper
        Public Sub New(ByVal owner As Object)
        End Sub

        Public Sub SendErrorToAm5(ByVal number As String, ByVal description As String, ByVal context As String)
            Dim line As String = "Error " & number & ": " & description & " [" & context & "]"
            Console.Error.WriteLine(line)
            DotNetTools.WELDAVIKUtils.AddLog(line)
        End Sub
    End Class

End Namespace
