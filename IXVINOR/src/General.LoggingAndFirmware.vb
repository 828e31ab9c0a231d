Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' Logging, clock commands and firmware upgrade checks.
Partial Public Module General

    ''' <summary>
    ''' Levels for debugWTL; a message is written when its level is not above debugMode.
    ''' </summary>
    Public Enum DebugLevels
        Critical = 1
        Errors = 2
        Info = 3
    End Enum

    ''' <summary>
    ''' Biometric mode of a clock, as stored in Clock.Biometrics (NOBIOMETRICS, IDENTIFY, VERIFY).
    ''' </summary>
    Public Enum BiometricMode
        None = General.NOBIOMETRICS
        Identify = General.IDENTIFY
        Verify = General.VERIFY
    End Enum

    Private logLock As New Object

    ''' <summary>
    ''' Writes one line to the log file (TCM.log beside the program) when level is not above
    ''' debugMode. A failure to write is ignored, so logging never stops the caller.
    ''' </summary>
    Public Sub debugWTL(ByVal level As Integer, ByVal msg As String)
        If level > debugMode Then Return
        Try
            SyncLock logLock
                File.AppendAllText(logFile, Now.ToString("dd-MMM-yy HH:mm:ss") & " [" & level & "] " & msg & vbCrLf)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Logs a message and, when bShow is set and no unattended ComMgr run is going on, shows it.
    ''' </summary>
    Public Sub putMsg(ByVal msg As String, ByVal title As String, ByVal bShow As Boolean)
        If String.IsNullOrEmpty(title) Then
            debugWTL(DebugLevels.Critical, msg)
        Else
            debugWTL(DebugLevels.Critical, title & ": " & msg)
        End If
        If bShow And Not ComMgrRunning Then
            MessageBox.Show(msg, If(String.IsNullOrEmpty(title), ProgramTitle, title))
        End If
    End Sub

    ''' <summary>
    ''' Reports a collection or transfer error: it is logged and, with bNotify set, the comm-error
    ''' flag file that the tray monitor watches is created.
    ''' </summary>
    Public Sub sendADP_CommError(ByVal msg As String, ByVal title As String, ByVal bNotify As Boolean)
        putMsg(msg, title, False)
        If bNotify Then SetCommErrorFlag(True)
    End Sub

    ''' <summary>
    ''' The clock ID of a data file named "ClockID_ddMMMyy.dat" or "ClockID.dat".
    ''' </summary>
    Public Function ClockIDFromFileName(ByVal fileName As String) As String
        Dim name As String = Path.GetFileNameWithoutExtension(fileName)
        Dim pos As Integer = name.LastIndexOf("_")
        Dim day As DateTime
        If pos > 0 AndAlso DateTime.TryParseExact(name.Substring(pos + 1), "ddMMMyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day) Then
            Return name.Substring(0, pos)
        End If
        Return name
    End Function

    ''' <summary>
    ''' The clock's data file: where the engine writes the clock's replies and punches.
    ''' </summary>
    Private Function ClockDataFile(ByRef clock As Clock) As String
        If clock.CommType = "E" Then
            Return My.Settings.AEEDataPath & "\" & clock.ClockID & "_" & DateTime.Now.ToString("ddMMMyy") & ".dat"
        ElseIf clock.CommType = "M" Then
            Return My.Settings.AESPunchData & "\" & clock.ClockID & ".dat"
        Else
            Return My.Settings.AESPunchData & "\" & clock.ClockID & "_" & DateTime.Now.ToString("ddMMMyy") & ".dat"
        End If
    End Function

    ''' <summary>
    ''' Sends one command to the clock through its engine's script folder, waits for the engine to
    ''' take the script, then for the reply in the clock's data file, waiting up to retries seconds.
    ''' datFileName receives that file's name (callers pass one variable for clock after clock).
    ''' menuItem names the job asking (one of the menu item constants) for the log. Returns 0 when
    ''' the clock answered.
    ''' </summary>
    Public Function sendCommandAndWait(ByRef clock As Clock, ByVal command As String, ByRef datFileName As String,
                                       ByVal retries As Integer, ByVal menuItem As Integer, ByVal doEvents As Boolean) As Integer
        Dim scriptFile As String
        Dim tag As String = command.Substring(0, Math.Min(4, command.Length))
        Try
            datFileName = ClockDataFile(clock)
            If clock.CommType = "E" Then
                If String.IsNullOrEmpty(My.Settings.AEEScriptPath) Then
                    SetError(-1, "Missing Configuration data for AEE. Script Path")
                    Return -1
                End If
                scriptFile = My.Settings.AEEScriptPath & "\" & clock.ClockID
            ElseIf clock.CommType = "M" Then
                scriptFile = My.Settings.AESModemScripts & "\" & clock.ClockID
            Else
                scriptFile = My.Settings.AESDirConScripts & "\" & clock.ClockID
            End If

            Dim oldFileDate As DateTime = File.GetLastWriteTime(datFileName)
            Using sw As New StreamWriter(scriptFile, False)
                If clock.CommType = "M" Then sw.WriteLine(strDialNumber & clock.PhoneNo)
                If clock.CommType = "E" Then
                    sw.WriteLine("-m " & command & RS)
                Else
                    sw.WriteLine("-m " & command & " 1")
                    sw.WriteLine(strWaitTimeDelay)
                End If
                If clock.CommType = "M" Then sw.WriteLine("-h ")
            End Using
            If WaitOnIxnoNor(scriptFile, clock) <> 0 Then Return -1

            ' The engine has passed the command on; the reply may still be on its way.
            If Not File.Exists(datFileName) OrElse File.GetLastWriteTime(datFileName) = oldFileDate Then
                If waitForClockResponse(oldFileDate, datFileName, 1000, retries, doEvents) <> CLOCKWAIT_SUCCESS Then
                    SetError(-1, "Clock " & clock.ClockName & " did not answer " & tag & ".")
                    Return -1
                End If
            End If

            debugWTL(DebugLevels.Critical, "sendCommandAndWait(" & menuItem & "): clock " & clock.ClockName & " answered " & tag & ".")
            Return 0
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "sendCommandAndWait(" & command & "): " & ex.ToString)
            SetError(-1, ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Fills Clk.TerminalInfo with the clock's product and OS versions ("product osversion"), as
    ''' the engine read them from the clock. Returns 0 on success.
    ''' </summary>
    Public Function GetTCOSVersions(ByRef Clk As Clock) As Integer
        Dim details As GalveLor.ClockDetails = GetTCDetails(Clk, True)
        If details Is Nothing OrElse String.IsNullOrWhiteSpace(details.OSVersion) Then
            SetError(-1, "Unable to read the versions of clock " & Clk.ClockName & ".")
            Return -1
        End If
        Clk.TerminalInfo = (If(details.ProductID, "").Trim & "/" & details.OSVersion.Trim).TrimStart("/"c)
        Return 0
    End Function

    ''' <summary>
    ''' Saves the biometric clock's enrollments into the master enrollment database before its
    ''' firmware is upgraded, so they can be sent back afterwards. Returns 0 when saved and -1 when
    ''' the data could not be synced.
    ''' </summary>
    Public Function GetClockBiometrics(ByRef CArgs As ClockTaskArgs, ByVal bUBootUpdate As Boolean) As Integer
        Dim failed As New ArrayList
        If CArgs.updateDlg IsNot Nothing Then CArgs.updateDlg.SetMessage("Saving enrollments of clock " & CArgs.clock.ClockName, 0)
        If bUBootUpdate Then debugWTL(DebugLevels.Critical, "Clock " & CArgs.clock.ClockName & " needs a boot loader update; its enrollments are saved first.")
        If ManageEnrollments.buildMasterEnrollmentDB(failed) <> 0 Or failed.Contains(CArgs.clock.ClockID) Then
            SetError(-1, "Unable to save the enrollments of clock " & CArgs.clock.ClockName & ".")
            Return -1
        End If
        ManageEnrollments.listNewClocks.Remove(CArgs.clock)
        ManageEnrollments.listNewClocks.Add(CArgs.clock)
        Return 0
    End Function

    ''' <summary>
    ''' Checks what an upgrade of the clock needs: the clock online, its versions readable, the
    ''' upgrade files present. clockInfoObj receives the clock with its current versions.
    ''' </summary>
    Public Function RunClockUpgradePreRequisites(ByRef clockInfoObj As Clock, ByRef CArgs As ClockTaskArgs) As UpgradePreRequisite
        Try
            clockInfoObj = CArgs.clock
            If Not IsClockOnline(clockInfoObj.ClockSerial.TrimStart("0"c)) Then
                SetError(-1, "Clock " & clockInfoObj.ClockName & " is not online.")
                Return UpgradePreRequisite.Failed
            End If
            If GetTCOSVersions(clockInfoObj) <> 0 Then Return UpgradePreRequisite.SystemError

            Dim upgData As UpgradeData = UpgradeData.ReadUpgradeInfo(UpgradeInfoFile)
            Dim item As TerminalUpgradeItem = If(upgData Is Nothing, Nothing, upgData.GetClockUpgradeInfo(clockInfoObj))
            If item Is Nothing OrElse item.UpdateItems Is Nothing Then
                SetError(-1, "Upgrade information not found for clock " & clockInfoObj.ClockName & ".")
                Return UpgradePreRequisite.Failed
            End If
            For Each upd As UpDateItem In item.UpdateItems
                If Not File.Exists(Path.Combine(firmwareLoc, upd.DownloadFile)) Then
                    SetError(-1, "Upgrade file " & upd.DownloadFile & " is missing.")
                    Return UpgradePreRequisite.Failed
                End If
                ' A boot loader update comes before the rest.
                If String.Equals(upd.Target, "uboot", StringComparison.InvariantCultureIgnoreCase) AndAlso
                    Not VersionListed(ClockFirmwareVersion(clockInfoObj, Nothing, upd.Target), upd.ExpectedVersion) Then
                    Return UpgradePreRequisite.UbootUpdate
                End If
            Next
            Return UpgradePreRequisite.Passed
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "RunClockUpgradePreRequisites: " & ex.ToString)
            SetError(-1, ex.Message)
            Return UpgradePreRequisite.SystemError
        End Try
    End Function

    Private Function VersionListed(ByVal version As String, ByVal versions As String) As Boolean
        If String.IsNullOrWhiteSpace(version) Or String.IsNullOrWhiteSpace(versions) Then Return False
        For Each v As String In versions.Split(strSeparator)
            If String.Equals(v.Trim, version.Trim, StringComparison.InvariantCultureIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The firmware check run in the background when a clock is added (RunCheckForFirmwareUpdate):
    ''' 2 when the clock was upgraded, 3 when it needed none, -1 when the check failed.
    ''' </summary>
    Public Function CheckForFirmwareUpdate(ByRef args As ClockTaskArgs) As Integer
        Dim result As UpdateNeededType
        Try
            If args.updateDlg IsNot Nothing Then args.updateDlg.SetMessage("Checking firmware of clock " & args.clock.ClockName, 0)
            If String.IsNullOrWhiteSpace(args.clock.TerminalInfo) Then GetTCOSVersions(args.clock)
            result = UpgradeAndSyncClock(args)
            If args.bUpdateHost And (result = UpdateNeededType.Yes Or result = UpdateNeededType.No) Then
                setgetHostIP_ByComputerName(args.clock, True, False, False)
            End If
            Select Case result
                Case UpdateNeededType.Yes
                    Return 2
                Case UpdateNeededType.No
                    Return 3
                Case Else
                    Return -1
            End Select
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "CheckForFirmwareUpdate: " & ex.ToString)
            SetError(-1, ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sends the clock the upgrade files of its model that its version is listed for, in the order
    ''' of UpgradeInfo.xml, waiting after each reboot; with bVerify the new version is checked
    ''' against the expected one. Yes when the clock was upgraded, No when nothing applied.
    ''' bForce sends every file of the model whatever the clock's version.
    ''' </summary>
    Public Function CheckForFirmwareUpdate(ByRef CArgs As ClockTaskArgs, ByVal bForce As Boolean, ByVal bVerify As Boolean) As UpdateNeededType
        Dim clk As Clock = CArgs.clock
        Dim updated As Boolean = False
        Try
            Dim upgData As UpgradeData = UpgradeData.ReadUpgradeInfo(UpgradeInfoFile)
            Dim item As TerminalUpgradeItem = If(upgData Is Nothing, Nothing, upgData.GetClockUpgradeInfo(clk))
            If item Is Nothing OrElse item.UpdateItems Is Nothing Then
                SetError(-1, "Upgrade information not found for clock " & clk.ClockName & ".")
                Return UpdateNeededType.Fail
            End If
            For Each upd As UpDateItem In item.UpdateItems
                Dim current As String = ClockFirmwareVersion(clk, Nothing, upd.Target)
                If Not bForce And Not VersionListed(current, upd.UpgradeVersions) Then Continue For
                If CArgs.updateDlg IsNot Nothing Then CArgs.updateDlg.SetMessage("Sending " & upd.Description & " to clock " & clk.ClockName, 0)
                Dim script As String = fileLoc & If(clk.CommType = "E", "\FirmwareUpdate.script", "\FirmwareUpdateSer.script")
                If SendDownloadBkGnd(New ClockTaskArgs With {.clock = clk, .downloadFile = Path.Combine(firmwareLoc, upd.DownloadFile),
                                                             .auxFile = If(File.Exists(script), script, ""), .downloadDesc = upd.Description}) <> 0 Then
                    Return UpdateNeededType.Fail
                End If
                If upd.Reboot Then Thread.Sleep(upd.RebootWait * 1000)
                If bVerify AndAlso Not String.Equals(ClockFirmwareVersion(clk, Nothing, upd.Target), upd.ExpectedVersion, StringComparison.InvariantCultureIgnoreCase) Then
                    SetError(-1, "Clock " & clk.ClockName & " did not reach version " & upd.ExpectedVersion & ".")
                    Return UpdateNeededType.Fail
                End If
                updated = True
            Next
            Return If(updated, UpdateNeededType.Yes, UpdateNeededType.No)
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "CheckForFirmwareUpdate: " & ex.ToString)
            SetError(-1, ex.Message)
            Return UpdateNeededType.Fail
        End Try
    End Function

    ''' <summary>
    ''' The host an Ethernet clock calls is this computer, found by its name. With bSet the clock is
    ''' told that host's address; otherwise the host the clock reports is read back. Returns the
    ''' address, or Nothing on failure (shown with bShowMsg). bReset restarts the clock after a set.
    ''' </summary>
    Public Function setgetHostIP_ByComputerName(ByRef clock As Clock, ByVal bSet As Boolean, ByVal bShowMsg As Boolean, ByVal bReset As Boolean) As String
        Dim datFile As String = Nothing
        Dim hostIP As String = Nothing
        Try
            If bSet Then
                For Each addr As IPAddress In Dns.GetHostAddresses(Environment.MachineName)
                    If addr.AddressFamily = AddressFamily.InterNetwork Then
                        hostIP = addr.ToString
                        Exit For
                    End If
                Next
                If hostIP Is Nothing OrElse sendCommandAndWait(clock, strEnetcfg & " " & strHost & hostIP, datFile, 3, REGISTER_CLOCK, False) <> 0 Then
                    hostIP = Nothing
                ElseIf bReset Then
                    SendScript(clock.ClockID, "Reset.script")
                End If
            ElseIf sendCommandAndWait(clock, "DISPCFG", datFile, 3, REGISTER_CLOCK, False) = 0 Then
                Dim line As String = getLastLine(datFile, strEnetcfg)
                Dim pos As Integer = If(line Is Nothing, -1, line.IndexOf(strHost))
                If pos >= 0 Then
                    hostIP = line.Substring(pos + strHost.Length)
                    hostIP = hostIP.Split(New Char() {" "c, RS, "|"c})(0).Trim
                End If
            End If
            If hostIP Is Nothing And bShowMsg Then MessageBox.Show("Unable to " & If(bSet, "set", "read") & " the host of clock " & clock.ClockName & ".", ProgramTitle)
            Return hostIP
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "setgetHostIP_ByComputerName: " & ex.ToString)
            Return Nothing
        End Try
    End Function

End Module
