' Handles the clock setup screens of the main form: adding or changing a time clock record,
' pushing edited settings to a clock, and saving single options as radio buttons are clicked. The
' handlers read and write the shared selClock record, which the clock-name combo handlers reload
' from the database by name before the option panels show it. Most option handlers change one
' field and save the whole record at once through General.UpdateClockDBRecord.
' btnUpdateClock_Click instead validates the combined settings, saves them, downloads them to the
' clock, and may send scripts and a reset. Adding a clock runs the connect work on a background
' delegate behind a modal progress dialog, and Option Compare Text makes string comparisons here,
' such as clock names and CommType codes, ignore case.
Option Compare Text

Imports IXVINOR.Transaction
Imports System.ServiceModel
Imports IXVINOR.CaltetoServerService
Imports System.ComponentModel
Imports IXVINOR.TCMServiceReference
Imports IXVINOR.ClockEng
Imports System.Runtime.InteropServices
Imports System.ServiceProcess


Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Saves the clock on the connections panel after checking the comm type, name and serial. When
    ''' btnTCAdd is enabled it adds a new clock by connecting to it in the background. When
    ''' btnTCChange is enabled it refreshes the existing record from live details. Both paths fill
    ''' selClock from the found details through UpdateClockFromDetails before writing the database,
    ''' and each validation or lookup failure shows a message and returns without saving.
    ''' </summary>
    Private Sub btnTCSave_Click(sender As Object, e As EventArgs) Handles btnTCSave.Click
        Dim FoundClock As GalveLor.ClockDetails
        Dim Engine As String = Nothing
        Dim Result As String = Nothing
        Dim ClockVersionInfo As String = Nothing
        Dim FoundClocks() As GalveLor.ClockDetails = Nothing

        Dim ClockCnt As Integer
        Dim clockExists As Boolean = False
        Dim Status As General.TimeClockStatus

        ClockVersionInfo = Nothing

        FoundClock = Nothing
        FoundClocks = Nothing

        ' At least one of Ethernet or Direct must be checked, so a setup with only the modem
        ' option checked stops here.
        If (Not rdoTCEthernet.Checked) And (Not rdoTCDirect.Checked) Then

            MessageBox.Show("Ethernet or Direct clock type not selected", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If


        ' Copies the connection fields for the chosen comm type into selClock. Engine names the
        ' connection engine passed later to the connect and disconnect calls: "Ethernet" for E,
        ' and "Serial" for M and D.
        If rdoTCEthernet.Checked Then

            selClock.CommType = "E"
            Engine = "Ethernet"
            selClock.ClockSerial = cbTCEthSerNum.Text.Trim
        Else
            If rdoTCModem.Checked Then
                Engine = "Serial"
                selClock.CommType = "M"
                selClock.PhoneNo = txtTCPhoneNo.Text
            Else
                If rdoTCDirect.Checked Then
                    Engine = "Serial"
                    selClock.CommType = "D"
                    selClock.PortNo = txtTCPortNo.Text
                    selClock.ClockSerial = cbTCSerialSerNum.Text.Trim
                End If
            End If
        End If

        ' strAddNamePrompt is the placeholder text in the name combo, so leaving it unchanged
        ' counts as blank.
        If String.IsNullOrEmpty(cboTCClockName.Text) OrElse cboTCClockName.Text = strAddNamePrompt Then
            MessageBox.Show("Clock Name cannot be blank", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The serial comes from the Ethernet or serial combo chosen above. The modem branch sets
        ' no serial, so there this check tests whatever selClock already held.
        If String.IsNullOrEmpty(selClock.ClockSerial) Then
            MessageBox.Show("Clock Serial Number cannot be blank", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Check if clock name is already in the database
        For ClockCnt = 0 To General.ClockDBName.Count - 1
            ' Under Option Compare Text, a name that differs from a stored name only in case
            ' counts as a match against General.ClockDBName.
            If cboTCClockName.Text = General.ClockDBName(ClockCnt) Then
                clockExists = True
                Exit For
            End If
        Next

        selClock.ClockName = cboTCClockName.Text


        ' Add path. A duplicate name clears the combo text, so the user has to type another name
        ' before saving again.
        If btnTCAdd.Enabled = True Then
            If clockExists = True Then
                MessageBox.Show("Duplicate Clock Name, Please re-enter", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                cboTCClockName.Text = ""
                Exit Sub
            End If

            ' Modem clocks are refused here, before any connect attempt is made.
            If selClock.CommType = "M" Then

                MessageBox.Show("Modem clocks are currently not supported.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub

            End If
            ' For a direct clock, a NotFound status from GetTCStatus leads to
            ' DisconnectIxnoNorClocks on the Serial engine before the connect attempt below.
            If selClock.CommType = "D" Then
                Status = General.GetTCStatus(selClock, True)
                If Status = General.TimeClockStatus.NotFound Then
                    General.DisconnectIxnoNorClocks(Engine)
                End If
            End If

            ' AddVirtualClock runs on a thread-pool thread through BeginInvoke. ADDVClockInfo is
            ' passed both as its argument and as the state object for WaitForClockConnectCallback.
            ' The progress bar range is 0 to 60, matching MaxWaitTime.
            Dim ADDVCaller As New Func(Of ClockConnectInfo, Integer)(AddressOf AddVirtualClock)
            Dim ADDVClockInfo As New ClockConnectInfo
            ADDVClockInfo.EngineName = Engine
            ADDVClockInfo.MaxWaitTime = 60
            ADDVClockInfo.TargetClock = selClock
            ADDVClockInfo.UpDateDlg = New StatusFrm(True, True)
            ADDVClockInfo.UpDateDlg.SetTitle("Clock Connect")
            ADDVClockInfo.UpDateDlg.ProgressBar1.Minimum = 0
            ADDVClockInfo.UpDateDlg.ProgressBar1.Maximum = ADDVClockInfo.MaxWaitTime
            ' Reading Handle creates the dialog's window handle on the UI thread before the
            ' background call is started.
            Dim otherThreadsHandle As IntPtr = ADDVClockInfo.UpDateDlg.Handle
            Cursor = Cursors.WaitCursor
            Dim asynchResult As IAsyncResult = ADDVCaller.BeginInvoke(ADDVClockInfo, AddressOf WaitForClockConnectCallback, ADDVClockInfo)
            ' ShowDialog blocks the UI thread until the dialog closes. WaitOne then waits until
            ' the background call has also finished, so FoundClock and Result hold their final
            ' values when read below.
            ADDVClockInfo.UpDateDlg.ShowDialog()
            asynchResult.AsyncWaitHandle.WaitOne()
            Cursor = Cursors.Default
            ADDVClockInfo.UpDateDlg.Dispose()
            ' These are the Result codes as tested here: -1 suppresses the not-found message, 1
            ' means found but offline, and only 2 together with a FoundClock goes on to save. For
            ' example, Result 1 with a FoundClock shows the not-online message and returns.
            If ADDVClockInfo.FoundClock Is Nothing Then
                If ADDVClockInfo.Result <> -1 Then
                    MessageBox.Show("Clock with Serial Number '" & selClock.ClockSerial & "' cannot be found.",
                                    "Clock Connect",
                                    MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                End If
                Exit Sub
            End If

            If ADDVClockInfo.Result = 1 Then
                MessageBox.Show("Clock '" & selClock.ClockName & "' was found but is not online." & vbCrLf & "Cannot add clock at this time." & vbCrLf & "Please check clock connections",
                                "Information",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            If ADDVClockInfo.Result <> 2 Or ADDVClockInfo.FoundClock Is Nothing Then
                MessageBox.Show("Unable to add clock '" & selClock.ClockName & "'",
                     "Error",
                     MessageBoxButtons.OK,
                     MessageBoxIcon.Exclamation)

                Exit Sub
            End If

            'Populate the clock record from the found clock information
            FoundClock = ADDVClockInfo.FoundClock
            UpdateClockFromDetails(selClock, FoundClock)

            ' Biometric clocks start with one-finger enrollment, and all others get none.
            If selClock.Biometrics <> NOBIOMETRICS Then
                selClock.Enrollment = ONEFINGER
            Else
                selClock.Enrollment = NOFINGER

            End If

            ' AddNewClockDBRecord returns a negative value on failure, and then neither follow-up
            ' list is touched. A new biometric clock is queued once in
            ' ManageEnrollments.listNewClocks. A new Ethernet clock is named in
            ' listClockHostUpdate, and btnUpdateClock_Click removes that name after a successful
            ' download.
            If General.AddNewClockDBRecord(selClock, False, True) >= 0 Then

                If ManageEnrollments.listNewClocks.Contains(selClock) = False And selClock.Biometrics <> NOBIOMETRICS Then

                    ManageEnrollments.listNewClocks.Add(selClock)
                End If

                If selClock.CommType = "E" Then
                    listClockHostUpdate.Add(selClock.ClockName)
                End If
            End If
        End If
        ' Change path. Details are read synchronously with GetTCDetails, which holds the UI thread
        ' under a wait cursor, and the refreshed record then overwrites the stored one.
        If btnTCChange.Enabled = True Then
            ' Get result and clock info
            Cursor = Cursors.WaitCursor
            FoundClock = General.GetTCDetails(selClock, True)
            Cursor = Cursors.Default
            If FoundClock Is Nothing Then
                MessageBox.Show("Clock with Serial Number '" & selClock.ClockSerial & "' cannot be found.",
                                "Clock Update",
                                 MessageBoxButtons.OK,
                                 MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            UpdateClockFromDetails(selClock, FoundClock)
            General.UpdateClockDBRecord(selClock)
        End If

        ' Hiding and then showing the panel forces it to be redrawn. The Next and port-config
        ' buttons are then disabled and hidden.
        pnlTimeclockConnections.Visible = False
        pnlTimeclockConnections.Visible = True
        btnTCNext.Enabled = False
        btnTCNext.Visible = False
        btnTCPortConfig.Enabled = False
        btnTCPortConfig.Visible = False
        Cursor = Cursors.Default
        Exit Sub

        General.putMsg(Err.Description, "", False)
        MessageBox.Show("Additional Clock Write Exception")
        Resume Next

    End Sub

    ''' <summary>
    ''' Loads the chosen clock for the time-settings menu. defaultClockVal resets selClock before
    ''' GetClock fills it by name, so any field GetClock does not set keeps its default value rather
    ''' than the previous clock's.
    ''' </summary>
    Private Sub cboTSClockName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTSClockName.SelectedIndexChanged
        If cboTSClockName.SelectedIndex > -1 Then
            General.defaultClockVal(selClock)
            General.GetClock(cboTSClockName.Text, "Name", selClock)
            clockSelectedIndex = cboTSClockName.SelectedIndex
            clockSelectedText = cboTSClockName.Text
        End If
        ' submenuActive = 1 is what lets pnlSubMenu_VisibleChanged draw its indicator lines, and
        ' toggling pnlSubMenu's visibility below triggers that drawing.
        submenuActive = 1
        pnlTSWorkArea.Visible = False
        pnlSubMenu.Controls.Add(btnUpdateClock)
        btnUpdateClock.Enabled = True
        btnUpdateClock.Visible = True
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True

        ' The saved index and text are put back after the sub-menu is rebuilt. The time-update
        ' flag and its radio button are then cleared, and the first sub-menu entry is opened with
        ' no selection highlight recorded.
        doWriteSubMenu(menuIndex)
        btnUpdateClock.Enabled = True
        btnUpdateClock.Visible = True
        cboTSClockName.SelectedIndex = clockSelectedIndex
        cboTSClockName.Text = clockSelectedText
        General.updateTime = False
        rdoUpdateClockTime.Checked = False
        submenuClick(0)
        doBasicSetup()
        submenuClicked(0) = 0
        submenuSelected(0) = 0
    End Sub

    ''' <summary>
    ''' Validates selClock's transfers and tips settings, checks that the clock is reachable, saves
    ''' the record and downloads it to the clock. Ethernet clocks may also get their host name
    ''' pushed, and any clock may get a host-search script and a reset. Validation errors are
    ''' collected in errmsg and shown together, while any runtime error jumps to SaveBadClockRec.
    ''' </summary>
    Private Sub btnUpdateClock_Click(sender As Object, e As EventArgs) Handles btnUpdateClock.Click
        Dim errmsg As String = ""
        Dim resultmsg As String = ""
        Dim resetNeeded As Boolean = False
        Dim SendResult As Boolean = False
        Dim hostSearchChanged As Boolean = False
        Dim newHostSearchState As Integer = -1


        On Error GoTo SaveBadClockRec
        Cursor = Cursors.WaitCursor

        'Flag a failure if the clock is going to use transfers
        If (selClock.TransfersKey = 1) Then
            If (selClock.TransfersJob = 0) And (selClock.TransfersDept = 0) Then
                errmsg = "Transfers are enabled. Please select Job, " & vbCrLf &
                        "Department or both. " & vbCrLf
            End If

            If (selClock.TransfersJob = 1) Then
                If (selClock.JobLength = 0) Then
                    errmsg += "Job Field Length cannot be 0" & vbCrLf
                End If
            End If


            If (selClock.TransfersDept = 1) Then
                If (selClock.DeptLength = 0) Then
                    errmsg += "Dept Field Length cannot be 0" & vbCrLf
                End If
            End If
        End If

        ' When tips are enabled, one of the two tips modes set by rdoTips_Click or
        ' rdoTipsandGR_Click is required, and then a currency symbol from the currency radio
        ' handlers.
        If selClock.TipsAndGR = 1 Then
            If selClock.TipsOnly = 0 And selClock.TipsPlusGR = 0 Then
                errmsg += "Tips and Gross receipts is Enabled" & vbCrLf & "Please select ""Tips"" or ""Tips and Gross Receipts"" " & vbCrLf
            Else

                'Need to enter a Currency Symbol
                If selClock.CurrencySymbol = "" Then
                    errmsg += "Please Select Currency Type" & vbCrLf
                End If
            End If
        End If

        Dim status1 As General.TimeClockStatus

        ' Ethernet and direct clocks must report OnLine within the wait of 30, while other clocks
        ' are blocked only when NotFound. Either failure assigns errmsg rather than appending to
        ' it, so it replaces any validation messages gathered above.
        If (selClock.CommType = "E") Or (selClock.CommType = "D") Then
            status1 = General.WaitForClockAvailable(selClock, 30, True)
            If status1 <> General.TimeClockStatus.OnLine Then
                errmsg = "Clock " & selClock.ClockName & " is not available."
            End If
        Else
            status1 = General.WaitForClockAvailable(selClock, 30, False)
            If status1 = General.TimeClockStatus.NotFound Then
                errmsg = "Clock " & selClock.ClockName & " is not available."
            End If
        End If

        ' CheckState values are Unchecked = 0, Checked = 1 and Indeterminate = 2. A
        ' newHostSearchState of 1 sends the On script; 0 or 2 sends the Off script.
        If (selClock.HostSearchEnabled <> chkboxHostSearch.CheckState) Then
            newHostSearchState = chkboxHostSearch.CheckState
            hostSearchChanged = True
        End If

        ' The steps run in order: database save (-1 is failure), clearing LastError, then
        ' SetupDownload with vFilesOnly (0 is success). From here on General.LastError gates each
        ' later step, so a failed script skips the host-search save and the reset.
        If errmsg = "" Then
            If General.UpdateClockDBRecord(selClock) <> -1 Then
                General.ClearLastError()

                If General.SetupDownload(selClock, General.enrollmentUpdateType.vFilesOnly) = 0 Then
                    If selClock.CommType = "E" Then
                        If chkboxUpdateHostName.Checked Then
                            ' A host name change sets resetNeeded, so the clock is reset after
                            ' the other changes.
                            General.setgetHostIP_ByComputerName(selClock, True, False, False)
                            resetNeeded = True
                        End If
                        ' Removing the name drops this Ethernet clock from the pending host-update
                        ' list filled when it was added, whether or not the host name box is
                        ' checked.
                        listClockHostUpdate.Remove(selClock.ClockName)
                    End If

                    ' Ethernet clocks receive scripts by ClockID through SendScript, and other
                    ' clocks through PutSerialStatusScript with defaultSerialScriptDelay. A
                    ' negative return shows LastErrorMessage.
                    If hostSearchChanged And General.LastError = 0 Then
                        If newHostSearchState = 1 Then
                            If selClock.CommType = "E" Then
                                If General.SendScript(selClock.ClockID, "SetNetCatOn.script") < 0 Then
                                    MessageBox.Show(General.LastErrorMessage, "Error", MessageBoxButtons.OK)
                                End If
                            Else
                                If General.PutSerialStatusScript(selClock, "SetNetCatOn.script", defaultSerialScriptDelay) < 0 Then
                                    MessageBox.Show(General.LastErrorMessage, "Error", MessageBoxButtons.OK)
                                End If
                            End If
                        Else
                            If selClock.CommType = "E" Then
                                If General.SendScript(selClock.ClockID, "SetNetCatOff.script") < 0 Then
                                    MessageBox.Show(General.LastErrorMessage, "Error", MessageBoxButtons.OK)
                                End If
                            Else
                                If General.PutSerialStatusScript(selClock, "SetNetCatOff.script", defaultSerialScriptDelay) < 0 Then
                                    MessageBox.Show(General.LastErrorMessage, "Error", MessageBoxButtons.OK)
                                End If
                            End If
                        End If
                        ' HostSearchEnabled is stored, and the record saved a second time, only
                        ' when no error has been recorded. After a failed send the database keeps
                        ' the old state, and the checkbox still differs on the next update.
                        If General.LastError = 0 Then
                            selClock.HostSearchEnabled = newHostSearchState
                            General.UpdateClockDBRecord(selClock)
                            resetNeeded = True
                        End If
                    End If
                    ' The reset is sent only when a host name or host-search change set
                    ' resetNeeded and no error has been recorded since ClearLastError.
                    If resetNeeded And General.LastError = 0 Then
                        If selClock.CommType = "E" Then
                            If General.SendScript(selClock.ClockID, "Reset.script") < 0 Then
                                MessageBox.Show(General.LastErrorMessage, "Error", MessageBoxButtons.OK)
                            End If
                        Else
                            If General.PutSerialStatusScript(selClock, "Reset.script", defaultSerialScriptDelay) < 0 Then
                                MessageBox.Show(General.LastErrorMessage, "Error", MessageBoxButtons.OK)
                            End If
                        End If
                    End If
                    ' The success message mentions the restart only when resetNeeded is set. An
                    ' error at any script step gives the generic send-failure message instead.
                    If General.LastError = 0 Then
                        If Not resetNeeded Then
                            MessageBox.Show("Update successfully posted to clock " & selClock.ClockName, "TCM Clock Update")
                            General.debugWTL(DebugLevels.Critical, "Update successfully posted to clock.")
                        Else
                            MessageBox.Show("Update successfully posted to clock " & selClock.ClockName & vbCrLf & "Clock is restarting.", "TCM Clock Update")
                            General.debugWTL(DebugLevels.Critical, "Update successfully posted to clock.")
                        End If
                    Else
                        MessageBox.Show("Error sending update to clock " & selClock.ClockName, "Error")
                        General.debugWTL(DebugLevels.Critical, "Error sending update to clock.")
                    End If
                Else
                    ' This branch handles a SetupDownload failure. LastErrorMessage is shown when
                    ' it is set, and otherwise a generic check-connections hint titled with the
                    ' clock name.
                    If String.IsNullOrEmpty(General.LastErrorMessage) Then
                        MessageBox.Show("Clock Update failed. Check connections and verify clock online, then retry.",
                              selClock.ClockName)
                    Else
                        MessageBox.Show("Clock Update failed." & vbCrLf & General.LastErrorMessage)
                    End If
                    General.debugWTL(DebugLevels.Critical, "Clock Update failed. Check connections and verify clock online, then retry update.")
                End If
            Else
                MessageBox.Show("Update failed on a database error.")
                General.debugWTL(DebugLevels.Critical, "Update failed on a database error.")
            End If
        Else
            MessageBox.Show(errmsg)
            General.debugWTL(DebugLevels.Info, errmsg)
        End If
        Cursor = Cursors.Default

        Exit Sub
