' Loads settings panels from My.Settings or from the shared selClock record when they are shown,
' and writes option changes back to selClock through UpdateClockDBRecord as soon as they are made.
' Cancel buttons reload the saved values, which throws away any edits. The schedule Save handler
' turns the daily or weekly choices into a Task Scheduler task and a matching Schedule database
' record, then calls doSchedules to rebuild the screen. selClock must already hold the clock being
' configured before these handlers run. Option Compare Text makes the string = and <> tests here
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.ComponentModel
Imports System.Xml.XPath
Imports IXVINOR.GalveLor
Imports Microsoft.Win32.TaskScheduler
Imports System.ServiceModel
Imports System.Net.Mail
Imports System.Runtime.InteropServices

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    '*****************************************************************************************************************************
    'Process the Screen Changes requested
    '*****************************************************************************************************************************


    Private Sub pnlConfigureAES_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlConfigureAES.VisibleChanged
        'This is executed when the configure Ixnonor for Serial is made visible

        Try


            ' VisibleChanged also fires when the panel is hidden, so the fields are loaded only on
            ' the way in.
            If pnlConfigureAES.Visible = True Then
                txtAESModemScripts.Text = My.Settings.AESModemScripts
                txtAESPunchData.Text = My.Settings.AESPunchData
                txtAESDownloads.Text = My.Settings.AESDownloads
                txtAESEvents.Text = My.Settings.AESEvents
                txtAESDirConScripts.Text = My.Settings.AESDirConScripts

                ' The engine button works as a toggle: its caption shows Stop when the Serial
                ' engine reports RUNNING and Start for any other state. If no engine info comes
                ' back, the caption keeps its earlier text.
                Dim info As EngineInfo = General.GetIxnoNorEngineInfo("Serial")
                If Not info Is Nothing Then
                    If info.State = EngineStateType.RUNNING Then
                        btnStopAES.Text = stopEngineText
                    Else
                        btnStopAES.Text = startEngineText
                    End If
                End If
            End If

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Discards unsaved edits by reloading the same five saved settings that the VisibleChanged
    ''' handler shows.
    ''' </summary>
    Private Sub btnConfigureAESCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigureAESCancel.Click
        If pnlConfigureAES.Visible = True Then
            txtAESModemScripts.Text = My.Settings.AESModemScripts
            txtAESPunchData.Text = My.Settings.AESPunchData
            txtAESDownloads.Text = My.Settings.AESDownloads
            txtAESEvents.Text = My.Settings.AESEvents
            txtAESDirConScripts.Text = My.Settings.AESDirConScripts
        End If
    End Sub

    ''' <summary>
    ''' Does the same as the Serial panel, but for the four Ethernet paths and the Ethernet engine
    ''' state.
    ''' </summary>
    Private Sub pnlConfigureAEE_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlConfigureAEE.VisibleChanged
        'This routine is executed when the Configure AEE for ethernet screen is opened

        Try

            If pnlConfigureAEE.Visible = True Then
                txtAEEScriptsPath.Text = My.Settings.AEEScriptPath
                txtAEEDataPath.Text = My.Settings.AEEDataPath
                txtAEEDownloadPath.Text = My.Settings.AEEDownloadPath
                txtAEEEventPath.Text = My.Settings.AEEEventPath

                Dim info As EngineInfo = General.GetIxnoNorEngineInfo("Ethernet")
                If Not info Is Nothing Then
                    If info.State = EngineStateType.RUNNING Then
                        btnStopAEE.Text = stopEngineText
                    Else
                        btnStopAEE.Text = startEngineText
                    End If
                End If
            End If

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' SelectedIndexChanged also fires when code sets the selection, so filling the combo can
    ''' trigger a database write.
    ''' </summary>
    Private Sub cboTransferDept_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboTransferDept.SelectedIndexChanged
        'This routine is in response to a user choosing the number of digits for the department entry. it enters this into the database

        Dim FieldDirty As Integer = 0

        'Enter the department length into the database

        On Error GoTo BadReturn

        ' In Both mode, both lengths must be positive before either is saved. For example, dept 3
        ' with job 0 saves nothing. CInt of an empty selection gives 0, so an unselected combo
        ' also blocks the save.
        If rdoTransferBoth.Checked = True Then  'This field was only enabled if both were selected
            If CInt(cboTransferDept.SelectedItem) > 0 And CInt(cboTransferJob.SelectedItem) > 0 Then 'Update both fields
                selClock.DeptLength = cboTransferDept.SelectedItem
                selClock.JobLength = cboTransferJob.SelectedItem
                FieldDirty = 1
            End If
        End If

        If rdoTransferDepartment.Checked = True Then
            If CInt(cboTransferDept.SelectedItem) > 0 Then
                selClock.DeptLength = cboTransferDept.SelectedItem
                FieldDirty = 1
            End If
        End If

        ' FieldDirty keeps a database write from happening when neither rule matched, such as in
        ' Job-only mode, where this combo is not the one that counts.
        If FieldDirty = 1 Then  'Only Do this if a field was updated

            ' UpdateClockDBRecord returning -1 is treated as failure. Any other value counts as
            ' success.
            If UpdateClockDBRecord(selClock) = -1 Then
                MessageBox.Show("Clock Database Update Failed.")
            End If

        End If


        Exit Sub

