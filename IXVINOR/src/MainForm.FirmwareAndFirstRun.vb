' Option Compare Text makes the = and <> string comparisons below case-insensitive, so CommType
' checks against "E" also match "e". These main-form handlers edit the selected timeclock
' (password, repunch interval, PIN entry), send a firmware or proximity file to it, and run a
' first-run sequence started by Timer1. The first-run sequence migrates clock IDs, disables the
' serial engine, pushes firmware and setup to clocks on a background delegate behind a modal
' status form, and archives raw punch files. Shared state includes selClock, which
' cboASWorkClockName and btnASWorkNext load, and the firstTimeCheckFirmware marker file, which
' keeps first-run checks pending until it is deleted.
Option Compare Text

Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Reflection
Imports System.Threading
Imports System.Diagnostics.Process
Imports Microsoft.Win32.TaskScheduler
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data.SQLite
Imports System.IO

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "ConfigurePorts"
    ''' <summary>
    ''' Reports that serial port configuration is unavailable. Any exception raised while showing
    ''' the box is only logged at critical level.
    ''' </summary>
    Private Sub btnConfigurePortsOK_Click(sender As Object, e As EventArgs) Handles btnConfigurePortsOK.Click
        Try
            MsgBox("Serial port configuration not available", MsgBoxStyle.Exclamation, "TCM")
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try
    End Sub
#End Region

#Region "Timeclocks"
    ''' <summary>
    ''' Passwords shorter than 4 characters are discarded: the box is cleared and selClock is left
    ''' unchanged. Longer ones are stored on selClock and persisted at once, and an
    ''' UpdateClockDBRecord result of -1 counts as failure.
    ''' </summary>
    Private Sub txtNewPassword_Leave(sender As Object, e As EventArgs) Handles txtNewPassword.Leave
        If txtNewPassword.TextLength < 4 Then
            MessageBox.Show("Password must be at least 4 digits long. Password will not be changed/set")
            txtNewPassword.Text = ""
        Else
            selClock.Password = txtNewPassword.Text
            If UpdateClockDBRecord(selClock) = -1 Then
                MessageBox.Show("Clock Password Database Update Failed.", selClock.ClockName)
                debugWTL(DebugLevels.Critical, "Clock Password Database Update Failed.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the box to at most 7 characters that pass IsNumeric. Assigning Text raises TextChanged
    ''' again, so each correction is re-checked until the text is numeric and no longer than 7, or
    ''' empty. An empty box is skipped by the length test.
    ''' </summary>
    Private Sub txtNewPassword_TextChanged(sender As Object, e As EventArgs) Handles txtNewPassword.TextChanged
        If txtNewPassword.TextLength > 0 Then
            If IsNumeric(txtNewPassword.Text) Then
                If txtNewPassword.Text.Length > 7 Then
                    Beep()
                    ' Setting Text moves the caret to the start, so SelectionStart puts it back
                    ' after the seventh character.
                    txtNewPassword.Text = txtNewPassword.Text.Substring(0, 7)
                    txtNewPassword.SelectionStart = 7
                End If
            Else
                Beep()
                ' Drops the final character, so typing "12a" leaves "12". If the text is still not
                ' numeric, the re-raised event drops another character.
                txtNewPassword.Text = txtNewPassword.Text.Substring(0, (txtNewPassword.TextLength - 1))
                txtNewPassword.SelectionStart = txtNewPassword.TextLength
            End If
        End If
    End Sub
