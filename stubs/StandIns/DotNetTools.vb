' Stand-in for the DotNetTools library that frmMain imports: settings (Ini), texts (Translation)
' and helpers (WELDAVIKUtils). Only the members frmMain calls.
' Settings are "key=value" lines in a plain file: the one that the environment setting
' DOTNETTOOLS_INI names, else settings.ini in the working folder. A relative localFolder or
' reportFolder is taken from the settings file's own folder.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms

Namespace DotNetTools

    Public Class Ini
        Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly folder As String

        Public Sub New()
            Dim file As String = Environment.GetEnvironmentVariable("DOTNETTOOLS_INI")
            If String.IsNullOrEmpty(file) Then file = Path.Combine(Environment.CurrentDirectory, "settings.ini")
            folder = Path.GetDirectoryName(Path.GetFullPath(file))
            For Each line As String In System.IO.File.ReadAllLines(file)
                Dim pos As Integer = line.IndexOf("="c)
                If pos > 0 Then values(line.Substring(0, pos).Trim()) = line.Substring(pos + 1).Trim()
            Next
        End Sub

        ''' <summary>The setting's text, or "" when the file lacks it.</summary>
        Friend Function Value(ByVal key As String) As String
            Dim text As String = ""
            values.TryGetValue(key, text)
            Return text
        End Function

        Private Function FolderValue(ByVal key As String) As String
            Return Path.GetFullPath(Path.Combine(folder, Value(key)))
        End Function

        Public ReadOnly Property localFolder() As String
            Get
                Return FolderValue("localFolder")
            End Get
        End Property

        Public ReadOnly Property reportFolder() As String
            Get
                Return FolderValue("reportFolder")
            End Get
        End Property

        Public ReadOnly Property ConnectionString() As String
            Get
                Return Value("ConnectionString")
            End Get
        End Property

        Public ReadOnly Property ParamConnectionString() As String
            Get
                Return Value("ParamConnectionString")
            End Get
        End Property

        Public ReadOnly Property DBType() As Integer
            Get
                Return CInt(Value("DBType"))
            End Get
        End Property

        Public ReadOnly Property Language() As String
            Get
                Return Value("Language")
            End Get
        End Property

        Public ReadOnly Property appName() As String
            Get
                Return Value("appName")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Texts from Translation.txt in the local folder, one per line: form, key, language and text,
    ''' separated by tabs.
    ''' </summary>
    Public Class Translation
        Private ReadOnly texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly language As String

        Public Sub New(ByVal connection As OleDb.OleDbConnection, ByVal language As String, ByVal appName As String)
            Me.language = language
            For Each line As String In File.ReadAllLines(Path.Combine(New Ini().localFolder, "Translation.txt"))
                Dim cells() As String = line.Split(ControlChars.Tab)
                If cells.Length = 4 Then texts(cells(0) & "|" & cells(1) & "|" & cells(2)) = cells(3)
            Next
        End Sub

        Public Function GetString(ByVal key As String, ByVal kind As String, ByVal defaultText As String, ByVal form As String) As String
            Dim text As String = Nothing
            If texts.TryGetValue(form & "|" & key & "|" & language, text) Then Return text
            Return defaultText
        End Function
    End Class

    Public Class WELDAVIKUtils
        Public Sub New(ByVal errorChannel As WELDAVIKComOperLib.WELDAVIKComOper.WELDAVIKComOper)
        End Sub

        ''' <summary>Appends a time-stamped line to &lt;appName&gt;.log in the local folder.</summary>
        Public Shared Sub AddLog(ByVal text As String)
            Dim settings As New Ini
            File.AppendAllText(Path.Combine(settings.localFolder, settings.appName & ".log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text & Environment.NewLine)
        End Sub

        ''' <summary>Waits while the windows keep handling their messages.</summary>
        Public Shared Sub Pause(ByVal seconds As Integer)
            Dim endTime As Date = Now.AddSeconds(seconds)
            Do While Now < endTime
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
        End Sub

        ''' <summary>
        ''' True while a process of that name runs, named as Windows names it: the program's file name
        ''' without ".exe". The kernel's name (/proc/&lt;id&gt;/comm) is read, as Mono names a script by its
        ''' interpreter. Mono returns from starting a process before the child takes its name, so a
        ''' miss is looked at once more 100 ms later.
        ''' </summary>
        Public Shared Function IsProcessAlreadyLoaded(ByVal name As String) As Boolean
            For attempt As Integer = 1 To 2
                For Each running As Process In Process.GetProcesses()
                    Try
                        If String.Equals(Path.GetFileNameWithoutExtension(File.ReadAllText("/proc/" & running.Id & "/comm").Trim()), name, StringComparison.OrdinalIgnoreCase) Then Return True
                    Catch ex As IOException
                        ' The process has ended meanwhile.
                    End Try
                Next
                If attempt = 1 Then Threading.Thread.Sleep(100)
            Next
            Return False
        End Function
    End Class

End Namespace
