' Manages the schedule screen, clock enrollment and repunch settings, host registration, the
' Ethernet and Serial engines, and navigation to the port setup screen. The Change and Delete
' buttons list the root-folder Task Scheduler tasks whose names start with "ADPTCM" and set
' modeCollSched. Picking a task from the list then raises TextChanged, which calls the Next step,
' and modeCollSched chooses whether that step edits or deletes. The task list is built in the
' form-level array schTaskNames, and the clock handlers update and persist the shared selClock
' record. Option Compare Text makes the = and <> string tests in this file ignore case, which
' includes the "ADPTCM" prefix and the "D"/"W" schedule types.
Option Compare Text

Imports TCMUtils.General
Imports System.Threading
Imports Microsoft.Win32.TaskScheduler
Imports System.Data.SQLite
Imports System.ServiceProcess

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Schedules Events"

#Region "Schedule Collection Events"
    ''' <summary>
    ''' Checks the schedule name, then acts by mode. In add mode, Next is shown only while the text
    ''' is not empty. In any other mode, including the empty mode set by setupCollSchScreen, text
    ''' that matches a list item goes straight to btnCollScheduleNext_Click, so picking a schedule
    ''' works as pressing Next. Free text makes the form beep and resets the box to the
    ''' strPleaseSelect prompt.
    ''' </summary>
    Private Sub cboCollScheduleName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCollScheduleName.TextChanged
        ' The two prompt strings are skipped, so placeholder text is never checked for illegal
        ' characters.
        If (cboCollScheduleName.Text <> strEnterSchName) And (cboCollScheduleName.Text <> strSelectNamePrompt) Then
            ' Text is a property passed ByRef, so VB copies the stripped result back into the box.
            ' That write raises TextChanged again, and the nested pass finds nothing to strip. For
            ' example, "Night/Run" becomes "NightRun" and the message appears once.
            If replaceChars(cboCollScheduleName.Text, "\/:*?<>|\""") = -1 Then
                MessageBox.Show("Schedule name cannot contain any of the following characters: '\/:*?<>|\""'. Please correct.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        If modeCollSched = modeAdd Then
            If cboCollScheduleName.Text <> "" Then
                btnCollScheduleNext.Enabled = True
                btnCollScheduleNext.Visible = True
            Else
                btnCollScheduleNext.Enabled = False
                btnCollScheduleNext.Visible = False
            End If
        Else
            If (cboCollScheduleName.SelectedIndex = -1) Then
                Beep()
                cboCollScheduleName.Text = strPleaseSelect
            Else
                btnCollScheduleNext_Click(sender, e)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Removes each character of charsToSearchFor from stringToSearch, one character at a time. If
    ''' anything was removed, it writes the cleaned text back through the ByRef argument and returns
    ''' -1. Otherwise it leaves the argument alone and returns 0, which includes an empty input or
    ''' an empty character set.
    ''' </summary>
    Private Function replaceChars(ByRef stringToSearch As String, ByVal charsToSearchFor As String) As Integer
        Dim i As Integer
        Dim s As String
        Dim tmpStringToSearch As String

        tmpStringToSearch = stringToSearch
        For i = 0 To charsToSearchFor.Length - 1
            s = charsToSearchFor.Substring(i, 1)
            ' String.Replace matches characters ordinally, so Option Compare Text has no effect
            ' here and only exact characters are removed.
            tmpStringToSearch = tmpStringToSearch.Replace(s, "")
        Next

        ' Any removal makes the string shorter, so inequality means at least one listed character
        ' was found.
        If tmpStringToSearch <> stringToSearch Then
            stringToSearch = tmpStringToSearch
            Return -1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Runs the next wizard step for the current modeCollSched. An empty name sends focus back to
    ''' the combo box instead.
    ''' </summary>
    Private Sub btnCollScheduleNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCollScheduleNext.Click
        If cboCollScheduleName.Text <> "" Then
            btnSchCancel.Enabled = True
            btnSchCancel.Visible = True

            btnSchSave.Enabled = True
            btnSchSave.Visible = True

            ' modeView has no step of its own and falls through without changes.
            Select Case modeCollSched
                Case modeAdd
                    lblRunType.Enabled = True
                    lblRunType.Visible = True
                    rdoFrequencyDaily.Enabled = True
                    rdoFrequencyWeekly.Enabled = True
                    rdoFrequencyDaily.Visible = True
                    rdoFrequencyWeekly.Visible = True

                    lblCollStartDate.Enabled = True
                    lblCollStartTime.Enabled = True
                    lblCollStartDate.Visible = True
                    lblCollStartTime.Visible = True
                    dtpCollDate.Enabled = True
                    dtpCollTime.Enabled = True
                    dtpCollDate.Visible = True
                    dtpCollTime.Visible = True

                    ' Setting Checked does not raise Click, so the handler is called directly to
                    ' run the same daily-layout code a user click would.
                    rdoFrequencyDaily.Checked = True
                    rdoFrequencyDaily_Click(sender, e)

                Case modeView

                Case modeChange
                    Dim tservice As New TaskService
                    GetScheduleDBList(connString)
                    ' SelectedItem is Nothing when the text was typed rather than picked from the
                    ' list.
                    If cboCollScheduleName.SelectedItem Is Nothing Then
                        MessageBox.Show("Please select the schedule to change.")
                    Else
                        ' Schedule is a structure, so its fields can be set without New. The
                        ' lookup fills mycoll by ScheduleName, and a return of 0 means the record
                        ' was found.
                        Dim mycoll As Schedule
                        mycoll.ScheduleName = cboCollScheduleName.SelectedItem.ToString
                        If GetScheduleDBRecordByName(mycoll, connString) = 0 Then
                            ' Both spinners are reset to 1 before the record is applied. A record
                            ' with a zero interval therefore shows 1 rather than a value left over
                            ' from an earlier schedule.
                            numSelDays.Value = 1
                            numSelWeeks.Value = 1
                            btnSchCancel.Enabled = True
                            btnSchCancel.Visible = True

                            btnSchSave.Enabled = True
                            btnSchSave.Visible = True

                            lblWindowsLogin.Enabled = True
                            lblWindowsLogin.Visible = True
                            lblUID.Enabled = True
                            lblUID.Visible = True
                            lblPassword.Enabled = True
                            lblPassword.Visible = True
                            txtPassword.Enabled = True
                            txtPassword.Visible = True
                            txtUser.Enabled = True
                            txtUser.Visible = True

                            lblRunType.Enabled = True
                            lblRunType.Visible = True
                            rdoFrequencyDaily.Enabled = True
                            rdoFrequencyWeekly.Enabled = True
                            rdoFrequencyDaily.Visible = True
                            rdoFrequencyWeekly.Visible = True

                            lblCollStartDate.Enabled = True
                            lblCollStartTime.Enabled = True
                            lblCollStartDate.Visible = True
                            lblCollStartTime.Visible = True
                            dtpCollDate.Enabled = True
                            dtpCollTime.Enabled = True
                            dtpCollDate.Visible = True
                            dtpCollTime.Visible = True

                            ' Type "D" shows the daily panel and hides the weeks-interval
                            ' controls. Type "W" shows the weekly panel, places the interval
                            ' controls, and hides the start date. Any other type leaves both
                            ' panels hidden, as the Change button left them.
                            If mycoll.ScheduleType = "D" Then
                                pnlCollWeekly.Enabled = False
                                pnlCollWeekly.Visible = False
                                pnlCollWeekly.Location = New Point(30, 285)
                                pnlCollDaily.Enabled = True
                                pnlCollDaily.Visible = True

                                lblCollStartDate.Enabled = True
                                lblCollStartDate.Visible = True
                                dtpCollDate.Enabled = True
                                dtpCollDate.Visible = True

                                lblEvery.Enabled = True
                                lblWeeks.Enabled = True
                                numSelWeeks.Enabled = False
                                lblEvery.Visible = False
                                lblWeeks.Visible = False
                                numSelWeeks.Visible = False

                                rdoFrequencyDaily.Checked = True
                            End If
                            If mycoll.ScheduleType = "W" Then
                                pnlCollWeekly.Enabled = True
                                pnlCollWeekly.Visible = True
                                pnlCollWeekly.Location = New Point(30, 285)

                                lblEvery.Location = New Point(225, 245)
                                numSelWeeks.Location = New Point(264, 242)
                                lblWeeks.Location = New Point(306, 245)

                                lblCollStartDate.Enabled = False
                                lblCollStartDate.Visible = False
                                dtpCollDate.Enabled = False
                                dtpCollDate.Visible = False

                                lblEvery.Enabled = True
                                lblWeeks.Enabled = True
                                numSelWeeks.Enabled = True
                                lblEvery.Visible = True
                                lblWeeks.Visible = True
                                numSelWeeks.Visible = True

                                rdoFrequencyWeekly.Checked = True
                            End If
                            If mycoll.ScheduleDate <> "" Then
                                ' The stored date is text applied through the picker's Text
                                ' setter, so it has to be in a form the picker can parse.
                                dtpCollDate.Text = (mycoll.ScheduleDate)
                            End If
                            If mycoll.ScheduleTime <> "" Then
                                ' Parsed as .NET's Text setter does; Mono's wants the long time pattern.
                                dtpCollTime.Value = DateTime.Parse(mycoll.ScheduleTime)
                            End If

                            ' Each box is set from the record, so no box of an earlier schedule
                            ' stays checked.
                            ckbMonday.Checked = (mycoll.DowM <> False)
                            ckbTuesday.Checked = (mycoll.DowT <> False)
                            ckbWednesday.Checked = (mycoll.DowW <> False)
                            ckbThursday.Checked = (mycoll.DowTh <> False)
                            ckbFriday.Checked = (mycoll.DowF <> False)
                            ckbSaturday.Checked = (mycoll.DowSa <> False)
                            ckbSunday.Checked = (mycoll.DowSu <> False)

                            ' Each flag can only check its radio button and never clears one. For
                            ' example, a record with DayInterval 3 checks rdoPeriodicDays and sets
                            ' numSelDays to 3. If no flag is set and DayInterval is 0, the radio
                            ' choice stays as it was.
                            If mycoll.EveryDay <> False Then rdoEveryDay.Checked = True
                            If mycoll.WeekDays <> False Then rdoWeekdays.Checked = True

                            If mycoll.DayInterval <> 0 Then
                                rdoPeriodicDays.Checked = True
                                numSelDays.Value = mycoll.DayInterval
                            End If
                            If mycoll.WeekInterval <> 0 Then numSelWeeks.Value = mycoll.WeekInterval

                        Else
                            MessageBox.Show("Requested Schedule not found.")

                        End If
                        mycoll = Nothing ' Need to kill the structure
                    End If
                ' Deletion removes the Task Scheduler task first and the database row second. If
                ' the row delete fails, the task is already gone and only a message reports it.
                ' doSchedules runs after either outcome.
                Case modeDelete
                    Dim tService As New TaskService
                    modeCollSched = modeDelete
                    If cboCollScheduleName.SelectedItem Is Nothing Then
                        MessageBox.Show("Please select a schedule to delete")
                    Else
                        ' Nothing is removed unless the user answers Yes.
                        If MessageBox.Show("Are you sure you want to remove schedule " + cboCollScheduleName.SelectedItem.ToString + "?", "Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                            Dim toDelete As TaskFolder
                            Dim tTask As Microsoft.Win32.TaskScheduler.Task

                            tTask = tService.GetTask(cboCollScheduleName.SelectedItem.ToString)
                            ' The list was built from the root folder, so the selected text is the
                            ' task's name in that folder.
                            tService.RootFolder.DeleteTask(cboCollScheduleName.SelectedItem.ToString, True)

                            Dim mySchedule As Schedule
                            mySchedule.ScheduleName = cboCollScheduleName.SelectedItem.ToString

                            If DeleteScheduleDBRecord(mySchedule) = 0 Then
                                MessageBox.Show("Schedule " & cboCollScheduleName.SelectedItem.ToString & " deleted.")
                            Else
                                MessageBox.Show("Data base error deleting schedule.")
                            End If
                            tService = Nothing
                            toDelete = Nothing
                            tTask = Nothing
                            mySchedule = Nothing
                            doSchedules()
                        End If
                    End If
            End Select
        Else
            cboCollScheduleName.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Enters change mode: it hides both schedule panels, disables Add and Delete, and fills the
    ''' combo box with the matching task names for the user to pick from.
    ''' </summary>
    Private Sub btnCollScheduleChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCollScheduleChange.Click
        modeCollSched = modeChange
        btnSchCancel.Enabled = True
        btnSchCancel.Visible = True
        Dim tService As New TaskService

        pnlCollWeekly.Visible = False
        pnlCollDaily.Visible = False

        btnCollScheduleAdd.Enabled = False
        btnCollScheduleDelete.Enabled = False

        Try

            Dim schCollFolder As TaskFolder
            schCollFolder = tService.GetFolder("\")

            For Each task As Microsoft.Win32.TaskScheduler.Task In schCollFolder.Tasks
                ' The length guard keeps Substring from throwing on names shorter than six
                ' characters. Under Option Compare Text the prefix test ignores case.
                If task.Name.Length >= 6 Then
                    If task.Name.Substring(0, 6) = "ADPTCM" Then
                        ' schTaskNames grows by one slot per match. ReDim Preserve with the old
                        ' Length as the new upper bound adds exactly one slot. For example, with 2
                        ' names the bound becomes 2 and the new name goes to index 2.
                        If schTaskNames Is Nothing Then
                            ReDim schTaskNames(0)
                            schTaskNames(0) = task.Name
                        Else
                            ReDim Preserve schTaskNames(schTaskNames.Length)
                            schTaskNames(schTaskNames.Length - 1) = task.Name
                        End If
                    End If
                End If
            Next
            ' If no task matches, the user is told and doSchedules is called.
            If schTaskNames Is Nothing Then
                MessageBox.Show("No active PRIRORIO Communication tasks to display.")
                doSchedules()
            Else
                cboCollScheduleName.Items.Clear()
                For Each collSch As String In schTaskNames
                    cboCollScheduleName.Items.Add(collSch)
                Next
                lblCollScheduleName.Enabled = True
                lblCollScheduleName.Visible = True
                cboCollScheduleName.Enabled = True
                cboCollScheduleName.Visible = True
                ' The prompt stays until the user picks an item. Picking raises TextChanged, which
                ' runs the Next step in this mode, so the Next button is kept hidden.
                cboCollScheduleName.Text = strPleaseSelect
                btnCollScheduleNext.Enabled = False
                btnCollScheduleNext.Visible = False

            End If
            ' The array is cleared so the next listing starts empty instead of adding to this one.
            schTaskNames = Nothing

        Catch ex As Exception
            ' Task Scheduler errors are only logged. The screen is left in change mode with
            ' whatever was already shown.
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the same task listing as change mode but sets modeCollSched to modeDelete. Picking a
    ''' task therefore leads to the confirm-and-delete branch of the Next step.
    ''' </summary>
    Private Sub btnCollScheduleDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCollScheduleDelete.Click
        btnSchCancel.Enabled = True
        btnSchCancel.Visible = True
        btnCollScheduleAdd.Enabled = False
        btnCollScheduleChange.Enabled = False
        Dim tService As New TaskService

        Try
            modeCollSched = modeDelete
            Dim schFolder As TaskFolder
            schFolder = tService.GetFolder("\")

            For Each task As Microsoft.Win32.TaskScheduler.Task In schFolder.Tasks
                If task.Name.Length >= 6 Then
                    If task.Name.Substring(0, 6) = "ADPTCM" Then
                        If schTaskNames Is Nothing Then
                            ReDim schTaskNames(0)
                            schTaskNames(0) = task.Name
                        Else
                            ReDim Preserve schTaskNames(schTaskNames.Length)
                            schTaskNames(schTaskNames.Length - 1) = task.Name
                        End If
                    End If
                End If
            Next
            If schTaskNames Is Nothing Then
                MessageBox.Show("No active PRIRORIO Communication tasks to display.")
                doSchedules()
            Else
                cboCollScheduleName.Items.Clear()
                For Each schCollSched As String In schTaskNames
                    cboCollScheduleName.Items.Add(schCollSched)
                Next
                lblCollScheduleName.Enabled = True
                lblCollScheduleName.Visible = True
                cboCollScheduleName.Enabled = True
                cboCollScheduleName.Visible = True
                cboCollScheduleName.Text = strPleaseSelect
                btnCollScheduleNext.Enabled = False
                btnCollScheduleNext.Visible = False

            End If
            schTaskNames = Nothing
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)

        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Returns the schedule screen to its starting state. Only Add, Change and Delete stay visible;
    ''' all inputs, panels, Save and Cancel are hidden; both frequency radios are unchecked; and
    ''' modeCollSched is set to an empty string, which matches none of the modes.
    ''' </summary>
    Private Sub setupCollSchScreen()
        btnCollScheduleAdd.Enabled = True
        btnCollScheduleAdd.Visible = True
        btnCollScheduleChange.Enabled = True
        btnCollScheduleChange.Visible = True
        btnCollScheduleDelete.Enabled = True
        btnCollScheduleDelete.Visible = True

        lblCollStartDate.Enabled = False
        lblCollStartTime.Enabled = False
        lblCollStartDate.Visible = False
        lblCollStartTime.Visible = False

        dtpCollTime.Enabled = False
        dtpCollDate.Enabled = False
        dtpCollTime.Visible = False
        dtpCollDate.Visible = False


        lblCollScheduleName.Enabled = False
        lblCollScheduleName.Visible = False
        cboCollScheduleName.Enabled = False
        cboCollScheduleName.Visible = False
        cboCollScheduleName.Text = ""

        pnlCollDaily.Enabled = False
        pnlCollDaily.Visible = False
        pnlCollWeekly.Enabled = False
        pnlCollWeekly.Visible = False
        pnlCollSchedule.Enabled = True
        pnlCollSchedule.Visible = True

        rdoFrequencyDaily.Checked = False
        rdoFrequencyWeekly.Checked = False

        btnSchCancel.Enabled = False
        btnSchCancel.Visible = False

        btnSchSave.Enabled = False
        btnSchSave.Visible = False

        lblWindowsLogin.Enabled = False
        lblWindowsLogin.Visible = False

        lblRunType.Enabled = False
        lblRunType.Visible = False

        rdoFrequencyDaily.Enabled = False
        rdoFrequencyDaily.Visible = False
        rdoFrequencyWeekly.Enabled = False
        rdoFrequencyWeekly.Visible = False

        btnCollScheduleNext.Enabled = False
        btnCollScheduleNext.Visible = False
        lblEvery.Enabled = False
        lblEvery.Visible = False
        numSelWeeks.Enabled = False
        numSelWeeks.Visible = False
        lblWeeks.Enabled = False
        lblWeeks.Visible = False

        ' These are the same positions the weekly change layout uses, so the interval controls sit
        ' in one place whichever path shows them.
        lblEvery.Location = New Point(225, 245)
        numSelWeeks.Location = New Point(264, 242)
        lblWeeks.Location = New Point(306, 245)

        lblUID.Enabled = False
        lblUID.Visible = False
        txtUser.Enabled = False
        txtUser.Visible = False

        lblSchPassword.Enabled = False
        lblSchPassword.Visible = False

        txtPassword.Enabled = False
        txtPassword.Visible = False

        btnCollScheduleNext.Enabled = False

        btnCollScheduleAdd.Focus()

        modeCollSched = ""
    End Sub