' A conversion error, such as a selected item that is not numeric, jumps here from anywhere above.
' selClock may already be partly changed when it does.
BadReturn:

        MessageBox.Show("Dept Transfer Setup Failure")
    End Sub

    ''' <summary>
    ''' Mirrors the department handler. Both mode needs both lengths to be positive, and Job mode
    ''' checks only the job length.
    ''' </summary>
    Private Sub cboTransferJob_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTransferJob.SelectedIndexChanged
        'This routine is in response to a user choosing the number of digits for the Job entry. it enters this into the database

        Dim FieldDirty As Integer = 0

        'Enter the job length into the database

        On Error GoTo BadReturn

        If rdoTransferBoth.Checked = True Then 'This field was only enabled if both were selected
            If CInt(cboTransferDept.SelectedItem) > 0 And CInt(cboTransferJob.SelectedItem) > 0 Then
                selClock.DeptLength = cboTransferDept.SelectedItem
                selClock.JobLength = cboTransferJob.SelectedItem
                FieldDirty = 1
            End If
        End If

        If rdoTransferJob.Checked = True Then
            If CInt(cboTransferJob.SelectedItem) > 0 Then
                selClock.JobLength = cboTransferJob.SelectedItem
                FieldDirty = 1
            End If
        End If

        If FieldDirty = 1 Then  'Only Do this if a field was updated

            If UpdateClockDBRecord(selClock) = -1 Then
                MessageBox.Show("Clock Database Update Failed.")
            End If

        End If

        Exit Sub

