' Builds a zip archive of chosen data (a fresh database or journal backup, the media folder,
' import files, the reports folder, AME files and backup event files) by assembling a command line
' for an external zip.exe and shelling it. Load reads the Ini settings, fixes the local folder,
' proposes a timestamped archive path, opens two OLE DB connections and translates the captions.
' The backup click calls RequestBackupFile, which asks another process through objSpread to write
' the backup file and polls until it appears. It then calls GetDaysListForZip to pick AME files by
' age, runs zip, waits until no "zip" process remains, and deletes the temporary backup files.
' Paths are quoted by replacing the local folder prefix with a quoted copy and unquoted the same
' way before deletion; most handlers report exceptions through objComOper.SendErrorToAm5 instead
' of letting them escape.
Imports System.Windows.Forms
Imports System.Data.Odbc
Imports DotNetTools
Imports System.IO
Imports WELDAVIKComOperLib.WELDAVIKComOper
Imports DDSMDBDataLib.DDSMDBData
Imports WELDAVIKSpreadLib.WELDAVIKSpread


Public Class frmMain


    ''' <summary>
    ''' Chooses both the fixed backup file name and the message RequestBackupFile sends: DataBase
    ''' sends "SaveDatabase" and Journal sends "SaveJournal".
    ''' </summary>
    Private Enum BackupTypes
        DataBase = 1
        Journal = 2
    End Enum

    ''' <summary>
    ''' When a day filter is used, this log is appended to the AME list even if it is older than the
    ''' cut-off, unless the list already contains the name (a substring test).
    ''' </summary>
    Private Const OPC_LOG As String = "OPC.log"
    Private Const BACKUP_EVT_ORIGINAL As String = "BackupEVT.xml"
    ''' <summary>
    ''' The wildcard goes unexpanded into the command line, so zip.exe itself does the matching
    ''' inside the Backup folder.
    ''' </summary>
    Private Const BACKUP_EVT_FILES As String = "BackupEVT*.*"
    ''' <summary>
    ''' These names are fixed, so RequestBackupFile deletes any earlier copy before each request;
    ''' otherwise the wait loop would find the old file at once.
    ''' </summary>
    Private Const JOURNAL_BACKUP_FILE As String = "JournalBackup.mdb"
    Private Const ACCESS_DATA_BASE_BKUP_FILE_NAME As String = "MainDBbackup.mdb"
    Private Const SQL_DATA_BASE_BKUP_FILE_NAME As String = "MainDBbackup.bak"
    ''' <summary>
    ''' Has backslashes on both sides because am5Folder has its trailing backslash removed in Load
    ''' and LOG_FILE_NAME has none.
    ''' </summary>
    Private Const LOG_FILE_Directory As String = "\Backup\"
    Private Const LOG_FILE_NAME As String = "backup"
    Private Const STARTING_LOG As String = "Starting Saving Error Files Utility ... "
    Private Const CLOSING_LOG As String = "Closing Saving Error Files Utility ... "
    ''' <summary>
    ''' RequestBackupFile pauses one second per loop pass, so this count is also the number of
    ''' passes before it gives up.
    ''' </summary>
    Private Const MAX_SECONDS_TO_WAIT As Integer = 600  ' 600 sec. is wait for 10 munutes maximum
    ''' <summary>
    ''' """" in VB is a single double-quote character, used to wrap paths that may contain spaces on
    ''' the zip command line.
    ''' </summary>
    Private Const APOSTROPHE_STR As String = """"

    ''' <summary>
    ''' Despite the upper-case names these are not constants: TranslateMe fills them from the
    ''' translation table, and they stay Nothing until it has run.
    ''' </summary>
    Private FORM_CAPTION As String
    Private APPLICATION_VERSION As String
    Private PRESS_BACKUP As String
    Private SAVING_FILES_PLEASE_WAIT As String
    Private BACKUP_COMPLETED_SUCCESSFULLY As String
    Private SAVE_AS As String
    Private SQL_SERVER_IS_ON_DIFFERENT_MACHINE As String
    Private DB_SAVE_OPERATION_FAILED As String

    ''' <summary>
    ''' Holds the Ini local folder with any trailing backslash removed; it is the root for zip.exe,
    ''' AME, Backup and media paths and the exact substring that gets swapped for its quoted form.
    ''' </summary>
    Private objIniLocalFolder As String
    ''' <summary>
    ''' Main connection; Load reads its DataSource, and RequestBackupFile closes it before every
    ''' backup request.
    ''' </summary>
    Private uniqueConnection As OleDb.OleDbConnection
    ''' <summary>
    ''' Parameter connection, which TranslateMe needs, so it must be open before TranslateMe is
    ''' called.
    ''' </summary>
    Private uniqueConnectionParam As OleDb.OleDbConnection
    Private objDB As WELDAVIKGenericDB
    Private objIni As Ini
    ''' <summary>
    ''' Falls back to the current directory when the Ini local folder is empty; it is used only to
    ''' build the default archive name.
    ''' </summary>
    Private am5Folder As String
    ''' <summary>
    ''' Full path without extension, e.g. am5Folder "C:\X" gives
    ''' "C:\X\Backup\backup_&lt;date&gt;_&lt;time&gt;", to which ".zip" is added.
    ''' </summary>
    Private fileNameWithoutExt As String
    ''' <summary>
    ''' Passed as the context argument to SendErrorToAm5; btnBackup_Click sets it once at its start,
    ''' so helpers it calls report under its name.
    ''' </summary>
    Private weldavikErrContext As String
    Private messageWELDAVIKErrContext As String

    Private objComOper As WELDAVIKComOper
    Private objSpread As WELDAVIKSpread
    Private objUtils As WELDAVIKUtils

    '** Write to debug string
    Public Declare Sub OutputDebugString Lib "kernel32" Alias "OutputDebugStringA" (ByVal lpBuffer As String)

    ''' <summary>
    ''' True only for DBType 2 when the main connection's DataSource string differs exactly from the
    ''' computer name; RequestBackupFile then writes the backup next to the chosen archive instead
    ''' of in the local Backup folder.
    ''' </summary>
    Private IsSQLServerOnDifferentMachine As Boolean

    ''' <summary>
    ''' Sets up the form in a fixed order: folders and names first, then the helper objects and
    ''' connections, then translations, which the caption and labels depend on.
    ''' </summary>
    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Dim backupStr, timeStr, currentDate As String
        Dim ErrWIcon As Exception
        Dim appVersionFormattedStr As String
        Dim version As System.Version
        Dim versionMinor As Integer
        Dim versionMajor As Integer
        Dim versionBuild As Integer

        Try
            objComOper = New WELDAVIKComOper(Nothing)
            objIni = New Ini
            'Get local folder
            objIniLocalFolder = objIni.localFolder
            ' Removes one trailing backslash so later "\..." joins do not double it, e.g. "C:\AM\"
            ' becomes "C:\AM".
            If objIniLocalFolder.EndsWith("\") Then
                objIniLocalFolder = objIniLocalFolder.Substring(0, objIniLocalFolder.Length - 1)
            End If
            If objIniLocalFolder = "" Then
                am5Folder = Environment.CurrentDirectory
            Else
                am5Folder = objIniLocalFolder
            End If
            ' Only ':' and '/' are removed, which makes a time such as 14:05:09 read "140509";
            ' separators from other cultures pass through unchanged.
            timeStr = Now.ToLongTimeString.Replace(":", "")
            currentDate = Now.ToShortDateString.Replace("/", "")
            backupStr = currentDate & "_" & timeStr
            fileNameWithoutExt = am5Folder & LOG_FILE_Directory & LOG_FILE_NAME & "_" & backupStr

            '*** Create active objects  ***
            objUtils = New WELDAVIKUtils(objComOper)
            objSpread = New WELDAVIKSpread(objComOper)

            'Set Icon 
            Try
                ' A missing or bad icon file is ignored and the form keeps its default icon.
                Me.Icon = New System.Drawing.Icon(objIniLocalFolder & "\Media\Bin\612_SaveErrorFiles.ico")
            Catch ErrWIcon
                'OK there is no icon file
            End Try

            ' Create new WELDAVIKGenericDB object
            objDB = New WELDAVIKGenericDB(objComOper)
            ' Both connections must be open before TranslateMe, which reads the parameter
            ' connection.
            uniqueConnection = objDB.OpenConnection(objIni.ConnectionString)
            uniqueConnectionParam = objDB.OpenConnection(objIni.ParamConnectionString)

            ' TranslateMe also sets Me.Text, but the caption is rebuilt below from FORM_CAPTION,
            ' so that value is replaced.
            TranslateMe()

            version = My.Application.Info.Version
            versionBuild = version.Build
            versionMinor = version.Minor
            versionMajor = version.Major
            appVersionFormattedStr = versionMajor & "." & versionMinor & "." & versionBuild

            'Set form caption
            Me.Text = FORM_CAPTION
            Me.Text = Me.Text & " " & APPLICATION_VERSION & " " & appVersionFormattedStr

            lblSaveAs.Text = SAVE_AS

            ' Adding starting log into the AddLog file ...
            WELDAVIKUtils.AddLog(STARTING_LOG)

            ' The journal option applies only to DBType 1; btnBackup_Click checks DBType again as
            ' well, so the journal is requested only for that type.
            chkJournalFiles.Visible = (objIni.DBType = 1)

            txtBoxFilePath.Text = fileNameWithoutExt & ".zip"

            ' Is computed once here; RequestBackupFile reads it on each backup to choose the
            ' output folder.
            IsSQLServerOnDifferentMachine = (objIni.DBType = 2 AndAlso uniqueConnection.DataSource <> My.Computer.Name)
            If IsSQLServerOnDifferentMachine Then
                MsgBox(SQL_SERVER_IS_ON_DIFFERENT_MACHINE, MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            ' Nothing here means the WELDAVIKComOper constructor failed, which leaves no error
            ' channel but a message box.
            If objComOper Is Nothing Then
                MsgBox("WELDAVIKComOper failure!")
            Else
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), "Fatal Error:" & ex.Message, weldavikErrContext)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reached only from btnExit_Click; End stops the whole application at once, so nothing after
    ''' the log call runs.
    ''' </summary>
    Private Sub Form_Unload()
        Try
            ' Unload the Save Errors form

            ' Adding closing log into the AddLog file ...
            WELDAVIKUtils.AddLog(CLOSING_LOG)

            End
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Also fires when this radio button loses its check, so reading sender.Checked disables the
    ''' advanced group in that case.
    ''' </summary>
    Private Sub rbtnAdvanced_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtnAdvanced.CheckedChanged
        Try
            'Advanced frame will be enabled only if Advanced radio button is checked
            gboxAdvanced.Enabled = CType(sender, RadioButton).Checked
        Catch ex As Exception
                weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
                objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Because Load already stripped the trailing backslash, the second branch normally applies.
    ''' The chosen path is only stored in the text box, which the backup click and RequestBackupFile
    ''' read later.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Try
            Dim objSaveFileDialog As SaveFileDialog
            objSaveFileDialog = New SaveFileDialog
            If objIniLocalFolder.EndsWith("\") Then
                objSaveFileDialog.InitialDirectory = objIniLocalFolder & "Backup"
            Else
                objSaveFileDialog.InitialDirectory = objIniLocalFolder & "\Backup"
            End If
            objSaveFileDialog.FileName = fileNameWithoutExt & ".zip"
            If objSaveFileDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                txtBoxFilePath.Text = objSaveFileDialog.FileName
            End If
        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one backup end to end: it requests the backup files, builds the file list, runs zip and
    ''' waits for it, then deletes the temporary files. It returns early without touching the UI
    ''' when zip.exe is missing.
    ''' </summary>
    Private Sub btnBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackup.Click
        Dim NumOfAMEDays As Integer
        Dim AmeFileList, ZipFileList, MediaFileList, ImportFileList, ReportsList, FileList As String
        Dim BackupMdbFileName, AmeFolder, JournalFileName As String
        Dim ZipStr As String
        Dim EvtFiles As String
        Dim amLocalFolderWithQuotes As String

        Try

            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name

            If Not File.Exists(objIniLocalFolder & "\zip.exe") Then
                objComOper.SendErrorToAm5("0", "Zip.exe not found!", weldavikErrContext)
                Exit Sub
            End If

            ' Doing a backup...
            AmeFileList = ""
            ZipFileList = ""
            AmeFolder = ""
            MediaFileList = ""
            ImportFileList = ""
            ReportsList = ""
            BackupMdbFileName = ""
            JournalFileName = ""
            ' Replacing objIniLocalFolder with this turns C:\AM\Backup\x.mdb into
            ' "C:\AM"\Backup\x.mdb; the quote closes after the folder and the rest follows
            ' unquoted.
            amLocalFolderWithQuotes = APOSTROPHE_STR & objIniLocalFolder & APOSTROPHE_STR
            ' The button stays disabled until the end of the Try block, which prevents a second
            ' run while zip is working.
            CType(sender, Button).Enabled = False
            lblStatusText.Text = SAVING_FILES_PLEASE_WAIT

            If chkDataBase.Checked Then
                ' RequestBackupFile returns "" on failure; Replace leaves "" unchanged, so the
                ' item drops out of FileList.
                BackupMdbFileName = RequestBackupFile(BackupTypes.DataBase)
                BackupMdbFileName = BackupMdbFileName.Replace(objIniLocalFolder, amLocalFolderWithQuotes)
            End If

            If objIni.DBType = 1 AndAlso chkJournalFiles.Checked Then
                JournalFileName = RequestBackupFile(BackupTypes.Journal)
                JournalFileName = JournalFileName.Replace(objIniLocalFolder, amLocalFolderWithQuotes)
            End If

            ' Get the file list of 'Num of days'
            If chkAme.Checked AndAlso (NumericUpDown1.Text <> "") Then
                NumOfAMEDays = NumericUpDown1.Text
                If NumOfAMEDays > 0 Then
                    GetDaysListForZip(AmeFileList, NumOfAMEDays)
                    If AmeFileList.Contains(OPC_LOG) = False Then
                        AmeFileList = AmeFileList & " " & objIniLocalFolder & "\AME\" & OPC_LOG
                    End If
                    AmeFileList = AmeFileList.Replace(objIniLocalFolder, amLocalFolderWithQuotes)
                End If
            End If

            ' The whole archive path is quoted because, unlike the other items, it need not start
            ' with the local folder.
            ZipFileList = txtBoxFilePath.Text
            ZipFileList = APOSTROPHE_STR & ZipFileList & APOSTROPHE_STR

            ' Get the file list of 'Media'
            If chkGraphic.Checked Then
                ' zip's -r flag takes this folder recursively; its bin subfolder is excluded
                ' further down.
                MediaFileList = amLocalFolderWithQuotes & "\media"
            End If

            If chkImport.Checked Then
                ' Ends with a space, and the join below adds another, which the command line
                ' tolerates.
                ImportFileList = amLocalFolderWithQuotes & "\import.log " & amLocalFolderWithQuotes & "\HR.mdb " & amLocalFolderWithQuotes & "\HR.xls "
            End If

            If chkReports.Checked Then
                ' The reports folder comes from the Ini and is quoted as a whole for the same
                ' reason as the archive path.
                ReportsList = APOSTROPHE_STR & objIni.reportFolder & APOSTROPHE_STR
            End If

            ' Set the AME folder.
            If chkAme.Checked Then
                ' With a day count the filtered file list is used; with 0 the whole AME folder is
                ' zipped recursively.
                If NumOfAMEDays > 0 Then
                    AmeFolder = AmeFileList
                Else
                    AmeFolder = amLocalFolderWithQuotes & "\AME"
                End If
            End If

            ' Create and ZIP file.
            FileList = (If(BackupMdbFileName = "", "", BackupMdbFileName & " ")) & _
                        (If(JournalFileName = "", "", JournalFileName & " ")) & _
                        (If(MediaFileList = "", "", MediaFileList & " ")) & _
                        (If(ImportFileList = "", "", ImportFileList & " ")) & _
                        (If(ReportsList = "", "", ReportsList & " ")) & _
                        (If(AmeFolder = "", "", AmeFolder & " "))

            ' The event files are added whatever is checked, so FileList is never empty below and
            ' zip always runs.
            EvtFiles = amLocalFolderWithQuotes & "\" & BACKUP_EVT_ORIGINAL
            EvtFiles = EvtFiles & " " & amLocalFolderWithQuotes & "\Backup\" & BACKUP_EVT_FILES

            FileList = FileList & " " & EvtFiles

            OutputDebugString("Before zip shell ..." & vbCrLf)
            If FileList IsNot Nothing AndAlso FileList <> "" Then
                ' Example command: zip.exe -r "D:\Out\b.zip" "C:\AM"\media "C:\AM"\BackupEVT.xml
                ' ... with -x "C:\AM"\media\bin\*.* appended when media is included.
                ZipStr = "zip.exe -r " & ZipFileList & " " & FileList
                If chkGraphic.Checked Then
                    Dim bin As String
                    bin = MediaFileList & "\bin\*.*"
                    ZipStr = ZipStr & " -x " & bin
                End If

                OutputDebugString("Zip Command = " & ZipStr & vbCrLf)

                ' Exit and the window close box are disabled so the form stays open while zip
                ' runs.
                btnExit.Enabled = False
                ControlBox = False
                ' A small pause is needed to refresh the X button
                WELDAVIKUtils.Pause(1)
                ' Shell returns as soon as zip starts, so the loop below is what actually waits
                ' for it to finish.
                Shell(ZipStr)
            End If
            ' Polls every 5 seconds by process name, so any process named "zip", even one started
            ' elsewhere, keeps this loop waiting.
            Do While (WELDAVIKUtils.IsProcessAlreadyLoaded("zip"))
                WELDAVIKUtils.Pause(5)
            Loop
            lblStatusText.Text = BACKUP_COMPLETED_SUCCESSFULLY
            btnExit.Enabled = True
            ControlBox = True
            ' Delete the backup file.
            If chkDataBase.Checked AndAlso BackupMdbFileName <> "" Then
                ' The quoting is undone to get the real path, and this runs only after zip has
                ' finished with the file. A failed request left no file to delete.
                BackupMdbFileName = BackupMdbFileName.Replace(amLocalFolderWithQuotes, objIniLocalFolder)
                File.Delete(BackupMdbFileName)
            End If
            ' Deletes the journal copy under the same conditions that requested it, after zip has
            ' finished with it.
            If objIni.DBType = 1 AndAlso chkJournalFiles.Checked AndAlso JournalFileName <> "" Then
                JournalFileName = JournalFileName.Replace(amLocalFolderWithQuotes, objIniLocalFolder)
                File.Delete(JournalFileName)
            End If
            CType(sender, Button).Enabled = True
        Catch ex As Exception
            ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try

    End Sub

    ''' <summary>
    ''' Any exception raised before End is reported here with the current context.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Call Form_Unload()
        Catch ex As Exception
            ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Expects DDMMYYYY: characters 0-1 are the day, 2-3 the month and 4-7 the year; month "02"
    ''' becomes "Feb" and an unknown month such as "13" becomes "Err". Input shorter than 8
    ''' characters throws, which is reported, and the function returns Nothing.
    ''' </summary>
    Private Function ConvertToAm5DateFormat(ByVal strDate As String) As String
        Try
            ' Convert the date format from DDMMYYYY to DDMMMYYYY format.
            Dim yyyy, MMM, DD, MM As String

            MM = strDate.Substring(2, 2)
            Select Case MM

                ' Convert the date to AM5 format.
                Case "01"
                    MMM = "Jan"
                Case "02"
                    MMM = "Feb"
                Case "03"
                    MMM = "Mar"
                Case "04"
                    MMM = "Apr"
                Case "05"
                    MMM = "May"
                Case "06"
                    MMM = "Jun"
                Case "07"
                    MMM = "Jul"
                Case "08"
                    MMM = "Aug"
                Case "09"
                    MMM = "Sep"
                Case "10"
                    MMM = "Oct"
                Case "11"
                    MMM = "Nov"
                Case "12"
                    MMM = "Dec"
                Case Else
                    MMM = "Err"
            End Select
            DD = strDate.Substring(0, 2)
            yyyy = strDate.Substring(4, 4)
            ConvertToAm5DateFormat = DD & MMM & yyyy
        Catch ex As Exception
            ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
            ConvertToAm5DateFormat = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Appends matching files to the caller's string, each with a leading space, from the top level
    ''' of AME only. Age is Today (midnight) minus the last write time, rounded by CLng. With 1 day,
    ''' a file written yesterday at 18:00 gives 0.25, rounds to 0 and is kept; one written at 06:00
    ''' gives 0.75, rounds to 1 and is dropped. Files written today give negative ages and are
    ''' always kept.
    ''' </summary>
    Private Sub GetDaysListForZip(ByRef AmeFileList As String, ByVal NumOfAMEDays As Integer)
        Dim aStrArr() As String
        Dim inpFileName As String

        Try
            aStrArr = Directory.GetFiles(objIniLocalFolder & "\AME\")
            For Each inpFileName In aStrArr
                If CLng(Today.Subtract(File.GetLastWriteTime(inpFileName)).TotalDays) < NumOfAMEDays Then
                    AmeFileList = AmeFileList & " " & inpFileName
                End If
            Next inpFileName

        Catch ex As Exception
            ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the difference in seconds modulo the frequency and folds remainders above the window
    ''' back from the next multiple. For example, with frequency 3600 and window 10, a difference of
    ''' 3605 gives 5 and a difference of 3595 folds to 5, so both return True. A negative difference
    ''' keeps its sign under Mod and is handled by Math.Abs; an exception returns the default False.
    ''' </summary>
    Function RoughlyEquals(ByVal time As Date, ByVal timeWithWindow As Date, ByVal windowInSeconds As Integer, ByVal frequencyInSeconds As Integer) As Boolean
        Dim modResult As Long

        Try
            modResult = timeWithWindow.Subtract(time).TotalSeconds Mod frequencyInSeconds

            If modResult > windowInSeconds Then modResult = frequencyInSeconds - modResult
            RoughlyEquals = Math.Abs(modResult) < windowInSeconds
        Catch ex As Exception
            ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Function

    ''' <summary>
    ''' Each GetString takes a key, "Field", "" and a section; the "frmAbout", "frmSaveJournal" and
    ''' "All" sections reuse texts from other screens. If a call throws partway through, the later
    ''' controls and fields keep their old values.
    ''' </summary>
    Private Sub TranslateMe()
        Dim objTranslator As Translation

        Try
            objTranslator = New Translation(uniqueConnectionParam, objIni.Language, objIni.appName)

            Me.Text = objTranslator.GetString("MAINT_BUTTON_CAPTION", "Field", "", "MaintButton")
            rbtnDefault.Text = objTranslator.GetString("RADIO_BUTTON_DEFAULT", "Field", "", "MaintButton")
            rbtnAdvanced.Text = objTranslator.GetString("RADIO_BUTTON_ADVANCED", "Field", "", "MaintButton")
            chkDataBase.Text = objTranslator.GetString("CHECK_BOX_DATA_BASE", "Field", "", "MaintButton")
            chkAme.Text = objTranslator.GetString("CHECK_BOX_AME", "Field", "", "MaintButton")
            chkGraphic.Text = objTranslator.GetString("CHECK_BOX_GRAPHIC", "Field", "", "MaintButton")
            chkImport.Text = objTranslator.GetString("CHECK_BOX_IMPORT", "Field", "", "MaintButton")
            chkJournalFiles.Text = objTranslator.GetString("CHECK_BOX_JOURNAL", "Field", "", "MaintButton")
            chkReports.Text = objTranslator.GetString("CHECK_BOX_REPORTS", "Field", "", "MaintButton")
            lblAmeDays.Text = objTranslator.GetString("LABEL_AME_DAYS", "Field", "", "MaintButton")
            btnBackup.Text = objTranslator.GetString("BUTTON_BACKUP", "Field", "", "MaintButton")
            btnExit.Text = objTranslator.GetString("BUTTON_EXIT", "Field", "", "MaintButton")

            FORM_CAPTION = objTranslator.GetString("FORM_CAPTION", "Field", "", "MaintButton")
            APPLICATION_VERSION = objTranslator.GetString("lblVersion", "Field", "", "frmAbout")
            PRESS_BACKUP = objTranslator.GetString("PRESS_BACKUP", "Field", "", "MaintButton")
            SAVING_FILES_PLEASE_WAIT = objTranslator.GetString("SAVING_FILES_PLEASE_WAIT", "Field", "", "MaintButton")
            BACKUP_COMPLETED_SUCCESSFULLY = objTranslator.GetString("BACKUP_COMPLETED_SUCCESSFULLY", "Field", "", "MaintButton")
            SAVE_AS = objTranslator.GetString("Label1", "Field", "", "frmSaveJournal")
            SQL_SERVER_IS_ON_DIFFERENT_MACHINE = objTranslator.GetString("FullPath", "Field", "", "All")
            DB_SAVE_OPERATION_FAILED = objTranslator.GetString("DBSaveNotOK", "Field", "", "All")

        Catch ex As Exception
            weldavikErrContext = messageWELDAVIKErrContext & System.Reflection.MethodBase.GetCurrentMethod().Name
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the text whenever it is not numeric, leaving an empty box rather than a bad number.
    ''' </summary>
    Private Sub tboxNumOfDays_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim tbox As TextBox = CType(sender, TextBox)
            If Not IsNumeric(tbox.Text) Then
                tbox.Text = ""
            End If
        Catch ex As Exception
                ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the full path of a newly written backup file, or "" after any failure (send refused,
    ''' file not created in time, or an exception); every failure is reported and logged. It blocks
    ''' the caller for up to MAX_SECONDS_TO_WAIT seconds.
    ''' </summary>
    Private Function RequestBackupFile(ByVal BackupType As BackupTypes) As String
        Dim bkupFileName, fileName As String
        Dim i As Integer
        Dim index As Integer
        Try
            bkupFileName = ""
            fileName = ""

            ' The main connection is closed on every call, whether the backup type is DataBase or
            ' Journal.
            objDB.CloseAndDisposeConnection(uniqueConnection)

            Select Case BackupType
                Case BackupTypes.DataBase
                    If objIni.DBType = 1 Then
                        bkupFileName = objIniLocalFolder & "\Backup\" & ACCESS_DATA_BASE_BKUP_FILE_NAME
                    Else
                        bkupFileName = objIniLocalFolder & "\Backup\" & SQL_DATA_BASE_BKUP_FILE_NAME
                    End If
                Case BackupTypes.Journal
                    bkupFileName = objIniLocalFolder & "\Backup\" & JOURNAL_BACKUP_FILE
            End Select

            ' In the remote case the file goes into the archive's folder under the .bak name for
            ' both backup types, e.g. "D:\Out\b.zip" gives "D:\Out\MainDBbackup.bak". A path
            ' without a backslash gives LastIndexOf -1 and so the bare file name.
            If IsSQLServerOnDifferentMachine Then
                index = txtBoxFilePath.Text.LastIndexOf("\")
                fileName = txtBoxFilePath.Text.Substring(0, index + 1) & SQL_DATA_BASE_BKUP_FILE_NAME
            Else
                fileName = bkupFileName
            End If

            ' Deleting the old file first makes sure the wait loop below detects only a newly
            ' created file.
            If File.Exists(fileName) Then
                File.Delete(fileName)
            End If

            Select Case BackupType
                Case BackupTypes.DataBase
                    If Not objSpread.Spread_Send("SaveDatabase", fileName, False) Then
                        WELDAVIKUtils.AddLog("Cannot send spread msg 'SaveDatabase'!")
                        objComOper.SendErrorToAm5("0", "Cannot send spread msg 'SaveDatabase'!", weldavikErrContext)
                        RequestBackupFile = ""
                        Exit Function
                    End If
                Case BackupTypes.Journal
                    If Not objSpread.Spread_Send("SaveJournal", fileName, False) Then
                        WELDAVIKUtils.AddLog("Cannot send spread msg 'SaveJournal'!")
                        objComOper.SendErrorToAm5("0", "Cannot send spread msg 'SaveJournal'!", weldavikErrContext)
                        RequestBackupFile = ""
                        Exit Function
                    End If
            End Select

            ' Stops as soon as the file exists, not when it is fully written, and fails after
            ' about 600 one-second pauses.
            i = 0
            ' Wait to create the file for 10 minutes maximum
            Do While Not (File.Exists(fileName)) AndAlso (i < MAX_SECONDS_TO_WAIT)
                WELDAVIKUtils.Pause(1)
                i += 1
            Loop

            If Not File.Exists(fileName) Then
                WELDAVIKUtils.AddLog("The backup file = '" & fileName & "' not created by Amadeus5!")
                objComOper.SendErrorToAm5("0", "The backup file = '" & fileName & "' not created by Amadeus5!", weldavikErrContext)
                MsgBox(DB_SAVE_OPERATION_FAILED, MsgBoxStyle.Information)
                RequestBackupFile = ""
                Exit Function
            End If

            RequestBackupFile = fileName

        Catch ex As Exception
            ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
            RequestBackupFile = ""
        End Try

    End Function

    ''' <summary>
    ''' Exposes the same connection object that RequestBackupFile closes, so callers may get a
    ''' closed connection after a backup.
    ''' </summary>
    Public ReadOnly Property DBConnection() As OleDb.OleDbConnection
        Get
            Try
                DBConnection = uniqueConnection
            Catch ex As Exception
                ' Send AM5 the error message.
                objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
                DBConnection = Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property DBConnectionParam() As OleDb.OleDbConnection
        Get
            Try
                DBConnectionParam = uniqueConnectionParam
            Catch ex As Exception
                ' Send AM5 the error message.
                objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
                DBConnectionParam = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Keeps the day selector and its label usable only while AME is checked, matching the rule in
    ''' btnBackup_Click.
    ''' </summary>
    Private Sub chkAme_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAme.CheckedChanged
        Try
            NumericUpDown1.Enabled = chkAme.Checked
            lblAmeDays.Enabled = chkAme.Checked
        Catch ex As Exception
                ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    Private Sub tboxNumOfDays_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Try
            If e.KeyValue >= Keys.D1 AndAlso e.KeyValue > Keys.D9 Then
                Exit Sub
            End If
        Catch ex As Exception
            ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the text as it is before the key is applied; non-numeric text is cleared and the key
    ''' is marked handled.
    ''' </summary>
    Private Sub tboxNumOfDays_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If Not IsNumeric(CType(sender, TextBox).Text) Then
                CType(sender, TextBox).Text = ""
                e.Handled = True
            End If
        Catch ex As Exception
            ' Send AM5 the error message.
            objComOper.SendErrorToAm5(CStr(Runtime.InteropServices.Marshal.GetHRForException(ex)), " Fatal Error: " & ex.Message, weldavikErrContext)
        End Try
    End Sub

    Private Sub tboxNumOfDays_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)

    End Sub
End Class