#End Region

#Region "Register and UnRegister Buttons"

#Region "Enrollment"
    ''' <summary>
    ''' Saves the chosen finger-enrollment level on selClock, then sends files to the clock. If no
    ''' radio button is checked, the clock's existing Enrollment value is kept.
    ''' </summary>
    Private Sub btnEnrollmentOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnrollmentOK.Click

        If rdoEnrollNoFinger.Checked Then selClock.Enrollment = NOFINGER
        If rdoEnrollOneFinger.Checked Then selClock.Enrollment = ONEFINGER
        If rdoEnrollTwoFinger.Checked Then selClock.Enrollment = TWOFINGER

        ' A return of -1 means the database update failed. The handler stops before anything is
        ' sent to the clock.
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Enrollment Update Failed on database update.")
            debugWTL(DebugLevels.Critical, "Clock Enrollment Update Failed on database update.")

            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor
        ' The last error is cleared so that LastErrorMessage afterwards holds only an error from
        ' this download. If it is empty, the generic failure text is shown instead.
        ClearLastError()
        'Set up files to send to clock
        If SetupDownload(selClock, enrollmentUpdateType.vFilesOnly) = 0 Then
            MessageBox.Show("Enrollment Update successfully posted to clock.", selClock.ClockName)
            debugWTL(DebugLevels.Critical, "Enrollment Update successfully posted to clock.")
        Else
            If String.IsNullOrEmpty(LastErrorMessage) Then
                MessageBox.Show("Enrollment Update failed, check clock and connections, then retry update.", selClock.ClockName)
                debugWTL(DebugLevels.Critical, "Enrollment Update failed, check clock and connections, then retry update.")
            Else
                MessageBox.Show("Enrollment Update failed" + vbCrLf + LastErrorMessage, selClock.ClockName)
                debugWTL(DebugLevels.Critical, "Enrollment Update failed, check clock and connections, then retry update.")
            End If
        End If
        Me.Cursor = Cursors.Default
    End Sub
