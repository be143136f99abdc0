''' <summary>
''' Waits on another process, given its ID, and returns its exit code through kernel32 calls.
''' WaitOnProgram opens the process, then either waits up to five seconds for it to end or re-reads
''' the exit code until it differs from STILL_ACTIVE, and closes the handle before returning.
''' </summary>
Friend Module AsyncShell

    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, _
        ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As IntPtr

    Private Declare Function GetExitCodeProcess Lib "kernel32" _
        (ByVal hProcess As IntPtr, ByRef lpExitCode As Integer) As Integer

    Private Declare Function WaitForSingleObject Lib "kernel32" _
        (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer

    Public Declare Function CloseHandle Lib "Kernel32" (ByVal hObject As IntPtr) As Integer

    Private Const PROCESS_ALL_ACCESS As Integer = &H1F0FFF
    Private Const WAIT_FAILED As Integer = -1
    Private Const STILL_ACTIVE As Integer = &H103

    Public Function WaitOnProgram(ByVal idProg As Long, Optional ByVal WaitDead As Boolean = False) As Long

        Dim nRet As Integer, hProg As IntPtr, lResult As Integer


        ' 5seg
        On Error Resume Next

        hProg = OpenProcess(PROCESS_ALL_ACCESS, 0, idProg)

        If WaitDead Then
            nRet = WaitForSingleObject(hProg, 5000)
            ' A failed wait returns WAIT_FAILED (-1); after a timeout the exit code read is still
            ' STILL_ACTIVE.
            If nRet = WAIT_FAILED Then
                lResult = WAIT_FAILED
            Else
                GetExitCodeProcess(hProg, lResult)
            End If
        Else
            GetExitCodeProcess(hProg, lResult)
            Do While lResult = STILL_ACTIVE
                GetExitCodeProcess(hProg, lResult)
            Loop
        End If
        CloseHandle(hProg)

        WaitOnProgram = lResult

    End Function


End Module