' Reached through On Error from any runtime error above. It restores the cursor, but nothing
' already saved or sent is undone.
SaveBadClockRec:
        Cursor = Cursors.Default
        MessageBox.Show("Clock Edit Error, Please correct Clock Setup")

    End Sub

    ''' <summary>
    ''' Each time the panel becomes visible, syncs the last-punch and PIN-entry radio pairs and the
    ''' repunch interval from selClock. PinEntry 0 means disabled and any other value enables it.
    ''' Assigning nudRepunchInterval.Value throws if RepunchInterval lies outside the control's
    ''' Minimum to Maximum range.
    ''' </summary>
    Private Sub pnlLastPunch_VisibleChanged(sender As Object, e As EventArgs) Handles pnlLastPunch.VisibleChanged
        If pnlLastPunch.Visible Then
            Dim isDisabled As Boolean
            isDisabled = selClock.LastPunch = LASTPUNCHDISABLE
            If isDisabled Then
                rdoLastPunchDisable.Checked = True
                rdoLastPunchEnable.Checked = False
            Else
                rdoLastPunchDisable.Checked = False
                rdoLastPunchEnable.Checked = True
            End If
            isDisabled = selClock.PinEntry = 0
            If isDisabled Then
                rdoEnablePinEntry.Checked = False
                rdoDisablePinEntry.Checked = True
            Else
                rdoEnablePinEntry.Checked = True
                rdoDisablePinEntry.Checked = False
            End If
            nudRepunchInterval.Value = selClock.RepunchInterval
        End If
    End Sub

    ''' <summary>
    ''' Loads the chosen clock for this menu the same way as cboTSClockName_SelectedIndexChanged and
    ''' hides the status and host-name labels. It also marks the first sub-menu entry as selected,
    ''' so the redraw triggered below highlights it.
    ''' </summary>
    Private Sub cboASClockName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboASClockName.SelectedIndexChanged

        If cboASClockName.SelectedIndex > -1 Then
            General.defaultClockVal(selClock)
            General.GetClock(cboASClockName.Text, "Name", selClock)
            clockSelectedIndex = cboASClockName.SelectedIndex
            clockSelectedText = cboASClockName.Text
        End If

        lblTimeclockStatus.Enabled = False
        lblTimeclockStatus.Visible = False
        lblHostNameTitle.Enabled = False
        lblHostNameTitle.Visible = False
        lblHostNameData.Enabled = False
        lblHostNameData.Visible = False
        submenuActive = 1
        submenuSelected(0) = 1
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True
        doWriteSubMenu(menuIndex)
    End Sub


    Private Sub Button2_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Formats each of the three welcome-message lines to exactly lenWelcomeMessage characters:
    ''' longer text is cut, empty text becomes all spaces, and shorter text is centred with any odd
    ''' extra space on the right. With a width of 20, HELLO (5) gets (20-5)\2 = 7 leading spaces
    ''' from PadLeft to 12, then PadRight to 20 adds 8 trailing spaces.
    ''' </summary>
    Private Sub btnWelcomeOK_Click(sender As Object, e As EventArgs) Handles btnWelcomeOK.Click
        Try
            ' Text of exactly lenWelcomeMessage characters takes the Substring branch and comes
            ' out unchanged.
            If Not String.IsNullOrEmpty(txtWelcomeMessage.Text) And txtWelcomeMessage.TextLength >= lenWelcomeMessage Then
                txtWelcomeMessage.Text = txtWelcomeMessage.Text.Substring(0, lenWelcomeMessage)
            Else
                If String.IsNullOrEmpty(txtWelcomeMessage.Text) Then
                    txtWelcomeMessage.Text = txtWelcomeMessage.Text.PadRight(lenWelcomeMessage, " "c)
                Else
                    Dim paddingLen As Integer = (lenWelcomeMessage - txtWelcomeMessage.TextLength) \ 2
                    txtWelcomeMessage.Text = txtWelcomeMessage.Text.PadLeft(txtWelcomeMessage.TextLength + paddingLen, " "c)
                    txtWelcomeMessage.Text = txtWelcomeMessage.Text.PadRight(lenWelcomeMessage, " "c)
                End If
            End If
            If Not String.IsNullOrEmpty(txtWelcomeMessage1.Text) And txtWelcomeMessage1.TextLength >= lenWelcomeMessage Then
                txtWelcomeMessage1.Text = txtWelcomeMessage1.Text.Substring(0, lenWelcomeMessage)
            Else
                If String.IsNullOrEmpty(txtWelcomeMessage1.Text) Then
                    txtWelcomeMessage1.Text = txtWelcomeMessage1.Text.PadRight(lenWelcomeMessage, " "c)
                Else
                    Dim paddingLen As Integer = (lenWelcomeMessage - txtWelcomeMessage1.TextLength) \ 2
                    txtWelcomeMessage1.Text = txtWelcomeMessage1.Text.PadLeft(txtWelcomeMessage1.TextLength + paddingLen, " "c)
                    txtWelcomeMessage1.Text = txtWelcomeMessage1.Text.PadRight(lenWelcomeMessage, " "c)
                End If
            End If
            If Not String.IsNullOrEmpty(txtWelcomeMessage2.Text) And txtWelcomeMessage2.TextLength >= lenWelcomeMessage Then
                txtWelcomeMessage2.Text = txtWelcomeMessage2.Text.Substring(0, lenWelcomeMessage)
            Else
                If String.IsNullOrEmpty(txtWelcomeMessage2.Text) Then
                    txtWelcomeMessage2.Text = txtWelcomeMessage2.Text.PadRight(lenWelcomeMessage, " "c)
                Else
                    Dim paddingLen As Integer = (lenWelcomeMessage - txtWelcomeMessage2.TextLength) \ 2
                    txtWelcomeMessage2.Text = txtWelcomeMessage2.Text.PadLeft(txtWelcomeMessage2.TextLength + paddingLen, " "c)
                    txtWelcomeMessage2.Text = txtWelcomeMessage2.Text.PadRight(lenWelcomeMessage, " "c)
                End If
            End If
            ' The lines are joined without separators, so each line's position in the stored
            ' message depends on the fixed width. If all three lines are blank, the stored message
            ' is empty rather than a run of spaces.
            Dim newMessage As String = txtWelcomeMessage.Text & txtWelcomeMessage1.Text & txtWelcomeMessage2.Text
            Dim newMessageAllSpaces As Boolean = newMessage.All(Function(character) character = " "c)
            If newMessageAllSpaces Then
                selClock.WelcomeMessage = ""
            Else
                selClock.WelcomeMessage = newMessage
            End If
            If General.UpdateClockDBRecord(selClock) = -1 Then
                MessageBox.Show("Clock Database Update Failed.")
            Else
                MessageBox.Show("Welcome Message Accepted.")
            End If
        Catch ex As Exception
            ' Any exception during formatting or saving ends here, and the text boxes keep
            ' whatever padding had already been applied.
            MessageBox.Show("Invalid Contents of Welcome Message")
        End Try

    End Sub

    ''' <summary>
    ''' Reveals the comm-type label and the three connection radio buttons, hides the Next button,
    ''' and puts focus on Ethernet.
    ''' </summary>
    Private Sub btnTCNext_Click(sender As Object, e As EventArgs) Handles btnTCNext.Click
        lblTCCommType.Enabled = True
        lblTCCommType.Visible = True
        rdoTCEthernet.Enabled = True
        rdoTCEthernet.Visible = True
        rdoTCModem.Enabled = True
        rdoTCModem.Visible = True
        rdoTCDirect.Enabled = True
        rdoTCDirect.Visible = True
        btnTCNext.Enabled = False
        btnTCNext.Visible = False
        rdoTCEthernet.Focus()

    End Sub


    ''' <summary>
    ''' Draws the sub-menu decorations with CreateGraphics, which paints directly and is lost on the
    ''' panel's next repaint. They are redrawn only when the panel becomes visible while
    ''' submenuActive is 1. A 3-pixel line marks the right edge, and each entry whose
    ''' submenuSelected flag is 1 gets a 25-pixel-wide bar at x = 0.
    ''' </summary>
    Private Sub pnlSubMenu_VisibleChanged(sender As Object, e As EventArgs) Handles pnlSubMenu.VisibleChanged
        If pnlSubMenu.Visible Then
            If submenuActive = 1 Then
                Dim pen1 As New Pen(CType(clrConverter.ConvertFromString("#d5e2a4"), Color))
                pen1.Width = 3
                Dim gfx As Graphics = pnlSubMenu.CreateGraphics
                gfx.DrawLine(pen1, pnlSubMenu.Width - 3, 0, pnlSubMenu.Width - 3, pnlSubMenu.Height)


                Dim submenuLength = 0

                ' menuIndex 2 uses the submenuTS entries and menuIndex 5 uses submenuAS. Any other
                ' menu draws no bars.
                If menuIndex = 2 Then
                    submenuLength = submenuTS.Length
                Else
                    If menuIndex = 5 Then
                        submenuLength = submenuAS.Length
                    Else
                        submenuLength = 0
                    End If
                End If

                If submenuLength > 0 Then
                    ' The loop includes submenuLength itself, so submenuSelected must have at
                    ' least submenuLength + 1 entries. For example, the bar for entry 2 runs from
                    ' y = submenuTop + 2 * heightMenu down 13 pixels.
                    For idxSM As Integer = 0 To submenuLength
                        If submenuSelected(idxSM) = 1 Then

                            pen1.Width = 25
                            gfx.DrawLine(pen1, 0, submenuTop + (idxSM * heightMenu), 0, submenuTop + idxSM * heightMenu + 13)
                        End If

                    Next
                End If
                pen1.Dispose()
                gfx.Dispose()



            End If
        End If
    End Sub

    ''' <summary>
    ''' Each option handler below writes one selClock field and saves the whole record at once, with
    ''' -1 from UpdateClockDBRecord as the failure value. The field stays changed in memory even
    ''' when the save fails.
    ''' </summary>
    Private Sub rdoUSFormat_Click(sender As Object, e As EventArgs) Handles rdoUSFormat.Click
        selClock.DateFormat = DATEFORMATUS
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    Private Sub rdoEuropeanFormat_Click(sender As Object, e As EventArgs) Handles rdoEuropeanFormat.Click
        selClock.DateFormat = DATEFORMATEU

        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    Private Sub rdoTimeFormat12_Click(sender As Object, e As EventArgs) Handles rdoTimeFormat12.Click
        selClock.TimeFormat = TIMEFORMAT12

        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    Private Sub rdoTimeFormat24_Click(sender As Object, e As EventArgs) Handles rdoTimeFormat24.Click
        selClock.TimeFormat = TIMEFORMAT24
        '24Hr

        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If

    End Sub

    Private Sub rdoLunchKeyDisable_Click(sender As Object, e As EventArgs) Handles rdoLunchKeyDisable.Click

        selClock.LunchKey = LUNCHKEYDISABLE
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If

    End Sub

    Private Sub rdoLunchKeyEnable_Click(sender As Object, e As EventArgs) Handles rdoLunchKeyEnable.Click

        selClock.LunchKey = LUNCHKEYENABLE

        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If

    End Sub

    Private Sub rdoLastPunchDisable_Click(sender As Object, e As EventArgs) Handles rdoLastPunchDisable.Click
        selClock.LastPunch = LASTPUNCHDISABLE
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    Private Sub rdoLastPunchEnable_Click(sender As Object, e As EventArgs) Handles rdoLastPunchEnable.Click
        selClock.LastPunch = LASTPUNCHENABLE
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    ''' <summary>
    ''' Job-only transfers: the Job flag is set and Dept cleared, the job combo moves to its single
    ''' position, and the dept combo is hidden. A stored length is shown as a two-character
    ''' right-aligned string, so JobLength 5 selects " 5", and the combo items must use that form to
    ''' match.
    ''' </summary>
    Private Sub rdoTransferJob_Click(sender As Object, e As EventArgs) Handles rdoTransferJob.Click

        selClock.TransfersJob = 1
        selClock.TransfersDept = 0

        cboTransferJob.Location = New Point(locTransJobH, locTransJobV)
        cboTransferJob.Enabled = True
        cboTransferJob.Visible = True

        If selClock.JobLength <> 0 Then

            cboTransferJob.SelectedItem = selClock.JobLength.ToString().PadLeft(2)
        End If

        cboTransferDept.Enabled = False
        cboTransferDept.Visible = False
        lblTransferFieldLen.Enabled = True
        lblTransferFieldLen.Visible = True

        If General.UpdateClockDBRecord(selClock) = -1 Then
            General.debugWTL(DebugLevels.Critical, "DB Update Fail transfer job.")
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    ''' <summary>
    ''' Dept-only transfers, mirroring rdoTransferJob_Click with the roles of the two combos
    ''' swapped.
    ''' </summary>
    Private Sub rdoTransferDepartment_Click(sender As Object, e As EventArgs) Handles rdoTransferDepartment.Click

        selClock.TransfersDept = 1
        selClock.TransfersJob = 0

        cboTransferDept.Location = New Point(locTransDeptH, locTransDeptV)
        cboTransferDept.Enabled = True
        cboTransferDept.Visible = True
        If selClock.DeptLength <> 0 Then
            cboTransferDept.SelectedItem = selClock.DeptLength.ToString().PadLeft(2)
        End If

        cboTransferJob.Enabled = False
        cboTransferJob.Visible = False
        lblTransferFieldLen.Enabled = True
        lblTransferFieldLen.Visible = True

        If General.UpdateClockDBRecord(selClock) = -1 Then

            General.debugWTL(DebugLevels.Critical, "DB Update Fail transfer dept.")
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    ''' <summary>
    ''' Both transfers: the two combos sit side by side at vertical position locTransBV, and
    ''' non-zero stored lengths are preselected as in rdoTransferJob_Click.
    ''' </summary>
    Private Sub rdoTransferBoth_Click(sender As Object, e As EventArgs) Handles rdoTransferBoth.Click

        selClock.TransfersDept = 1
        selClock.TransfersJob = 1

        cboTransferJob.Location = New Point(locTransJBH, locTransBV)
        cboTransferJob.Enabled = True
        cboTransferJob.Visible = True
        cboTransferDept.Location = New Point(locTransDeptH, locTransBV)
        cboTransferDept.Enabled = True
        cboTransferDept.Visible = True
        lblTransferFieldLen.Enabled = True
        lblTransferFieldLen.Visible = True
        If selClock.JobLength <> 0 Then
            cboTransferJob.SelectedItem = selClock.JobLength.ToString().PadLeft(2)
        End If
        If selClock.DeptLength <> 0 Then
            cboTransferDept.SelectedItem = selClock.DeptLength.ToString().PadLeft(2)
        End If

        If General.UpdateClockDBRecord(selClock) = -1 Then
            General.debugWTL(DebugLevels.Critical, "DB Update Fail transfer both.")
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    ''' <summary>
    ''' Euro and pound symbols come from General. The two dollar options store different strings: "
    ''' $" with two leading spaces for USD and a bare "$" for AUD. btnUpdateClock_Click only
    ''' requires that the symbol is not empty.
    ''' </summary>
    Private Sub rdoTandGREuro_Click(sender As Object, e As EventArgs) Handles rdoTandGREuro.Click
        selClock.CurrencySymbol = General.curEuro
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If

    End Sub

    Private Sub rdoTandGRPound_Click(sender As Object, e As EventArgs) Handles rdoTandGRPound.Click
        selClock.CurrencySymbol = General.curPound
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If

    End Sub

    Private Sub rdoTandGRUSD_Click(sender As Object, e As EventArgs) Handles rdoTandGRUSD.Click
        selClock.CurrencySymbol = "  $"
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If

    End Sub

    Private Sub rdoTandGRAUD_Click(sender As Object, e As EventArgs) Handles rdoTandGRAUD.Click
        selClock.CurrencySymbol = "$"
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If

    End Sub

    ''' <summary>
    ''' The two tips modes are set as opposite flags, and btnUpdateClock_Click requires one of them
    ''' to be 1 when TipsAndGR is on.
    ''' </summary>
    Private Sub rdoTips_Click(sender As Object, e As EventArgs) Handles rdoTips.Click
        selClock.TipsOnly = 1
        selClock.TipsPlusGR = 0
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub
    Private Sub rdoTipsandGR_Click(sender As Object, e As EventArgs) Handles rdoTipsandGR.Click
        selClock.TipsPlusGR = 1
        selClock.TipsOnly = 0
        If General.UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

End Class