#End Region

#Region "Register and UnRegister"
    ''' <summary>
    ''' unRegister returns 0 on success, and any other value shows a generic failure.
    ''' </summary>
    Private Sub btnUnregisterPRIRORIOHost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnregisterPRIRORIOHost.Click
        Dim status As Integer = 0

        If unRegister() = 0 Then
            MessageBox.Show("UnRegister with PRIRORIO successful")
        Else
            MessageBox.Show("UnRegister failed.")
        End If
    End Sub

    ''' <summary>
    ''' RegisterPRIRORIO returns 0 on success, and any other value shows a generic failure.
    ''' </summary>
    Private Sub btnRegisterPRIRORIOHost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegisterPRIRORIOHost.Click
        Dim status As Integer = 0

        If RegisterPRIRORIO() = 0 Then
            MessageBox.Show("Register with PRIRORIO successful")
        Else
            MessageBox.Show("Register failed.")
        End If
    End Sub

#End Region

    Private Sub numSelDays_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numSelDays.ValueChanged

    End Sub

    Private Sub ckbFriday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ckbFriday.CheckedChanged

    End Sub

    Private Sub ckbThursday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ckbThursday.CheckedChanged

    End Sub

    Private Sub pnlCollWeekly_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlCollWeekly.Paint

    End Sub

