' Stand-in for WELDAVIKSpreadLib, the message bus, and for the main service that answers it.
' "SaveDatabase" copies the file that the Data Source of the settings' ConnectionString names,
' "SaveJournal" the file that the stand-in's own setting JournalFile names (both taken from the
' local folder when relative), to the path given in data.
Imports System.IO

Namespace WELDAVIKSpreadLib.WELDAVIKSpread

    Public Class WELDAVIKSpread
        Public Sub New(ByVal errorChannel As WELDAVIKComOperLib.WELDAVIKComOper.WELDAVIKComOper)
        End Sub

        ''' <summary>True when the message was delivered and the service wrote the backup.</summary>
        Public Function Spread_Send(ByVal message As String, ByVal data As String, ByVal flag As Boolean) As Boolean
            Dim settings As New DotNetTools.Ini
            Dim source As String
            Select Case message
                Case "SaveDatabase"
                    Dim connection As New Common.DbConnectionStringBuilder()
                    connection.ConnectionString = settings.ConnectionString
                    source = CStr(connection("Data Source"))
                Case "SaveJournal"
                    source = settings.Value("JournalFile")
                Case Else
                    Return False
            End Select
            Dim target As String = data.Replace("\"c, Path.DirectorySeparatorChar)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(Path.Combine(settings.localFolder, source), target, True)
            Return True
        End Function
    End Class

End Namespace
