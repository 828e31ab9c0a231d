''' <summary>
''' A tray monitor polls on a timer: it exits once its own executable file is gone, and it shows a
''' notify icon with a balloon tip while a flag file exists in the startup folder. It hides the icon
''' again when that file is absent. Showing the icon also starts a second timer that swaps the icon
''' images so it blinks. Menu items open the schedule log in Notepad or bring an open copy forward,
''' start the TCM executable when no process of that name is running, and clear the error flag.
''' </summary>
Public Class TCMMonitorSchedTask

    Dim systemFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.System)
    ''' <summary>
    ''' Application.StartupPath has no trailing separator, so the flag filename constant must supply
    ''' the leading backslash.
    ''' </summary>
    Dim flagFile As String = Application.StartupPath & IXVINOR.General.schedCommErrNotifyFlagFilename
    Dim appExeFile As String = Application.ExecutablePath

    Private Sub CheckComErrStatus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckComErrStatus.Tick

        'Checks to see if the dependent EXE has been deleted
        If Not IO.File.Exists(appExeFile) Then
            Application.Exit()
        End If


        If IO.File.Exists(flagFile) Then

            ' Acting only when the icon goes from hidden to visible keeps the balloon and blink
            ' start from repeating on every poll.
            If SchedCommErrNotifyIcon.Visible = False Then
                SchedCommErrNotifyIcon.Visible = True
                SchedCommErrNotifyIcon.ShowBalloonTip(3000)
                ComErrBlinkTimer.Enabled = True
            End If
        Else
            SchedCommErrNotifyIcon.Visible = False
        End If


    End Sub

    Private Sub ComErrBlinkTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComErrBlinkTimer.Tick
        Static num As Integer = 0
        Dim numOfBlinks As Integer = 3
        Dim path As String = Application.StartupPath & "\Files"

        Dim oldIcon As Icon = SchedCommErrNotifyIcon.Icon
        ' The static counter cycles 0,1,2,3: Off shows at 0 and On at 1 to 3, so the icon is dark
        ' one tick in four.
        If num = 0 Then
            SchedCommErrNotifyIcon.Icon = New Icon(path & "\CommProblemOff.ico")
        Else
            SchedCommErrNotifyIcon.Icon = New Icon(path & "\CommProblemOn.ico")
        End If
        ' A new Icon is loaded on each tick, so the replaced one is disposed to free its handle.
        If oldIcon IsNot Nothing Then oldIcon.Dispose()

        num += 1
        If num > numOfBlinks Then num = 0

    End Sub


    Private Sub CommProbMenuItemViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommProbMenuItemViewLog.Click
        Static notePadProc As Process = Nothing
        ' notePadProc persists across clicks; if the log was opened elsewhere it stays Nothing and
        ' no window is activated.
        If IsLogFileOpen(IXVINOR.General.schedLogFile) = False Then
            ' Quoted, so the path reaches Notepad whole (spaces, and backslashes under Mono).
            notePadProc = System.Diagnostics.Process.Start("notepad.exe", """" & IXVINOR.General.schedLogFile & """")
        Else
            If notePadProc IsNot Nothing Then
                AppActivate(notePadProc.MainWindowTitle)
            End If
        End If
    End Sub

    Public Function IsLogFileOpen(ByVal filename As String) As Boolean
        Dim arrProcesses() As Process = Process.GetProcessesByName("notepad")
        For Each process As Process In arrProcesses
            ' This matches only when a Notepad title contains the passed string exactly as given.
            If process.MainWindowTitle.Contains(filename) Then
                Return True
            End If
        Next
        Return False
    End Function


    Private Sub CommProbMenuItemOpenTCM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommProbMenuItemOpenTCM.Click
        Dim isProcessRunning As Integer = 0
        Dim arrProcesses() As Process = System.Diagnostics.Process.GetProcesses()
        Dim curPName As String
        Dim curPid As Integer

        For Each tWorkingProcess As Process In arrProcesses
            curPName = tWorkingProcess.ProcessName
            curPid = tWorkingProcess.Id

            ' This is an exact, case-sensitive name comparison, and the loop stops at the first
            ' match.
            If curPName = IXVINOR.General.procNameTCM Then
                isProcessRunning = 1
                Exit For
            End If
        Next

        If isProcessRunning = 0 Then
            System.Diagnostics.Process.Start(IXVINOR.General.TCM_Executable)
        End If

    End Sub

    Private Sub TCMMonitorSchedTask_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub ClearErrorToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearErrorToolStripMenuItem.Click
        ' The icon changes only on the next CheckComErrStatus tick, which looks at the flag file.
        IXVINOR.General.SetCommErrorFlag(False)
    End Sub
End Class