#End Region

    ''' <summary>
    ''' The repunch interval is checked when focus leaves the spinner, and saved only if it lies
    ''' between lowRepunchInterval and hiRepunchInterval inclusive.
    ''' </summary>
    Private Sub nudRepunchInterval_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudRepunchInterval.Leave
        Try
            Dim tmpVal As Integer = 0
            If nudRepunchInterval.Value > 0 Then
                ' Convert.ToInt32 on a Decimal rounds to the nearest integer, with ties going to
                ' the even number: 2.5 gives 2 and 3.5 gives 4. A value of 0 or less becomes 0,
                ' which must still pass the lower bound.
                tmpVal = Convert.ToInt32(nudRepunchInterval.Value)
            Else
                tmpVal = 0
            End If
            ' A value out of range shows a message and returns focus to the spinner. Nothing is
            ' stored.
            If tmpVal < lowRepunchInterval Then
                MessageBox.Show("Repunch Interval may not be less than " & lowRepunchInterval.ToString & ".")
                nudRepunchInterval.Focus()
                Exit Sub
            End If
            If tmpVal > hiRepunchInterval Then
                MessageBox.Show("Repunch Interval may not be greater than " & hiRepunchInterval.ToString & ".")
                nudRepunchInterval.Focus()
                Exit Sub
            End If
            ' The new value is set on selClock before the database write. If the write fails, the
            ' in-memory record still holds the new value.
            selClock.RepunchInterval = tmpVal
            If UpdateClockDBRecord(selClock) = -1 Then
                MessageBox.Show("Clock Database Update Failed.")
            End If
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the Ethernet engine, using the button text as its state. When the text reads
    ''' stopEngineText, the engine is treated as running and a Stop is sent; any other text sends a
    ''' Start.
    ''' </summary>
    Private Sub btnStopAEE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopAEE.Click
        Dim client As GalveLor.IxnoNorClient = Nothing
        Try
            client = New GalveLor.IxnoNorClient

            ' The engine record is looked up by the name "Ethernet". Its EngineID addresses both
            ' commands.
            Dim einfo = GetIxnoNorEngineInfo("Ethernet")
            If einfo Is Nothing Then
                MessageBox.Show("Unable to get IxnoNor settings", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            If btnStopAEE.Text = stopEngineText Then
                client.Open()
                Dim result = client.SendEngineCommand(einfo.EngineID, "Stop", Nothing)
                ' Only a result of 0 changes the button text. Any other Stop result leaves the
                ' text unchanged and shows no message.
                If result = 0 Then
                    MessageBox.Show("Ethernet Engine Stopped")
                    btnStopAEE.Text = startEngineText
                End If
                ' Close and removeScripts run whatever the Stop result was.
                client.Close()
                removeScripts(AEE) ' removes IxnoNor Scipts (Etherenet = 0 vs Serial = 1)
            Else
                'start if needed and then start the engine
                Dim config = GetIxnoNorConfiguration(AEE)
                If config Is Nothing Then
                    MessageBox.Show("Unable to retrieve the Ethernet engine configuration.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
                ' An engine disabled in its configuration is enabled and saved before the client
                ' opens. If the save fails, no Start is sent.
                If config.EngineEnabled = False Then
                    config.EngineEnabled = True
                    If SetIxnoNorConfiguration(AEE, config) = False Then
                        MessageBox.Show("Unable to set the Ethernet engine configuration.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                End If
                client.Open()
                Dim result = client.SendEngineCommand(einfo.EngineID, "Start", Nothing)
                If result = 0 Then
                    MessageBox.Show("Ethernet Engine Started")
                    btnStopAEE.Text = stopEngineText
                Else
                    MessageBox.Show("An error occurred attempting to send the start engine command", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                client.Close()
            End If
        Catch ex As Exception
            ' On the error path the client is aborted rather than closed. The exception is only
            ' logged, and the user sees no message.
            If client IsNot Nothing Then
                client.Abort()
            End If
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Serial version of btnStopAEE_Click. It follows the same stop and start steps using the
    ''' "Serial" engine record, the AES configuration and btnStopAES's text as the state.
    ''' </summary>
    Private Sub btnStopAES_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopAES.Click
        Dim client As GalveLor.IxnoNorClient = Nothing
        Try
            client = New GalveLor.IxnoNorClient
            Dim einfo = GetIxnoNorEngineInfo("Serial")
            If einfo Is Nothing Then
                MessageBox.Show("Unable to get IxnoNor settings", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            If btnStopAES.Text = stopEngineText Then
                client.Open()
                Dim result = client.SendEngineCommand(einfo.EngineID, "Stop", Nothing)
                If result = 0 Then
                    MessageBox.Show("Serial Engine Stopped")
                    btnStopAES.Text = startEngineText
                End If
                client.Close()
                removeScripts(AES) 'removes IxnoNor Scripts (Ethenet = 0 vs Serial = 1)
            Else
                Dim config = GetIxnoNorConfiguration(AES)
                If config Is Nothing Then
                    MessageBox.Show("Unable to retrieve the Serial engine configuration.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
                If config.EngineEnabled = False Then
                    config.EngineEnabled = True
                    If SetIxnoNorConfiguration(AES, config) = False Then
                        MessageBox.Show("Unable to set the Serial engine configuration.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If
                End If
                client.Open()
                Dim result = client.SendEngineCommand(einfo.EngineID, "Start", Nothing)
                If result = 0 Then
                    MessageBox.Show("Serial Engine Started")
                    btnStopAES.Text = stopEngineText
                Else
                    MessageBox.Show("An error occurred attempting to send the start engine command", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                client.Close()
            End If
        Catch ex As Exception
            If client IsNot Nothing Then
                client.Abort()
            End If
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try
    End Sub

#Region "AEE/AES Port(s) Setup"

    ''' <summary>
    ''' flgInTC is cleared to record that the ports screen was opened from this button; the Cancel
    ''' handler reads it. The CONFIGAES_ITEM entries in both submenu arrays are reset to 0.
    ''' </summary>
    Private Sub btnConfigurePorts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigurePorts.Click
        flgInTC = False 'gets a list of all ports and presents Configure Ports screen with bots/fwver
        AllPanelsInvisible()
        doConfigurePorts()
        submenuClicked(CONFIGAES_ITEM) = 0
        submenuSelected(CONFIGAES_ITEM) = 0
    End Sub


    Private Sub btnConfigurePortsCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigurePortsCancel.Click
        pnlConfigurePorts.Enabled = False
        pnlConfigurePorts.Visible = False

        ' The AES configuration screen reopens on cancel only when flgInTC is False. Otherwise the
        ' ports panel simply closes.
        If Not flgInTC Then
            submenuClick(CONFIGAES_ITEM)
            submenuSelected(0) = 0
            doConfigureAES()
        End If
        ' pnlPorts is emptied on every cancel, whichever way the screen was opened.
        pnlPorts.Controls.Clear()
    End Sub

#End Region

End Class