BadReturn:

        MessageBox.Show("Job Transfer Setup Failure")
    End Sub


    ''' <summary>
    ''' Click fires only on user action, not when code sets Checked, so the enrollment panel can set
    ''' these radios without writing to the database.
    ''' </summary>
    Private Sub rdoEnrollNoFinger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoEnrollNoFinger.Click
        'This routine is in response to a user choosing the number of fingers to be enrolled.
        'it enters this into the database and tells the clock it no longer has biometrics
        selClock.Enrollment = NOFINGER
        ' The enrollment value is saved to the database at once. There is no separate OK step.
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Enrollment Update Failed.")
        End If
    End Sub

    Private Sub rdoEnrollOneFinger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoEnrollOneFinger.Click
        'This routine is in response to a user choosing to enroll one finger
        'it enters this into the database and tells the clock to only allow enrollment of one finger

        selClock.Enrollment = ONEFINGER
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Enrollment Update Failed.")
        End If

    End Sub

    Private Sub rdoEnrollTwoFinger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoEnrollTwoFinger.Click
        'This routine is in response to a user choosing 2 fingersenrolled.
        'it enters this into the database and tells the clock to expect two fingers

        selClock.Enrollment = TWOFINGER
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Enrollment Update Failed.")
        End If
    End Sub



    ''' <summary>
    ''' Runs on both show and hide. Only the show branch changes any control.
    ''' </summary>
    Private Sub pnlConfigureEnrollment_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlConfigureEnrollment.VisibleChanged
        'this routine processes the enrollment screen when made visible.

        If pnlConfigureEnrollment.Visible = True Then
            ' A clock without biometrics is locked to no-finger enrollment, with the other choices
            ' and the OK button disabled.
            If selClock.Biometrics = NOBIOMETRICS Then 'ignore everything if the clock does not have biometrics
                rdoEnrollNoFinger.Enabled = False
                rdoEnrollNoFinger.Checked = True
                rdoEnrollOneFinger.Enabled = False
                rdoEnrollTwoFinger.Enabled = False
                rdoEnrollOneFinger.Checked = False
                rdoEnrollTwoFinger.Checked = False
                btnEnrollmentOK.Enabled = False
            Else   'For biometric clock, show the current enrollment requirements from the database
                ' If Enrollment matches none of the three constants, the radios keep whatever was
                ' checked before.
                rdoEnrollNoFinger.Enabled = True
                rdoEnrollOneFinger.Enabled = True
                rdoEnrollTwoFinger.Enabled = True

                If selClock.Enrollment = NOFINGER Then
                    rdoEnrollNoFinger.Checked = True
                End If
                If selClock.Enrollment = ONEFINGER Then
                    rdoEnrollOneFinger.Checked = True
                End If
                If selClock.Enrollment = 2 Then
                End If
                If selClock.Enrollment = TWOFINGER Then
                    rdoEnrollTwoFinger.Checked = True
                End If
            End If
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        AboutTCM.Show(Me)
    End Sub

    ''' <summary>
    ''' Saves the new password to the database first and only then pushes it to the clock. If the
    ''' database step fails, the clock is never contacted.
    ''' </summary>
    Private Sub btnPasswordOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPasswordOK.Click

        If txtNewPassword.TextLength = 0 Then
            MessageBox.Show("Zero Length Password. Password will not be changed/set")
            Exit Sub
        End If

        selClock.Password = txtNewPassword.Text

        Dim result As Integer
        result = UpdateClockDBRecord(selClock)
        If result = -1 Then
            MessageBox.Show("Clock Password Update Failed on database update.")
            debugWTL(DebugLevels.Critical, "Clock Password Update Failed on database update.")
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        ' Clears the last error so that General.LastErrorMessage, read below, can only come from
        ' this download attempt.
        ClearLastError()

        ' The vFilesOnly update type is what carries the password to the clock. A result of 0
        ' counts as success.
        result = SetupDownload(selClock, enrollmentUpdateType.vFilesOnly)

        If result = 0 Then
            MessageBox.Show("Password Update successfully posted to clock.", selClock.ClockName)
            debugWTL(DebugLevels.Critical, "Password Update successfully posted to clock.")
        Else
            ' When the download gives no specific error text, a generic connection hint is shown
            ' instead.
            If String.IsNullOrEmpty(General.LastErrorMessage) = True Then
                MessageBox.Show("Password Update failed, check clock and connections, then try again.", selClock.ClockName)
                debugWTL(DebugLevels.Critical, "Password Update failed, check clock and connections, then try again")
            Else
                MessageBox.Show("Password Update failed" + vbCrLf + General.LastErrorMessage, selClock.ClockName)
                debugWTL(DebugLevels.Critical, "Password Update failed, check clock and connections, then try again")
            End If
        End If
        Me.Cursor = Cursors.Default

    End Sub

    Private Sub btnPasswordCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPasswordCancel.Click
    End Sub

    ''' <summary>
    ''' Refreshes the status labels only when this submenu and menu index are the active ones. Other
    ''' visits leave the labels as they were.
    ''' </summary>
    Private Sub pnlTimeclockStatus_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTimeclockStatus.VisibleChanged
        'This routine is used to configure the screen exit options when making menu selections

        If pnlTimeclockStatus.Visible = True Then
            If submenuSelected(TIMECLOCKSTATUS_ITEM) = 1 And menuIndex = 5 Then '1 is 1st submenu, 0 is 2nd submenu
                Dim useStatus As TimeClockStatus
                ' GetClock returning 1 means the clock named strWorkClockName was found and loaded
                ' into selClock. Any other result is reported as not found.
                If GetClock(strWorkClockName, "Name", selClock) = 1 Then
                    useStatus = GetTCStatus(selClock, False)
                Else
                    useStatus = TimeClockStatus.NotFound
                End If

                'Reset controls to original state incase this screen was entered with a cancel or next
                cboASClockName.Visible = False
                btnASWorkNext.Visible = False

                Dim lookupHostip As String

                'Show the status
                If useStatus = TimeClockStatus.OffLine Then
                    lblTimeclockStatus.Text = "Clock '" & selClock.ClockName & "' is Offline."
                    lblHostNameData.Text = "(Unknown)"

                ElseIf useStatus = TimeClockStatus.OnLine Then
                    lblTimeclockStatus.Text = "Clock '" & selClock.ClockName & "' is Online."
                    ' A host address is looked up only for Ethernet clocks (CommType E, in either
                    ' case). Online clocks of any other type show an empty host field.
                    If selClock.CommType = "E" Then
                        lookupHostip = setgetHostIP_ByComputerName(selClock, False, False, False)
                        If Not lookupHostip Is Nothing Then
                            lblHostNameData.Text = lookupHostip
                        Else
                            lblHostNameData.Text = "(Unknown)"
                        End If
                    Else
                        lblHostNameData.Text = ""
                    End If

                ElseIf useStatus = TimeClockStatus.NotFound Then
                    lblTimeclockStatus.Text = "Clock '" & selClock.ClockName & "' cannot be found."
                    lblHostNameData.Text = "(Unknown)"
                End If

                ' All three labels are shown even if the status matched none of the three
                ' branches, and in that case they keep their old text.
                lblTimeclockStatus.Enabled = True
                lblTimeclockStatus.Visible = True
                lblHostNameTitle.Enabled = True
                lblHostNameTitle.Visible = True
                lblHostNameData.Enabled = True
                lblHostNameData.Visible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' There is no Visible check, so the four fields reload from saved settings whenever the panel
    ''' is shown or hidden.
    ''' </summary>
    Private Sub pnlConfigureHost_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlConfigureHost.VisibleChanged
        txtPRIRORIONamespace.Text = My.Settings.PRIRORIONamespace.ToString
        txtPRIRORIOCookieDomain.Text = My.Settings.PRIRORIOCookieDomain.ToString
        txtPRIRORIOAuthWebService.Text = My.Settings.PRIRORIOAuthWebService.ToString
        txtPRIRORIOConfigCustNo.Text = My.Settings.PRIRORIOCustNo.ToString

    End Sub

    Private Sub btnPRIRORIOConfigureCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPRIRORIOConfigureCancel.Click
        txtPRIRORIONamespace.Text = My.Settings.PRIRORIONamespace
        txtPRIRORIOCookieDomain.Text = My.Settings.PRIRORIOCookieDomain
        txtPRIRORIOAuthWebService.Text = My.Settings.PRIRORIOAuthWebService
        txtPRIRORIOConfigCustNo.Text = My.Settings.PRIRORIOCustNo

    End Sub

    Private Sub txtWelcomeMessage1_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtWelcomeMessage1.GotFocus
        ' Shows the room left against lenWelcomeMessage. For example, with a limit of 20 and 5
        ' characters typed, it reads "15 Characters Left."
        lblWelcomeMessageText.Text = (lenWelcomeMessage - txtWelcomeMessage1.Text.Length) & " Characters Left. "
    End Sub

    Private Sub txtWelcomeMessage1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtWelcomeMessage1.TextChanged
        lblWelcomeMessageText.Text = (lenWelcomeMessage - txtWelcomeMessage1.Text.Length) & " Characters Left. "
        If txtWelcomeMessage1.Text.Length = lenWelcomeMessage Then
            txtWelcomeMessage2.Focus()
        End If
    End Sub

    Private Sub txtWelcomeMessage2_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtWelcomeMessage2.GotFocus
        lblWelcomeMessageText.Text = (lenWelcomeMessage - txtWelcomeMessage2.Text.Length) & " Characters Left. "
    End Sub

    Private Sub txtWelcomeMessage2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtWelcomeMessage2.TextChanged
        lblWelcomeMessageText.Text = (lenWelcomeMessage - txtWelcomeMessage2.Text.Length) & " Characters Left. "
        If txtWelcomeMessage2.Text.Length = lenWelcomeMessage Then
            btnWelcomeOK.Focus()
        End If
    End Sub

    Private Sub rdoFrequencyDaily_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoFrequencyDaily.Click

        ' A schedule name is required before a frequency can be chosen. Without one, the radio is
        ' unchecked again and focus returns to the name box.
        If cboCollScheduleName.Text <> "" Then

            pnlCollDaily.Enabled = True
            pnlCollDaily.Visible = True
            ' The daily and weekly panels are placed at the same point, so only the visible one
            ' takes that space.
            pnlCollDaily.Location = (New Point(30, 274))
            pnlCollWeekly.Enabled = False
            pnlCollWeekly.Visible = False

            btnSchCancel.Enabled = True
            btnSchSave.Enabled = True

            lblWindowsLogin.Enabled = True
            lblWindowsLogin.Visible = True
            lblUID.Enabled = True
            lblUID.Visible = True
            txtUser.Enabled = True
            txtUser.Visible = True
            lblSchPassword.Enabled = True
            lblSchPassword.Visible = True
            txtPassword.Enabled = True
            txtPassword.Visible = True

            lblCollStartDate.Enabled = True
            lblCollStartDate.Visible = True
            ' Daily schedules use a start date. The week interval controls are hidden.
            lblEvery.Enabled = False
            lblEvery.Visible = False
            numSelWeeks.Enabled = False
            numSelWeeks.Visible = False
            lblWeeks.Enabled = False
            lblWeeks.Visible = False
            dtpCollDate.Enabled = True
            dtpCollDate.Visible = True

            ' Every day is the default daily option.
            rdoEveryDay.Checked = True

        Else
            MessageBox.Show("Please enter a name for this schedule.")
            cboCollScheduleName.Focus()
            rdoFrequencyDaily.Checked = False
        End If

    End Sub

    Private Sub rdoFrequencyWeekly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoFrequencyWeekly.Click

        ' Has the same name requirement as the daily option.
        If cboCollScheduleName.Text <> "" Then

            pnlCollDaily.Enabled = False
            pnlCollDaily.Visible = False
            pnlCollWeekly.Enabled = True
            pnlCollWeekly.Visible = True
            pnlCollWeekly.Location = (New Point(30, 274))

            btnSchCancel.Enabled = True
            btnSchSave.Enabled = True

            lblWindowsLogin.Enabled = True
            lblWindowsLogin.Visible = True
            lblUID.Enabled = True
            lblUID.Visible = True
            txtUser.Enabled = True
            txtUser.Visible = True
            lblSchPassword.Enabled = True
            lblSchPassword.Visible = True
            txtPassword.Enabled = True
            txtPassword.Visible = True

            ' Weekly schedules start today, so the date picker is hidden and the week interval is
            ' shown instead.
            lblCollStartDate.Enabled = False
            lblCollStartDate.Visible = False
            dtpCollDate.Enabled = False
            dtpCollDate.Visible = False
            lblEvery.Enabled = True
            lblEvery.Visible = True
            numSelWeeks.Enabled = True
            numSelWeeks.Visible = True
            lblWeeks.Enabled = True
            lblWeeks.Visible = True

            ' All seven days start out checked, and the user clears the ones not wanted.
            ckbMonday.Checked = True
            ckbTuesday.Checked = True
            ckbWednesday.Checked = True
            ckbThursday.Checked = True
            ckbFriday.Checked = True
            ckbSaturday.Checked = True
            ckbSunday.Checked = True

        Else
            MessageBox.Show("Please enter a name for this schedule.")
            cboCollScheduleName.Focus()
            rdoFrequencyWeekly.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Clearing the name before doSchedules resets the schedule screen to its starting state.
    ''' </summary>
    Private Sub btnSchCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSchCancel.Click
        cboCollScheduleName.Text = ""
        doSchedules()
    End Sub

    ''' <summary>
    ''' Builds one task with one trigger, matching the chosen frequency. It fills a Schedule record
    ''' in step with that task, registers the task, and then saves the record.
    ''' </summary>
    Private Sub btnSchSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSchSave.Click
        'This routine processes the users request to add/change a collection schedule

        Dim useTime As String
        Dim useResult As Integer = 0
        Dim useSName As String = ""

        Try
            Dim Sched As New Schedule

            Dim TS As New TaskService() 'This object allows totask scheduler

            ' These trigger objects are placeholders. Each branch replaces them with the trigger
            ' actually added to the task.
            Dim dtrigDay As New DailyTrigger(CShort(1)) 'New Trigger() on Task's execution
            Dim wtrigDay As New WeeklyTrigger(DaysOfTheWeek.Sunday, 1)

            ' The task's only action is to run the program named by nameComm, with no arguments
            ' and no working folder.
            Dim actionIn As New ExecAction(nameComm, "", "")
            Dim trigReal As New TimeTrigger

            Dim task As TaskDefinition = TS.NewTask() 'Get New Schedule Task
            ' This combined date and time string is turned into the trigger start time by implicit
            ' conversion, using the current culture.
            useTime = dtpCollDate.Value.ToShortDateString & " " & dtpCollTime.Value.ToShortTimeString

            Sched.ScheduleDate = dtpCollDate.Value.ToShortDateString
            Sched.ScheduleTime = dtpCollTime.Value.ToShortTimeString

            If rdoFrequencyDaily.Checked = True Then

                Sched.ScheduleType = "D"
                ' There are three daily forms: every N days, from numSelDays; every day, with an
                ' interval of 1; and weekdays only, which becomes a weekly trigger for Monday
                ' through Friday.
                If rdoPeriodicDays.Checked = True Then
                    Sched.DayInterval = numSelDays.Value
                    dtrigDay = task.Triggers.Add(New DailyTrigger(CShort(1)))
                    dtrigDay.DaysInterval = numSelDays.Value
                    dtrigDay.StartBoundary = useTime
                Else
                    If rdoEveryDay.Checked = True Then
                        Sched.EveryDay = 1
                        dtrigDay = task.Triggers.Add(New DailyTrigger(CShort(1)))
                        dtrigDay.DaysInterval = 1
                        dtrigDay.StartBoundary = useTime
                    Else
                        Sched.WeekDays = 1
                        wtrigDay = task.Triggers.Add(New WeeklyTrigger(DaysOfTheWeek.Sunday, 1))
                        wtrigDay.StartBoundary = useTime
                        wtrigDay.DaysOfWeek = DaysOfTheWeek.Monday Or DaysOfTheWeek.Tuesday Or DaysOfTheWeek.Wednesday Or DaysOfTheWeek.Thursday Or DaysOfTheWeek.Friday
                    End If
                End If

            Else

                If rdoFrequencyWeekly.Checked = True Then

                    ' Weekly schedules ignore the date picker. Both the record and the trigger
                    ' start today, at the chosen time.
                    Sched.ScheduleType = "W"
                    wtrigDay = task.Triggers.Add(New WeeklyTrigger(DaysOfTheWeek.Sunday, 1))

                    Sched.ScheduleTime = dtpCollTime.Value.ToShortTimeString
                    useTime = dtpCollTime.Value.ToShortTimeString
                    Sched.ScheduleDate = Today.ToShortDateString
                    ' CDate of a time-only string has no date part, so its text form is just the
                    ' time, and the result is today's date followed by that time.
                    wtrigDay.StartBoundary = Today.ToShortDateString & " " & CDate(useTime)

                    Sched.WeekInterval = numSelWeeks.Value
                    wtrigDay.WeeksInterval = numSelWeeks.Value

                    ' The DaysOfTheWeek values are separate bit flags, so adding distinct days
                    ' equals OR-ing them together. For example, Monday (2) plus Wednesday (8) plus
                    ' Friday (32) gives 42.
                    Dim setDOW As Int16 = 0

                    If ckbSunday.Checked = True Then
                        Sched.DowSu = 1
                        setDOW = DaysOfTheWeek.Sunday
                    End If
                    If ckbMonday.Checked = True Then
                        Sched.DowM = 1
                        setDOW = setDOW + DaysOfTheWeek.Monday
                    End If

                    If ckbTuesday.Checked = True Then
                        Sched.DowT = 1
                        setDOW = setDOW + DaysOfTheWeek.Tuesday
                    End If

                    If ckbWednesday.Checked = True Then
                        Sched.DowW = 1
                        setDOW = setDOW + DaysOfTheWeek.Wednesday
                    End If

                    If ckbThursday.Checked = True Then
                        Sched.DowTh = 1
                        setDOW = setDOW + DaysOfTheWeek.Thursday
                    End If

                    If ckbFriday.Checked = True Then
                        Sched.DowF = 1
                        setDOW = setDOW + DaysOfTheWeek.Friday
                    End If

                    If ckbSaturday.Checked = True Then
                        Sched.DowSa = 1
                        setDOW = setDOW + DaysOfTheWeek.Saturday
                    End If

                    ' If no day is checked, the trigger keeps the Sunday it was created with,
                    ' while the record has no day flags set.
                    If setDOW <> 0 Then
                        wtrigDay.DaysOfWeek = setDOW
                    End If


                Else

                    debugWTL(DebugLevels.Critical, "Illogical Path in Scheduler")
                End If
            End If


            task.RegistrationInfo.Description = "Transmit Punch Data to PRIRORIO"
            task.Actions.Add(actionIn)

            ' By default the task runs as the local System account. The registration calls below
            ' decide the final logon.
            task.Principal.LogonType = TaskLogonType.ServiceAccount

            task.Principal.UserId = "NT Authority\System"

            Dim DoTask As Task

            ' In change mode, the existing task and database record are deleted, and the task is
            ' re-registered under the same name with the new settings.
            If modeCollSched = modeChange Then

                DoTask = TS.GetTask(cboCollScheduleName.SelectedItem.ToString)

                TS.RootFolder.DeleteTask(cboCollScheduleName.SelectedItem.ToString, True)

                Sched.ScheduleName = cboCollScheduleName.SelectedItem.ToString
                If General.DeleteScheduleDBRecord(Sched) = 0 Then
                    debugWTL(DebugLevels.Critical, "Schedule " & cboCollScheduleName.SelectedItem.ToString & " deleted.")
                Else
                    debugWTL(DebugLevels.Critical, "Data base error deleting schedule.")
                End If
                useSName = cboCollScheduleName.Text
            Else

                ' New schedules get a fixed prefix in front of the typed name. Changed schedules
                ' keep their existing full name.
                useSName = "ADPTCM_" & cboCollScheduleName.Text

            End If

            ' Scheduler version 2 runs the task at the highest privilege level with V2
            ' compatibility. It also uses a different final registration argument below.
            If useSchedVer = 2 Then
                task.Principal.RunLevel = TaskRunLevel.Highest
                task.Settings.Compatibility = TaskCompatibility.V2
            End If

            Sched.ScheduleName = useSName

            Dim useUID As String
            Dim useUPW As String = ""

            ' A blank user name registers the task under the service account with no credentials.
            ' Otherwise, the typed user and password are stored with the task.
            If txtUser.Text = "" Then
                useUID = ""
                useUPW = ""
                If useSchedVer = 2 Then
                    DoTask = TS.RootFolder.RegisterTaskDefinition(useSName, task, TaskCreation.Create, useUID, useUPW, TaskLogonType.ServiceAccount, "")
                Else
                    DoTask = TS.RootFolder.RegisterTaskDefinition(useSName, task, TaskCreation.Create, useUID, useUPW, TaskLogonType.ServiceAccount, "A")
                End If

            Else
                useUID = txtUser.Text
                useUPW = txtPassword.Text

                If useSchedVer = 2 Then
                    DoTask = TS.RootFolder.RegisterTaskDefinition(useSName, task, TaskCreation.Create, txtUser.Text, txtPassword.Text, TaskLogonType.Password, "")
                Else
                    DoTask = TS.RootFolder.RegisterTaskDefinition(useSName, task, TaskCreation.Create, txtUser.Text, txtPassword.Text, TaskLogonType.Password, "A")
                End If

            End If

            ' The database record is written only after the task has registered, so a registration
            ' error leaves no record for a new schedule.
            If General.AddNewScheduleDBRecord(Sched) = 0 Then
                useResult = 0
            Else
                useResult = -1
            End If

            Sched = Nothing
            ' Resets the time picker to midnight today and clears the name, ready for the next
            ' entry.
            dtpCollTime.Value = Today.ToShortDateString & " " & "12:00:00 AM"
            cboCollScheduleName.Text = ""

            doSchedules()

        Catch ex As ArgumentException
            debugWTL(DebugLevels.Critical, ex.ToString)
            debugWTL(DebugLevels.Critical, ex.ParamName)
            debugWTL(DebugLevels.Critical, ex.Message)
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
            ' Recognises an invalid schedule name by this message text, which is raised when the
            ' name cannot form a task path.
            If ex.ToString.Contains("path's format is not supported") Then
                MessageBox.Show("Illegal characters in Schedule Name '" & useSName & "'. Please rename and try again", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("Problem creating schedule. Please try again", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            cboCollScheduleName.Text = ""
            doSchedules()
        End Try

    End Sub


    ''' <summary>
    ''' The title line is drawn on every repaint, at PanelTitleLine across PanelWidth, and the pen
    ''' and graphics objects are disposed afterwards.
    ''' </summary>
    Private Sub pnlCollSchedules_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlCollSchedule.Paint
        'this routine draws the lines on the screen 
        ' The line is redrawn on every repaint of the panel.
        Dim titlePen As System.Drawing.Pen = New System.Drawing.Pen(CType(clrConverter.ConvertFromString("#0070b6"), Color))
        titlePen.Width = 2
        Dim g As Graphics
        g = Me.pnlCollSchedule.CreateGraphics()
        g.DrawLine(titlePen, 0, PanelTitleLine, PanelWidth, PanelTitleLine)
        titlePen.Dispose()
        g.Dispose()

    End Sub

    Private Sub cboLanguage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLanguage.SelectedIndexChanged

        ' Any selection change, including one made by code, writes the clock record straight away.
        selClock.Language = cboLanguage.Text
        UpdateClockDBRecord(selClock)

    End Sub

    Private Sub cboTimeZone_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTimeZone.SelectedIndexChanged
        selClock.TimeZone = cboTimeZone.Text
        UpdateClockDBRecord(selClock)

    End Sub

    ''' <summary>
    ''' Prepares the screen for a new schedule. The name list is emptied so that no existing
    ''' schedule can be picked, and Change and Delete are disabled until the add is saved or
    ''' cancelled.
    ''' </summary>
    Private Sub btnCollScheduleAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCollScheduleAdd.Click

        setupCollSchScreen()

        ' Save reads this mode to decide between creating a new prefixed task and replacing an
        ' existing one.
        modeCollSched = modeAdd
        cboCollScheduleName.Text = strEnterSchName
        cboCollScheduleName.Items.Clear()

        cboCollScheduleName.Enabled = True
        cboCollScheduleName.Visible = True
        lblCollScheduleName.Enabled = True
        lblCollScheduleName.Visible = True

        btnCollScheduleChange.Enabled = False
        btnCollScheduleDelete.Enabled = False
        btnCollScheduleNext.Enabled = False
        btnCollScheduleNext.Visible = False
        btnSchCancel.Enabled = True
        btnSchCancel.Visible = True
        cboCollScheduleName.Focus()
    End Sub

End Class
