Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Windows.Forms
Imports MaintenanceButton
Imports Xunit

' The tests share the working folder and the settings path of the process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test works on a copy of the sample installation (stubs/sample) in a new folder, which is
''' also the working folder, as in the README's start command.
''' </summary>
Public Class FrmMainTests
    Implements IDisposable

    ''' <summary>
    ''' The temporary installation used by this test only. The constructor fills it with the sample
    ''' files, and Dispose removes it with everything in it.
    ''' </summary>
    Private ReadOnly folder As String
    ''' <summary>
    ''' Stays Nothing unless the test calls Open, so Dispose disposes a window only if one was made.
    ''' </summary>
    Private form As frmMain

    Public Sub New()
        ' The GUID in "N" format is 32 hex digits without dashes, so each test gets a folder name
        ' of its own.
        folder = Path.Combine(Path.GetTempPath(), "mb-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' Directory.GetFiles lists only the top level of the sample folder next to the test
        ' assembly, so sample subfolders are not copied.
        For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample"))
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        ' The variable is process-wide and is inherited by the program started in
        ' ExitLogsAndEndsTheProgram. Every reader of the settings path therefore gets this test's
        ' copy, which SetDBType may edit.
        Environment.SetEnvironmentVariable("DOTNETTOOLS_INI", Path.Combine(folder, "settings.ini"))
        Environment.CurrentDirectory = folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then form.Dispose()
        ' Leaves the folder before the recursive delete, so the next test does not start in a
        ' removed working folder.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(folder, True)
    End Sub

    Private Sub Open()
        ' Show raises the form's Load. DoEvents then handles the queued window messages, so the
        ' controls are in their loaded state before a test reads them.
        form = New frmMain
        form.Show()
        Application.DoEvents()
    End Sub

    Private Function Find(Of T As Control)(ByVal name As String) As T
        ' Searches nested containers too and takes the first match. An unknown name fails with
        ' IndexOutOfRangeException on the empty result; a control of another type fails with
        ' InvalidCastException.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Clicks the button once the window lets it be used.</summary>
    Private Sub Press(ByVal name As String)
        Dim button As Button = Find(Of Button)(name)
        Dim endTime As Date = Now.AddSeconds(10)
        ' CanSelect stays false while the button is disabled or hidden. PerformClick does nothing
        ' on such a button, so messages are pumped for up to 10 seconds to let the form enable it.
        Do Until button.CanSelect Or Now > endTime
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        button.PerformClick()
    End Sub

    ''' <summary>
    ''' The file's content is its own relative path. Its last write time is set to age days before
    ''' now, e.g. age 20 gives now minus 20 days; the default 0 leaves it at now.
    ''' </summary>
    Private Sub WriteFile(ByVal relativePath As String, Optional ByVal age As Integer = 0)
        Dim file As String = Path.Combine(folder, relativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, relativePath)
        IO.File.SetLastWriteTime(file, Now.AddDays(-age))
    End Sub

    Private Sub SetDBType(ByVal dbType As Integer)
        Dim settings As String = Path.Combine(folder, "settings.ini")
        ' A plain text replacement that relies on the copied settings.ini containing "DBType=1".
        ' Without that text the file is written back unchanged.
        IO.File.WriteAllText(settings, IO.File.ReadAllText(settings).Replace("DBType=1", "DBType=" & dbType))
    End Sub

    Private Function Log() As String
        Dim file As String = Path.Combine(folder, "MaintenanceButton.log")
        ' Gives an empty string before the program has written its log, so Assert.Contains fails
        ' on the text instead of throwing.
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>An installation with every piece; AME\old.log is 20 days old, OPC.log 30.</summary>
    Private Sub WriteInstallation()
        For Each piece As String In {"AME/new.log", "media/pic.png", "media/bin/tool.bin", "import.log", "HR.mdb", "HR.xls", "Reports/r1.txt", "BackupEVT.xml", "Backup/BackupEVT1.xml"}
            WriteFile(piece)
        Next
        WriteFile("AME/old.log", 20)
        ' BackupArchivesTheCheckedPieces expects OPC.log in the archive at the default day count
        ' while the younger old.log stays out. Day count 0 brings old.log in as well.
        WriteFile("AME/OPC.log", 30)
    End Sub

    ''' <summary>Presses Backup and gives the archive's files, relative to the installation.</summary>
    Private Function BackupEntries() As String()
        ' The archive is opened as soon as the click returns, so this relies on the backup being
        ' finished within the click.
        Press("btnBackup")
        ' Entry names hold the absolute installation path without its leading slash. For example,
        ' for folder "/tmp/mb-1a2b" the entry "tmp/mb-1a2b/HR.mdb" becomes "HR.mdb".
        Dim prefix As String = folder.TrimStart("/"c) & "/"
        Using archive As ZipArchive = ZipFile.OpenRead(ArchivePath())
            ' Folder entries end with "/" and are dropped. The ordinal sort puts capitals first,
            ' which is why "AME/OPC.log" comes before "AME/new.log" and "Reports/r1.txt" before
            ' "import.log".
            Return archive.Entries.Select(Function(entry) entry.FullName.Replace(prefix, "")).Where(Function(name) Not name.EndsWith("/")).OrderBy(Function(name) name, StringComparer.Ordinal).ToArray()
        End Using
    End Function

    Private Function ArchivePath() As String
        ' The text box shows the path with backslashes; replacing them gives a path that opens
        ' here and compares with folder & "/Backup/...".
        Return Find(Of TextBox)("txtBoxFilePath").Text.Replace("\", "/")
    End Function

    <Fact>
    Public Sub StartShowsTheTranslatedWindowAndTheDefaultArchive()
        Open()

        Dim version As Version = GetType(frmMain).Assembly.GetName().Version
        ' Only Major.Minor.Build of the assembly version appear in the caption; the revision is
        ' left out.
        Assert.Equal("Save files Version " & version.Major & "." & version.Minor & "." & version.Build, form.Text)
        Assert.Equal("Error files. Number of days:", Find(Of CheckBox)("chkAme").Text)
        Assert.Equal("Save as ...", Find(Of Label)("lblSaveAs").Text)
        Assert.Matches("^" & folder & "\\Backup\\backup_\d+_\d+\.zip$", Find(Of TextBox)("txtBoxFilePath").Text)
        ' Visible with the sample's database type, unlike after SetDBType(2).
        Assert.True(Find(Of CheckBox)("chkJournalFiles").Visible)
        Assert.Contains("Starting Saving Error Files Utility", Log())
    End Sub

    <Fact>
    Public Sub AdvancedEnablesThePiecesAndDefaultDisablesThem()
        Open()
        Dim pieces As GroupBox = Find(Of GroupBox)("gboxAdvanced")

        Find(Of RadioButton)("rbtnAdvanced").Checked = True
        Assert.True(pieces.Enabled)
        Find(Of RadioButton)("rbtnDefault").Checked = True
        Assert.False(pieces.Enabled)
    End Sub

    <Fact>
    Public Sub ErrorFilesBoxEnablesTheDayCount()
        Open()
        ' A child of a disabled group reports Enabled as False whatever its own setting, so the
        ' group is enabled first.
        Find(Of RadioButton)("rbtnAdvanced").Checked = True
        Dim errorFiles As CheckBox = Find(Of CheckBox)("chkAme")

        errorFiles.Checked = False
        Assert.False(Find(Of NumericUpDown)("NumericUpDown1").Enabled)
        Assert.False(Find(Of Label)("lblAmeDays").Enabled)
        errorFiles.Checked = True
        Assert.True(Find(Of NumericUpDown)("NumericUpDown1").Enabled)
        Assert.True(Find(Of Label)("lblAmeDays").Enabled)
    End Sub

    <Fact>
    Public Sub BrowseOpensInTheBackupFolderAndTakesTheChosenPath()
        ' Made before Open so the dialog has the Backup folder to open in.
        Directory.CreateDirectory(Path.Combine(folder, "Backup"))
        Open()
        Dim defaultName As String = Path.GetFileName(ArchivePath())
        ' Stays Nothing if the dialog never shows; the Replace in the first assertion then throws.
        Dim shownName As String = Nothing
        ' The dialog is modal: a timer of the form's thread answers it.
        Dim answer As New Timer With {.Interval = 500}
        ' Each tick looks for a second open form. Until the dialog appears it returns, and the
        ' timer fires again every 500 ms.
        AddHandler answer.Tick, Sub()
                                    Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(open) open IsNot form)
                                    If dialog Is Nothing Then Return
                                    ' Stopped before answering, so the dialog is answered once
                                    ' even if closing it takes longer than one interval.
                                    answer.Stop()
                                    Dim controls As Control() = AllControls(dialog).ToArray()
                                    ' The dialog is itself a form in Application.OpenForms, so its
                                    ' controls can be walked. The file name field is the combo box
                                    ' holding the proposed ".zip" name.
                                    Dim fileName As ComboBox = controls.OfType(Of ComboBox)().First(Function(box) box.Text.EndsWith(".zip"))
                                    shownName = fileName.Text
                                    fileName.Text = "chosen.zip"
                                    controls.OfType(Of Button)().First(Function(button) button.Text = "Save").PerformClick()
                                End Sub
        answer.Start()

        ' Does not return until Save closes the dialog, since PerformClick runs the handler that
        ' shows it.
        Press("btnBrowse")

        Assert.Equal(defaultName, Path.GetFileName(shownName.Replace("\", "/")))
        ' The chosen name lands in the Backup folder, which shows the dialog opened there.
        Assert.Equal(folder & "/Backup/chosen.zip", ArchivePath())
    End Sub

    ''' <summary>
    ''' Depth first: each control is yielded before its own children, to any depth.
    ''' </summary>
    Private Shared Iterator Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each grandChild As Control In AllControls(child)
                Yield grandChild
            Next
        Next
    End Function

    <Fact>
    Public Sub BackupArchivesTheCheckedPiecesAndThenDeletesTheServiceBackups()
        WriteInstallation()
        Open()

        Dim entries As String() = BackupEntries()

        ' media/bin/tool.bin and AME/old.log are left out. The two .mdb files under Backup come
        ' from the database backup; the test does not write them.
        Assert.Equal({"AME/OPC.log", "AME/new.log", "Backup/BackupEVT1.xml", "Backup/JournalBackup.mdb", "Backup/MainDBbackup.mdb", "BackupEVT.xml", "HR.mdb", "HR.xls", "Reports/r1.txt", "import.log", "media/pic.png"}, entries)
        Assert.Equal("Backup completed successfully", Find(Of Label)("lblStatusText").Text)
        Assert.True(Find(Of Button)("btnBackup").Enabled)
        Assert.True(Find(Of Button)("btnExit").Enabled)
        ' The database backup files are archived and then deleted from the folder.
        Assert.False(IO.File.Exists(Path.Combine(folder, "Backup/MainDBbackup.mdb")))
        Assert.False(IO.File.Exists(Path.Combine(folder, "Backup/JournalBackup.mdb")))
    End Sub

    <Fact>
    Public Sub BackupTakesTheWholeErrorFolderWhenTheDayCountIsZeroAndLeavesUncheckedPiecesOut()
        WriteInstallation()
        Open()
        Find(Of NumericUpDown)("NumericUpDown1").Value = 0
        ' Set without choosing Advanced, since code can change Checked on a disabled control.
        For Each piece As String In {"chkDataBase", "chkGraphic", "chkImport", "chkReports"}
            Find(Of CheckBox)(piece).Checked = False
        Next

        Dim entries As String() = BackupEntries()

        ' The journal box stays checked.
        Assert.Equal({"AME/OPC.log", "AME/new.log", "AME/old.log", "Backup/BackupEVT1.xml", "Backup/JournalBackup.mdb", "BackupEVT.xml"}, entries)
    End Sub

    <Fact>
    Public Sub OtherDatabaseTypesSaveTheBakBackupWithoutJournal()
        ' Comes before Open, so Load sees the new database type.
        SetDBType(2)
        Open()

        Assert.False(Find(Of CheckBox)("chkJournalFiles").Visible)
        ' Load's remote-server check needs an OleDbConnection, which Mono cannot make.
        Assert.Contains("Fatal Error:Object reference not set", Log())
        ' No installation files are written in this test, so only the database backup is archived.
        Assert.Equal({"Backup/MainDBbackup.bak"}, BackupEntries())
    End Sub

    <Fact>
    Public Sub BackupWithoutZipReportsItAndWritesNoArchive()
        IO.File.Delete(Path.Combine(folder, "zip.exe"))
        Open()

        Press("btnBackup")

        Assert.Contains("Zip.exe not found!", Log())
        ' No Backup folder is left, so the check for zip.exe happens before the folder is made.
        Assert.False(Directory.Exists(Path.Combine(folder, "Backup")))
    End Sub

    <Fact>
    Public Sub ExitLogsAndEndsTheProgram()
        ' A caption of its own tells this program's window from any other.
        Dim texts As String = Path.Combine(folder, "Translation.txt")
        ' Translation.txt is tab separated. Only text following a tab is replaced, so the caption
        ' becomes "Exit test Version ...".
        IO.File.WriteAllText(texts, IO.File.ReadAllText(texts).Replace(vbTab & "Save files", vbTab & "Exit test"))
        ' A separate process lets the program's own exit be observed. It runs with the test folder
        ' as working folder and inherits this process's environment, DOTNETTOOLS_INI included.
        Dim program As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MaintenanceButton.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = folder}
        ' MONO_IOMAP=all makes Mono ignore case and accept backslashes in file paths.
        program.EnvironmentVariables("MONO_IOMAP") = "all"
        Using running As Process = Process.Start(program)
            ' Once Load has set the caption, Tab moves the focus from Backup to Exit and Space presses it.
            Process.Start("xdotool", "search --sync --onlyvisible --name ""^Exit test Version"" windowfocus --sync %1 sleep 1 key Tab space")
            Assert.True(running.WaitForExit(30000))
            Assert.Equal(0, running.ExitCode)
        End Using
        ' The child writes its log into the same test folder.
        Assert.Contains("Closing Saving Error Files Utility", Log())
    End Sub
End Class