#Region "Configure Enrollment"

    ''' <summary>
    ''' Every step of the up-down control writes the whole selClock record immediately, so selClock
    ''' must already hold the clock being edited.
    ''' </summary>
    Private Sub nudRepunchInterval_ValueChanged(sender As Object, e As EventArgs) Handles nudRepunchInterval.ValueChanged
        selClock.RepunchInterval = nudRepunchInterval.Value
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub
    ''' <summary>
    ''' The record is saved on every click, even when PinEntry did not change.
    ''' </summary>
    Private Sub rdoEnablePinEntry_Click(sender As Object, e As EventArgs) Handles rdoEnablePinEntry.Click
        If rdoEnablePinEntry.Checked = True Then
            selClock.PinEntry = 1
        End If
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the enable handler: 0 is stored only when this button ends up checked, but the
    ''' record is always written.
    ''' </summary>
    Private Sub rdoDisablePinEntry_Click(sender As Object, e As EventArgs) Handles rdoDisablePinEntry.Click
        If rdoDisablePinEntry.Checked = True Then
            selClock.PinEntry = 0
        End If
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

#End Region

#End Region
    ''' <summary>
    ''' Only remembers the chosen name and reveals Next. The clock record itself is loaded when Next
    ''' is clicked.
    ''' </summary>
    Private Sub cboASWorkClockName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboASWorkClockName.SelectedIndexChanged
        strWorkClockName = cboASWorkClockName.Text
        btnASWorkNext.Enabled = True
        btnASWorkNext.Visible = True
    End Sub

    ''' <summary>
    ''' Loads the chosen clock into selClock, then acts on the first submenuSelected flag that
    ''' equals 1, tested in this order: status panel, enrollment panel, index 10 (status panel
    ''' again), and otherwise a file download to the clock.
    ''' </summary>
    Private Sub btnASWorkNext_Click(sender As Object, e As EventArgs) Handles btnASWorkNext.Click
        Dim isFirmwareUpdate As Boolean = False
        Dim objectType As String = Nothing
        Dim fileFilter As String = "Download (*.dld)|*.dld|All Files (*.*)|*.*"
        Dim scriptToRun As String = ""
        Dim termType As TerminalType
        Dim errMsg As String = ""

        ' This fills selClock before any branch runs, so the enrollment handlers and the download
        ' both act on the clock picked in the combo box.
        GetClock(cboASWorkClockName.Text, "Name", selClock)

        Try
            If submenuSelected(TIMECLOCKSTATUS_ITEM) = 1 Then  'Configure Clock
                ' The shared panel is reparented into the work area at its origin each time,
                ' because the same panel instance is reused across menus.
                pnlTimeclockStatus.Parent = pnlASWorkArea
                pnlTimeclockStatus.Location = New Point(0, 0)
                pnlTimeclockStatus.Show()
                pnlTimeclockStatus.BringToFront()
                pnlTimeclockStatus.Enabled = True
                pnlTimeclockStatus.Visible = True

            ElseIf submenuSelected(ENROLL_ITEM) = 1 Then
                pnlConfigureEnrollment.Parent = pnlASWorkArea
                pnlConfigureEnrollment.Location = New Point(0, 0)
                pnlConfigureEnrollment.Show()
                pnlConfigureEnrollment.BringToFront()
                pnlConfigureEnrollment.Enabled = True
                pnlConfigureEnrollment.Visible = True

            ElseIf submenuSelected(10) = 1 Then
                'Default:  Instead of defaulting to view clock contents 
                'At least show that you are in this part of the program.

                pnlTimeclockStatus.Parent = pnlASWorkArea
                pnlTimeclockStatus.Location = New Point(0, 0)
                pnlTimeclockStatus.Show()
                pnlTimeclockStatus.BringToFront()
                pnlTimeclockStatus.Enabled = True
                pnlTimeclockStatus.Visible = True

            Else

                ' The clock-time update choice is reset to off before every download.
                updateTime = False
                rdoUpdateClockTime.Checked = False
                ' This is the WPF dialog. Its ShowDialog result is ignored, and a cancel is
                ' detected by the empty FileName check instead.
                Dim openFirmwareDialogBox As New Microsoft.Win32.OpenFileDialog
                Dim selectedFile As String = ""

                ' The terminal type is used only to choose the firmware file filter.
                termType = TerminalTypeFromTerminalInfo(selClock.TerminalInfo)

                ' Firmware for a Falcon terminal filters to .dld and for any other type to .700.
                ' Any non-firmware submenu is treated as a proximity update using .prox. These
                ' assignments always replace the initial filter.
                If submenuSelected(UPDATEFIRMWARE_ITEM) = 1 Then
                    isFirmwareUpdate = True
                    objectType = "firmware update"
                    If termType = TerminalType.Falcon Then
                        fileFilter = "Falcon firmware (*.dld)|*.dld"
                    Else
                        fileFilter = "700 Series firmware (*.700)|*.700"
                    End If
                Else
                    objectType = "proximity update"
                    fileFilter = "Proximity Files (*.prox)|*.prox"
                End If

                ' set filter for type of file and set the start directory
                openFirmwareDialogBox.Filter = fileFilter
                openFirmwareDialogBox.InitialDirectory = firmwareLoc


                ' Show the file dialog window.
                openFirmwareDialogBox.ShowDialog()
                ' Assign the filename from the open file dialog to a string
                selectedFile = openFirmwareDialogBox.FileName

                'If the user cancelled the file dialog exit the routine
                If String.IsNullOrEmpty(selectedFile) Then
                    If isFirmwareUpdate Then
                        MessageBox.Show("No firmware file selected, cancelling firmware update.")
                    Else
                        MessageBox.Show("No proximity file selected, cancelling proximity card update.")
                    End If
                    'Clear Panel
                    pnlSubMenu.Visible = False
                    pnlSubMenu.Visible = True
                    Exit Sub
                End If


                ' Set the default Cursor to WaitCursor.
                Me.Cursor = Cursors.WaitCursor

                ' send a message to the clock.
                scriptToRun = ""
                ' CommType "E" (in either case) uses FirmwareUpdate.script and starts the AEE
                ' engine if needed. Every other value uses the serial script and the AES engine.
                If selClock.CommType = "E" Then
                    scriptToRun = fileLoc & "\FirmwareUpdate.script"
                    ' make sure that the engine asking to connect
                    startAEEifNeeded()
                Else
                    scriptToRun = fileLoc & "\FirmwareUpdateSer.script"
                    'make sure that the engine asking to fake a connect for serial. 
                    startAESifNeeded()
                End If

                ' Only -1 from SendDownload counts as a failure; any other value is reported as
                ' success.
                If SendDownload(selClock, selectedFile, scriptToRun, objectType) = -1 Then
                    MessageBox.Show("Download transmission error." & vbCrLf & errMsg)
                Else
                    MessageBox.Show("Update transmission successful")
                End If

                ' For proximity updates, the chosen file is saved on the clock record whether or
                ' not the send succeeded. Firmware file paths are not stored.
                If submenuSelected(UPDATEFIRMWARE_ITEM) <> 1 Then
                    selClock.ProximityCardFile = selectedFile
                    If UpdateClockDBRecord(selClock) = -1 Then
                        MessageBox.Show("Clock Database Update Failed.")
                    End If
                End If
                ' Set the Cursor for normal.
                Me.Cursor = Cursors.Default

                'Clear Panel
                pnlSubMenu.Visible = False
                pnlSubMenu.Visible = True

            End If

        Catch ex As Exception
            ' The normal cursor reset is skipped when an exception is thrown, so it is restored
            ' here before logging.
            Me.Cursor = Cursors.Default
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Only the button that becomes checked changes updateTime. The unchecking event of its partner
    ''' is ignored.
    ''' </summary>
    Private Sub rdoNotUpdateTime_CheckedChanged(sender As Object, e As EventArgs) Handles rdoNotUpdateTime.CheckedChanged

        If rdoNotUpdateTime.Checked = True Then
            updateTime = False
        End If

    End Sub

    ''' <summary>
    ''' Sets the shared updateTime flag to True when this button becomes checked.
    ''' </summary>
    Private Sub rdoUpdateClockTime_CheckedChanged(sender As Object, e As EventArgs) Handles rdoUpdateClockTime.CheckedChanged

        If rdoUpdateClockTime.Checked = True Then
            updateTime = True
        End If

    End Sub

    ''' <summary>
    ''' Sets flgInTC to True before calling doConfigurePorts. Nothing in this handler resets it.
    ''' </summary>
    Private Sub btnTCPortConfig_Click(sender As Object, e As EventArgs) Handles btnTCPortConfig.Click
        flgInTC = True
        doConfigurePorts()
    End Sub

    ''' <summary>
    ''' The timer is disabled before the work starts, so the long first-run checks, with their modal
    ''' dialogs, cannot be re-entered by later ticks.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        doFirstRunChecks()
    End Sub

    ''' <summary>
    ''' Runs when the BeginInvoke started in RunfirstTimeChecks completes. It recovers the delegate
    ''' from the remoting AsyncResult and the ClockTaskArgs from AsyncState, which was the last
    ''' BeginInvoke argument. Closing the status form ends the ShowDialog call that
    ''' RunfirstTimeChecks is blocked on. EndInvoke completes the call and would rethrow any
    ''' exception from the worker. The integer result is discarded, so results travel back through
    ''' the args fields.
    ''' </summary>
    Private Sub AutoUpdateClockFirmwareDoneCallBack(ar As IAsyncResult)
        Dim result As System.Runtime.Remoting.Messaging.AsyncResult = DirectCast(ar, System.Runtime.Remoting.Messaging.AsyncResult)
        Dim caller As ClockUpdateDelegate = CType(result.AsyncDelegate, ClockUpdateDelegate)
        Dim cArgs As ClockTaskArgs = CType(ar.AsyncState, ClockTaskArgs)
        cArgs.updateDlg.Close()
        Dim returnValue As Integer = caller.EndInvoke(cArgs, ar)
    End Sub

    ' * Update clock firmware if needed. and push settings and timezone changes
    '
    Private Function AutoUpdateClockFirmware(ByRef args As ClockTaskArgs) As Integer
        ' For every clock in the database, CommType "E" clocks are checked online and upgraded
        ' through UpgradeAndSyncClock. A clock that passes the firmware gate then gets a setup
        ' download, a 240-second wait, the setup send, and a TCM parameters file. Failures are
        ' collected in args and the last error rather than stopping the loop.
        Dim termType As TerminalType
        Dim clockList As String = "", failedClock As String = ""
        Dim errFound As Boolean = False, anyClockFailed As Boolean = False
        Dim msg As String
        Dim numFails As Integer = 0
        Dim retCode As Integer = 0
        Dim dlRetCode As Integer
        Dim errDesc As String = ""
        Dim errMsg As String = ""
        Dim curClock As Clock = New Clock
        Dim delaySeconds As Double
        Dim sleepStart As Date

        Dim auxFile As String = Nothing
        Dim firmwareFileName As String = Nothing
        Dim clockIDX As Integer = 0

        Dim fwNeeded As UpdateNeededType = UpdateNeededType.DontKnow
        msg = MethodInfo.GetCurrentMethod.ToString
        debugWTL(DebugLevels.Critical, msg)
        Try
            ' UpdatingFirmware stays True for the whole pass and is cleared on both the normal
            ' path and the exception path.
            UpdatingFirmware = True
            defaultClockVal(curClock)

            GetClockDBList()

            ' ClockDBName was just refreshed by GetClockDBList, so clocks added since the last
            ' load are included.
            For clockIDX = 0 To ClockDBName.Count - 1
                GetClock(ClockDBName(clockIDX), "Name", curClock)
                ' Only a clock checked below gets a firmware result of its own.
                fwNeeded = UpdateNeededType.DontKnow

                ' Clocks whose CommType is not "E" are not checked or counted as failures here,
                ' and their fwNeeded stays DontKnow.
                If curClock.CommType = "E" Then
                    ' The status message and engine start happen only when checkProcess(AEE) returns
                    ' 0.
                    If checkProcess(AEE) = 0 Then
                        args.updateDlg.SetMessage("Starting IxnoNor." + vbCrLf + "Waiting for clocks to connect." + vbCrLf + "Please wait...", 0)
                        'Start socket engine in case not running so clock is able to connect.
                        startAEEifNeeded()
                    End If

                    If Not args.updateDlg Is Nothing Then
                        args.updateDlg.SetMessage("Checking clock " & curClock.ClockName, 0)
                    End If
                    ' Reading and then clearing the last error stops a previous clock's message
                    ' from being reported against this one.
                    GetLastErrorIfSet(retCode, errDesc)
                    ClearLastError()
                    args.clock = curClock
                    termType = TerminalTypeFromTerminalInfo(curClock.TerminalInfo)
                    ' An offline clock is marked Fail with retCode -1 and a message naming its
                    ' serial, so the block below records it as failed.
                    If IsClockOnline(curClock.ClockSerial) Then
                        fwNeeded = UpgradeAndSyncClock(args)
                    Else
                        retCode = -1
                        fwNeeded = UpdateNeededType.Fail
                        LastErrorMessage = $"Clock {curClock.ClockSerial} is offline"
                    End If

                    'Skip any clocks that we were not able to check for firmware and skip other updates
                    If (fwNeeded <> UpdateNeededType.Yes And fwNeeded <> UpdateNeededType.No) Then
                        ' Any result other than Yes or No counts as a failed check. Its error is
                        ' appended to errMsg and the clock name to clockList, which later goes
                        ' into the SetError text.
                        GetLastErrorIfSet(retCode, errDesc)
                        anyClockFailed = True
                        numFails += 1
                        errMsg += $"Error: {LastErrorMessage} {vbCrLf} "
                        If numFails = 1 Then
                            clockList = curClock.ClockName
                        Else
                            clockList += (", " & curClock.ClockName)
                        End If
                    End If
                End If

                ' The setup push runs when fwNeeded compares at or above No in UpdateNeededType's
                ' declared order.
                If fwNeeded >= UpdateNeededType.No Then
                    args.updateDlg.SetMessage("Clock " & curClock.ClockName & " firmware checks complete." + vbCrLf + "Waiting for clock to reboot.", 2)
                    args.clock = curClock

                    ' Clear the errors
                    GetLastErrorIfSet(retCode, errDesc)
                    ClearLastError()
                    ' firmwareFileName and auxFile start as Nothing and are the values later sent
                    ' as the setup download and its auxiliary file. Only a return of 0 continues.
                    dlRetCode = CreateSetupDownload(curClock, firmwareFileName, auxFile, enrollmentUpdateType.vFilesAndFP, True)
                    If dlRetCode = 0 Then
                        sleepStart = Date.Now
                        debugWTL(DebugLevels.Critical, "Start of 240 second delay before upload of dld file")
                        Console.WriteLine("Delay start")
                        ' Waits 240000 ms, which is 240 seconds as the log line says. delaySeconds
                        ' records the real elapsed time. The wait runs on the delegate's thread,
                        ' so the modal status form is not blocked.
                        Wait(240000)
                        delaySeconds = (Date.Now - sleepStart).TotalSeconds
                        Console.Write("Delay End")
                        debugWTL(DebugLevels.Critical, $"Waited for: {delaySeconds} seconds.")

                        args.updateDlg.SetMessage("Clock " & curClock.ClockName & " firmware checks complete." + vbCrLf + "Downloading clock setup", 2)
                        ' The same args object is reused for every send and is shared with the
                        ' status form and the callback.
                        args.downloadFile = firmwareFileName
                        args.auxFile = auxFile
                        args.downloadDesc = "clock setup"
                        dlRetCode = SendDownloadBkGnd(args)

                        If (dlRetCode = 0) Then
                            ' For ClockID GALVEFEN1A2B3C this gives the clock's download folder
                            ' followed by \GALVEFEN1A2B3C_TCMParams.dld.
                            Dim tcmParams As String = GetClockDownloadDir(curClock) & "\" & curClock.ClockID & "_TCMParams.dld"
                            ' The parameters file is sent only if TCMParamsDownload returns 0.
                            ' auxFile is cleared so the setup's auxiliary file is not sent again
                            ' with it.
                            dlRetCode = TCMParamsDownload(curClock, True, tcmParams)
                            If dlRetCode = 0 Then
                                args.downloadFile = tcmParams
                                args.auxFile = Nothing
                                args.downloadDesc = "TCM clock settings"
                                dlRetCode = SendDownloadBkGnd(args)
                            End If
                        End If
                    End If

                    ' dlRetCode holds the result of the last step attempted: setup build, setup
                    ' send, parameters build, or parameters send. Any nonzero value records this
                    ' clock as failed and shows the error for it.
                    If dlRetCode <> 0 Then
                        GetLastErrorIfSet(retCode, errDesc)
                        errMsg += $"Error: Clock {curClock.ClockName} - {LastErrorMessage} {vbCrLf}"
                        anyClockFailed = True
                        numFails += 1
                        If numFails = 1 Then
                            failedClock = curClock.ClockName
                        Else
                            failedClock += (", " & curClock.ClockName)
                        End If

                        If String.IsNullOrEmpty(LastErrorMessage) Then
                            args.updateDlg.SetMessage("Error " + curClock.ClockName, 5)
                        Else
                            args.updateDlg.SetMessage("Error " + curClock.ClockName + vbCrLf + LastErrorMessage, 5)
                        End If
                    End If
                End If
            Next

            ' On return, the AutomaticMode form will handle reporting clocks which
            ' had errors and will update them later
            If Not anyClockFailed Then
                ' With no failures, any leftover error is cleared and args.retCode keeps its
                ' initial value, which RunfirstTimeChecks treats as success when it is 0.
                ClearLastError()
            Else
                ' args.errMsg and args.retCode are what RunfirstTimeChecks reports after the
                ' dialog closes. retCode is the function's local value here, not a fresh -1.
                args.errMsg = errMsg
                args.retCode = retCode
                SetError(-1, "Error detected while attempting to update clock(s): " & vbCrLf & clockList)
            End If
            UpdatingFirmware = False
        Catch ex As Exception
            UpdatingFirmware = False
            SetError(-1, ex.Message)
            Debug.WriteLine("AutoUpdateClockFirmware Exception: " & ex.Message)
        End Try
        Debug.WriteLine("AutoUpdateClockFirmware returning: " & retCode.ToString)
        ' This value goes only to EndInvoke in the callback, where it is discarded. Callers read
        ' args.retCode instead.
        Return retCode
    End Function

    ''' <summary>
    ''' Starts AutoUpdateClockFirmware on a delegate thread with BeginInvoke, then blocks the UI
    ''' thread in the status form's ShowDialog until the completion callback closes it. The outcome
    ''' is then read from args and reported through putMsg.
    ''' </summary>
    Private Function RunfirstTimeChecks(ByVal message As String) As Integer

        Dim clockUpdateTask As ClockUpdateDelegate
        Dim clockResults As IAsyncResult
        Dim msg As String = MethodInfo.GetCurrentMethod.ToString
        Dim args As New ClockTaskArgs
        Dim updateDlg As New StatusFrm
        Dim hUpdateDlg As IntPtr

        debugWTL(DebugLevels.Critical, msg)
        args.updateDlg = updateDlg
        updateDlg.SetTitle(String.Join(" ", "TCM", message))
        ' Reading Handle forces the status form's window handle to be created before the
        ' background work begins updating it.
        hUpdateDlg = updateDlg.Handle
        clockUpdateTask = New ClockUpdateDelegate(AddressOf AutoUpdateClockFirmware)

        ' Initiate the asynchronous call passing it a pointer to the
        ' the form, the callback method, and a reference to the delegate
        ' calling EndInvoke method.
        clockResults = clockUpdateTask.BeginInvoke(args, New AsyncCallback(AddressOf AutoUpdateClockFirmwareDoneCallBack), args)

        updateDlg.ShowDialog()

        ' A nonzero args.retCode shows the collected per-clock errors. Otherwise a completion
        ' notice is shown. The same value is returned, so -1 reaches doFirstRunChecks.
        If args.retCode <> 0 Then
            putMsg(args.errMsg, message, True)
        Else
            putMsg("Clock firmware update check complete", message, True)
        End If

        'Logging 
        debugWTL(DebugLevels.Critical, String.Concat(msg, " RunfirstTimeChecks: Clock firmware update check complete. ", message))

        Return args.retCode


    End Function

    ''' <summary>
    ''' First-run work is driven by the firstTimeCheckFirmware marker file: migrate 6-digit hex
    ''' clock IDs, disable the serial engine if any clock is not "E", offer a firmware update, and
    ''' archive leftover .dat punch files. The marker is deleted at the end unless the firmware run
    ''' returned -1. Choosing Cancel exits before that step, so the marker remains.
    ''' </summary>
    Private Sub doFirstRunChecks()
        Dim curClock As New Clock
        Dim errFound As Boolean = False
        Dim errMsg As String = "Checking serial comm settings for existing clocks." & vbCrLf &
            "This may take several minutes. "
        Dim clockList As String = ""
        Dim r As Integer = 0
        Dim i As Integer
        Dim newID As String
        Dim newSer As String
        Dim serialFound As Boolean = False
        Dim legacyClockFirmware As Boolean = False
        Dim firmwareCheckRetCode As Integer

        Dim firmwarePunch As Boolean = False

        Dim isClockDBUpdated As Boolean = False

        Try

            Timer1.Enabled = False

            defaultClockVal(curClock)

            GetClockDBList()

            'First check the clock hex serial numbers
            If File.Exists(firstTimeCheckFirmware) And ClockDBName.Count > 0 Then
                ' A 6-character ID made only of hex digits (0-9, a-f, A-F) is prefixed with
                ' "GALVEFEN". For example, "1A2B3C" becomes "GALVEFEN1A2B3C", while "12345Z" is
                ' left alone because Z is not hex. IDs of any other length are never changed.
                For i = 0 To ClockDBName.Count - 1
                    isClockDBUpdated = False
                    GetClock(ClockDBName(i), "Name", curClock)
                    newID = curClock.ClockID
                    newSer = curClock.ClockSerial
                    'set the ID to the 6 digit hex serial + GALVEFEN
                    If curClock.ClockID.Length = 6 Then
                        If curClock.ClockID.StartsWith("GALVEFEN", StringComparison.InvariantCultureIgnoreCase) = False Then
                            'this is a hex serial number frpm uc2
                            Dim IsHex As Boolean = True
                            For Each c As Char In curClock.ClockID
                                If Not Uri.IsHexDigit(c) Then
                                    IsHex = False
                                End If
                            Next
                            If IsHex = False Then
                                'it really is just a regular ID
                            Else
                                newID = "GALVEFEN" & curClock.ClockID
                                isClockDBUpdated = True
                            End If
                        Else
                            'it already has the GALVEFEN it so leave the ID alone
                        End If
                    Else
                        'leave the ID alone very long or unknown ID
                    End If

                    ' The record is deleted under its old ID and added back under the new one. The
                    ' serial is reassigned from the value read before the delete.
                    If isClockDBUpdated Then
                        ' Remove clock from DB
                        DeleteDBRecord(curClock)
                        ' Reset serial and ID
                        curClock.ClockID = newID
                        curClock.ClockSerial = newSer
                        'Add the clock back into the DB
                        AddNewClockDBRecord(curClock, True, False)
                    End If
                Next
                ' make sure the auomatic engine is turned off
                ' don't need to shut it off now, since we have a background engine.
                GetClockDBList()

                ' Any clock whose CommType is not "E", compared without case, sets serialFound.
                ' The serial engine is then stopped and its EngineEnabled setting saved as False.
                ' Each failure only shows a warning, and the checks go on.
                For i = 0 To ClockDBComm.Count() - 1
                    If ClockDBComm(i) <> "E" Then
                        serialFound = True
                    End If
                Next

                If serialFound Then
                    If Not StopIxnoNorEngine("Serial") Then
                        MessageBox.Show("Error: Unable to stop Serial engine", "TCM", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If

                    ' turn off the checkbox for the serial engine
                    Dim serialConfig As IXVINOR.GalveLor.IxnoNorConfig = GetIxnoNorConfiguration(AES)
                    If serialConfig Is Nothing Then
                        MessageBox.Show("Error: Unable to retreive Serial engine configuration", "TCM", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        serialConfig.EngineEnabled = False
                        If Not SetIxnoNorConfiguration(AES, serialConfig) Then
                            MessageBox.Show("Error: Unable to update Serial engine settings", "TCM", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    End If
                End If

            End If

            ' if we have not done the firmware upgrade and we have at least one clock then check for firmware
            If File.Exists(firstTimeCheckFirmware) And ClockDBName.Count > 0 Then
                firmwarePunch = True

                ' Schedules are restored from IXVINOR.db3 in the application folder before the
                ' firmware prompt is shown.
                restoreSchedules(appPath & "\IXVINOR.db3")
                Dim msgBld As Text.StringBuilder = New Text.StringBuilder
                msgBld.AppendLine("Your timeclocks will now be updated to the latest firmware.   During this")
                msgBld.AppendLine("process your timeclocks will be unavailable and may reboot several times.")
                msgBld.AppendLine()
                msgBld.AppendLine("Click OK to continue or click Cancel to complete the firmware upgrade at a later time.")
                ' The WPF MessageBoxResult is cast to Integer. OK is 1, which equals vbOK, and
                ' Cancel is 2, so Cancel leaves the sub before the archiving and marker deletion.
                Dim confirmResult As Integer = CInt(System.Windows.MessageBox.Show(msgBld.ToString, "Firmware Update", System.Windows.MessageBoxButton.OKCancel))
                msgBld = Nothing

                If confirmResult <> vbOK Then
                    Exit Sub
                End If
                ' A -1 result keeps the marker file, so the first-run checks, including the
                ' firmware prompt, run again on the next launch.
                firmwareCheckRetCode = RunfirstTimeChecks("First Run Checks")
                If firmwareCheckRetCode = -1 Then
                    legacyClockFirmware = True
                End If
            End If

            ' Each .dat file in the raw punch folder is moved under the archive raw punch path.
            ' Its new name is "PRIRORIO", then a day, abbreviated month, two-digit year, hour,
            ' minute and second stamp, then "_" and the original file name. This runs only when
            ' both folders checked exist.
            If File.Exists(firstTimeCheckFirmware) Then
                Dim archiveRawPunchLoc As String = Application.StartupPath & strArchive
                Dim rawPunchLoc As String = Application.StartupPath & strRawPunch

                If Directory.Exists(archiveRawPunchLoc) And Directory.Exists(rawPunchLoc) Then
                    Dim datfilePaths() As String = System.IO.Directory.GetFiles(rawPunchLoc, "*.dat")
                    If datfilePaths.Length > 0 Then
                        debugWTL(DebugLevels.Critical, "First time run checks found legacy clock data files.")
                        For Each filePath As String In datfilePaths
                            Dim filename As String = Path.GetFileName(filePath)
                            Dim tod As Date = Date.Now
                            Dim newName As String = Application.StartupPath & strArchiveRawPunch & "PRIRORIO" & tod.ToString("ddMMMyyHHmmss") & "_" & filename
                            File.Move(filePath, newName)
                            debugWTL(DebugLevels.Critical, "Moving file " & filePath & " to " & newName)
                        Next
                    End If
                End If
            End If

            ' The marker is removed after a successful firmware pass, and also when no clocks
            ' exist. An exception thrown earlier skips this step, so the checks repeat.
            If Not legacyClockFirmware Then
                File.Delete(firstTimeCheckFirmware)
            End If

        Catch ex As Exception
            ' Exceptions are shown through putMsg instead of being rethrown from the timer-started
            ' call.
            putMsg(ex.ToString, "Do First Run Checks", False)
        End Try
    End Sub

#Region "NotifyIcon"
    Private Sub CommProbMenuItemViewLog_Click(sender As Object, e As EventArgs) Handles CommProbMenuItemViewLog.Click
        ' The Static variable keeps the Notepad process across clicks. If the log is already open,
        ' that earlier window is activated by its title. If proc is Nothing, no window is
        ' activated.
        Static proc As Process = Nothing

        If Not IsLogFileOpen(logFile) Then
            proc = Start("notepad.exe", logFile)
        Else
            If (proc IsNot Nothing) Then
                AppActivate(proc.MainWindowTitle)
            End If
        End If
    End Sub

    Private Sub CommProbMenuItemOpenTCM_Click(sender As Object, e As EventArgs) Handles CommProbMenuItemOpenTCM.Click

        ' make sure TCM is running
        If checkProcess(TCM) = 0 Then
            ' TCM is started only when checkProcess(TCM) returns 0.
            Start(TCM_Executable)
        End If

    End Sub
    ''' <summary>
    ''' The Static flashCount cycles 0 to 3. A tick at 0 shows the Off icon, and ticks at 1, 2 and 3
    ''' show the On icon, after which the count wraps to 0. So each four ticks give one Off and
    ''' three On. The replaced icon is disposed after the new one is assigned.
    ''' </summary>
    Private Sub NotifyIconTimer_Tick(sender As Object, e As EventArgs) Handles NotifyIconTimer.Tick
        Static flashCount As Integer = 0
        Dim maxFlash As Integer = 3

        Dim oldIcon As System.Drawing.Icon = NotifyIconCommProblem.Icon
        If flashCount = 0 Then
            NotifyIconCommProblem.Icon = New System.Drawing.Icon(filesDir & "\CommProblemOff.ico")
        Else
            NotifyIconCommProblem.Icon = New System.Drawing.Icon(filesDir & "\CommProblemOn.ico")
        End If
        If oldIcon IsNot Nothing Then oldIcon.Dispose()
        flashCount += 1
        If flashCount > maxFlash Then
            flashCount = 0
        End If

    End Sub


#End Region
End Class
