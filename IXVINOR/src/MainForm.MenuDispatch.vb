' Routes the form's navigation and the punch send. doMenuItem reads the shared menuText field,
' looks up its position in mainMenu and sets the menuClicked, menuSelected and submenu flag arrays
' around a screen routine. Each screen routine redraws the menus, hides every panel through
' AllPanelsInvisible, then places and shows its own panel inside pnlTimeclockSetup or
' pnlAdvancedSettings. The one pnlSubMenu is moved between those two parents. Backup and Restore
' share one panel: backup shows labels, and restore shows check boxes trimmed to the options found
' in the backup folder. Option Compare Text makes the string "=" and Select Case tests below
' case-insensitive.
Option Compare Text
Option Explicit On

Imports System.Data.SQLite
Imports System.ServiceModel
Imports System.IO
Imports System.Net.Mail
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.ComponentModel
Imports TCMUtils

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Collect/Send: the clocks to send are picked in frmSelectClocks, one check box per clock
    ''' (none picked sends every clock); its OK button goes on with finishPRIRORIOSend.
    ''' </summary>
    Private Sub btnCollectSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCollectSend.Click
        ' A new dialog is built on every click, so its clock panel starts empty and holds exactly
        ' one box per clock known at this moment.
        Dim selectClocks As New frmSelectClocks
        Dim clockCheck As CheckBox

        ' Refreshes ClockDBName first, so clocks added or removed since the last visit are
        ' reflected in the list.
        GetClockDBList()
        For Each clockName As String In ClockDBName
            clockCheck = New CheckBox
            clockCheck.Name = clockName
            clockCheck.Text = clockName
            clockCheck.AutoSize = True
            ' Controls.Count is read before the Add, so it equals the number of boxes already
            ' placed: the first box goes at y=10, the second at 35, the third at 60.
            clockCheck.Location = New Point(10, 10 + 25 * selectClocks.pnlClockList.Controls.Count)
            ' The click handler belongs to the dialog instance, so tracking of which boxes are
            ' ticked stays inside frmSelectClocks; each box's Name and Text both carry the clock
            ' name.
            AddHandler clockCheck.Click, AddressOf selectClocks.clockCheckBox_Click
            selectClocks.pnlClockList.Controls.Add(clockCheck)
        Next
        ' Modal with this form as owner, so this handler does not return until the dialog closes.
        selectClocks.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' SendADP returns 0 on success; only then are the mail-problem icon and the stored send
    ''' error cleared. Any other value leaves the error set, raises CommProblem (which shows the
    ''' icon) and shows one generic error, with the detail in the log.
    ''' </summary>
    Public Sub finishPRIRORIOSend()
        Try
            Dim retValSend As Integer = 0
            Dim punchesSent As Boolean = False
            ' The wait cursor covers the blocking SendADP call and is put back to the arrow before
            ' any message box appears.
            Me.Cursor = Cursors.WaitCursor

            retValSend = SendADP(punchesSent)

            Me.Cursor = Cursors.Arrow
            If retValSend = 0 Then
                NotifyIconCommProblem.Visible = False ' turn off email icon
                SetCommErrorFlag(False) 'Reset last send error, if any
                ' The flag filled by SendADP picks between the confirmation-number message
                ' and the no-punches message.
                If punchesSent Then
                    ' myConf is read from form state at this point, right after a successful send.
                    MessageBox.Show("Punch transmit successful. Confirmation number = " & myConf)
                Else
                    MessageBox.Show("Collection complete. No punches found.")
                End If
            Else
                RaiseEvent CommProblem("Punch transmit failed")
                MessageBox.Show("Error with Clock Communications or Punch Transmit; check log.")
            End If
        Catch ex As Exception
            ' Exceptions are only logged at Critical level; no message box is shown for them.
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Takes no parameter: callers set the menuText field and then call this, and the Cloud Upgrade
    ''' case calls it again for a follow-on screen. Main-menu items set menuIndex from their
    ''' position in mainMenu; submenu items act on their own submenu slots.
    ''' </summary>
    Private Sub doMenuItem()
        Dim mnIdx As Integer
        Try
            ' if we just went to Manage Enrollments, and now we go off, turn it off
            If inManageEnrollments And Not (menuText = "Manage Enrollments") Then
                If btnUpdateTCEnrollments.Enabled Then
                    If MessageBox.Show("Navigating away from Manage Enrollments will cause all changes to be lost. Continue anyway?", _
                                       "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                        Exit Sub
                    End If
                End If
            End If

            ' Cleared on every navigation that gets past the guard, including a return to Manage
            ' Enrollments itself.
            inManageEnrollments = False
            cboDeletAllHasBeenClicked = False

            ' Restores the normal header; the Cloud Upgrade, View Timeclocks and Register
            ' Timeclock cases overwrite it again below.
            lblAdvancedSettings.Text = "Advanced Settings"


            ' mnIdx starts at 0, so menuIndex is the zero-based position: the third mainMenu entry
            ' gives 2. Submenu names are not in mainMenu, so for them menuIndex and menuLevel keep
            ' their earlier values.
            For Each mn As String In mainMenu
                If menuText = mn Then
                    menuIndex = mnIdx
                    menuLevel = 0
                    Exit For
                End If
                mnIdx += 1
            Next
            Select Case menuText
                Case "Home"
                    prevPnl = ""
                    ' Main-menu pattern: mark the item clicked, clear all highlights, mark it
                    ' selected, build the screen, then drop the clicked mark so only the selected
                    ' mark stays.
                    menuClicked(menuIndex) = 1
                    clearMenuHighlight()
                    menuSelected(menuIndex) = 1
                    doHome()
                    menuClicked(menuIndex) = 0
                Case "Timeclock Connections"
                    prevPnl = ""
                    menuClicked(menuIndex) = 1
                    clearMenuHighlight()
                    menuSelected(menuIndex) = 1
                    doTimeclockConnections()
                    menuClicked(menuIndex) = 0
                Case "Timeclock Setup"
                    submenuActive = 0
                    prevPnl = ""
                    menuClicked(menuIndex) = 1
                    clearMenuHighlight()
                    menuSelected(menuIndex) = 1
                    clearSubMenuHighlight()
                    doTimeclockSetup()
                    menuClicked(menuIndex) = 0
                Case "Collection Schedule"
                    prevPnl = ""
                    menuClicked(menuIndex) = 1
                    clearMenuHighlight()
                    menuSelected(menuIndex) = 1
                    doSchedules()
                    menuClicked(menuIndex) = 0
                ' Hides the clock pickers and the enrollment update button, then registers and
                ' jumps straight to the submenu entry at subMenuRS(1). That jump runs through the
                ' guard and lookup above again. subMenuRS(1) must not be "Cloud Upgrade", or the
                ' calls would repeat without end.
                Case "Cloud Upgrade"
                    lblAdvancedSettings.Text = "Cloud Upgrade"
                    lblAdvancedSettings.ForeColor = Color.Red
                    btnUpdateTCEnrollments.Visible = False
                    cboTSClockName.Visible = False
                    lblTSClockID.Visible = False
                    cboASClockName.Visible = False
                    lblASClockName.Visible = False

                    submenuActive = 0
                    prevPnl = ""
                    clearMenuHighlight()
                    menuSelected(menuIndex) = 1
                    DoRegisterClock()
                    menuClicked(menuIndex) = 0
                    menuText = subMenuRS(1)
                    doMenuItem()
                Case "Advanced Settings"
                    ' Forced to 5 whatever the lookup found; doAdvancedSettings draws the submenu
                    ' from menuIndex.
                    menuIndex = 5
                    submenuActive = 0
                    prevPnl = ""
                    menuClicked(menuIndex) = 1
                    clearMenuHighlight()
                    menuSelected(menuIndex) = 1
                    doAdvancedSettings()
                    menuClicked(menuIndex) = 0
                Case "Basic Setup"
                    ' Basic Setup, Transfers and Tips / Receipts need an item picked in the setup
                    ' combo. Welcome Message checks the saved clockSelectedText instead. Lunch Key
                    ' and Punch Setup check nothing.
                    If cboTSClockName.SelectedIndex < 0 Then
                        MessageBox.Show("Please Select Clock, then Select Setup Function.")
                        Exit Sub
                    Else
                        If cboTSClockName.SelectedIndex < 0 Then
                            cboTSClockName.SelectedIndex = clockSelectedIndex
                            cboTSClockName.Text = clockSelectedText
                        End If
                        ' Submenu pattern: submenuClick with the item's position, build the
                        ' screen, then zero both its clicked and selected flags.
                        submenuClick(0)
                        doBasicSetup()
                        submenuClicked(0) = 0
                        submenuSelected(0) = 0
                    End If
                Case "Welcome Message"
                    ' Accepts a clock remembered from earlier even when the combo has lost its
                    ' selection; the combo is then put back from the saved index and text.
                    If clockSelectedText = "" Then
                        MessageBox.Show("Please Select Clock, then Select Setup Function.")
                        Exit Sub
                    End If
                    If cboTSClockName.SelectedIndex < 0 Then
                        cboTSClockName.SelectedIndex = clockSelectedIndex
                        cboTSClockName.Text = clockSelectedText
                    End If
                    submenuClick(1)
                    doWelcomeMessage()
                    submenuClicked(1) = 0
                    submenuSelected(1) = 0
                Case "Lunch Key"
                    submenuClick(2)
                    doLunchKey()
                    submenuClicked(2) = 0
                    submenuSelected(2) = 0
                Case "Transfers"
                    If cboTSClockName.SelectedIndex < 0 Then
                        MessageBox.Show("Please Select Clock, then Select Setup Function.")
                        Exit Sub
                    Else
                        If cboTSClockName.SelectedIndex < 0 Then
                            cboTSClockName.SelectedIndex = clockSelectedIndex
                            cboTSClockName.Text = clockSelectedText
                        End If
                        submenuClick(3)
                        doTransfers()
                        submenuClicked(3) = 0
                        submenuSelected(3) = 0
                    End If
                Case "Tips / Receipts"
                    If cboTSClockName.SelectedIndex < 0 Then
                        MessageBox.Show("Please Select Clock, then Select Setup Function.")
                        Exit Sub
                    Else
                        If cboTSClockName.SelectedIndex < 0 Then
                            cboTSClockName.SelectedIndex = clockSelectedIndex
                            cboTSClockName.Text = clockSelectedText
                        End If
                        submenuClick(4)
                        doTnGR()
                        submenuClicked(4) = 0
                        submenuSelected(4) = 0
                    End If
                Case "Punch Setup"
                    submenuClick(5)
                    doLastPunch()
                    submenuClicked(5) = 0
                    submenuSelected(5) = 0
                Case "Update Firmware"
                    ' These advanced items use named position constants rather than literal
                    ' submenu indexes.
                    clearSubMenuHighlight()
                    submenuSelected(UPDATEFIRMWARE_ITEM) = 0
                    submenuClick(UPDATEFIRMWARE_ITEM)
                    doFirmware()
                    submenuClicked(UPDATEFIRMWARE_ITEM) = 0
                Case "Timeclock Status"
                    clearSubMenuHighlight()
                    submenuClick(TIMECLOCKSTATUS_ITEM)
                    ' These items zero submenuSelected(0) rather than their own slot. Only Manage
                    ' Enrollments and the Configure items also zero their own selected flag.
                    submenuSelected(0) = 0
                    doTimeclockStatus()
                    submenuClicked(TIMECLOCKSTATUS_ITEM) = 0
                Case "Proximity Card File"
                    clearSubMenuHighlight()
                    submenuClick(PROXIMITYFILE_ITEM)
                    submenuSelected(0) = 0
                    doProximityCard()
                    submenuClicked(PROXIMITYFILE_ITEM) = 0
                Case "Configure Enrollment"
                    clearSubMenuHighlight()
                    submenuClick(ENROLL_ITEM)
                    submenuSelected(0) = 0
                    doConfigureEnrollment()
                    submenuClicked(ENROLL_ITEM) = 0
                Case "Manage Enrollments"
                    clearSubMenuHighlight()
                    submenuClick(MANAGE_ENROLL_ITEM)
                    submenuSelected(0) = 0
                    doManageEnrollments()
                    submenuClicked(MANAGE_ENROLL_ITEM) = 0
                    submenuSelected(MANAGE_ENROLL_ITEM) = 0
                Case "Configure AEE"
                    clearSubMenuHighlight()
                    submenuClick(CONFIGAEE_ITEM)
                    submenuSelected(0) = 0
                    doConfigureAEE()
                    submenuClicked(CONFIGAEE_ITEM) = 0
                    submenuSelected(CONFIGAEE_ITEM) = 0
                Case "Configure AES"
                    clearSubMenuHighlight()
                    submenuClick(CONFIGAES_ITEM)
                    submenuSelected(0) = 0
                    doConfigureAES()
                    submenuClicked(CONFIGAES_ITEM) = 0
                    submenuSelected(CONFIGAES_ITEM) = 0
                Case "Configure PRIRORIO Host"
                    clearSubMenuHighlight()
                    submenuClick(CONFIGADPHOST_ITEM)
                    submenuSelected(0) = 0
                    doConfigurePRIRORIOHost()
                    submenuClicked(CONFIGADPHOST_ITEM) = 0
                    submenuSelected(CONFIGADPHOST_ITEM) = 0

                Case "Backup Settings"
                    clearSubMenuHighlight()
                    submenuClick(BACKUPSETTINGS_ITEM)
                    ' Backup and Restore share one panel, so each clears the other's clicked flag
                    ' to keep only one of them marked.
                    submenuClicked(RESTORESETTINGS_ITEM) = 0
                    submenuSelected(0) = 0

                    doBackupSettings()
                    submenuSelected(BACKUPSETTINGS_ITEM) = 0
                Case "Restore Settings"
                    clearSubMenuHighlight()
                    submenuClick(RESTORESETTINGS_ITEM)
                    submenuClicked(BACKUPSETTINGS_ITEM) = 0
                    submenuSelected(0) = 0
                    ' doRestoreSettings returns -1 on cancel, on a missing options file or on an
                    ' exception. Those cases go back to the plain Advanced Settings screen; 0
                    ' leaves the restore panel showing.
                    If doRestoreSettings() <> 0 Then
                        doAdvancedSettings()
                    End If
                    submenuSelected(RESTORESETTINGS_ITEM) = 0

                Case "View Timeclocks"
                    ' Same red Cloud Upgrade header as the Cloud Upgrade case, since these screens
                    ' are its submenu entries.
                    lblAdvancedSettings.Text = "Cloud Upgrade"
                    lblAdvancedSettings.ForeColor = Color.Red
                    clearSubMenuHighlight()
                    DoListClockSubMenu()
                    submenuSelected(0) = 0
                Case "Register Timeclock"
                    lblAdvancedSettings.Text = "Cloud Upgrade"
                    lblAdvancedSettings.ForeColor = Color.Red
                    clearSubMenuHighlight()
                    DoRegisterCloudSubMenu()
                    submenuSelected(1) = 0
                ' An explicit empty case, so this text does nothing instead of reaching Case Else.
                Case "Query Terminal"
                Case "Configure PRIRORIO"
                    ' Only updates menu state: a fixed index of 17 and submenu slot 12 are marked
                    ' and then unmarked, and no screen routine is called.
                    menuIndex = 17
                    prevPnl = ""
                    submenuClick(12)
                    submenuClicked(12) = 0
                Case Else
                    ' Any menuText that matches no case ends up here.
                    doErrorSelect()
            End Select
        Catch ex As Exception
            ' Logged and swallowed. A failure partway leaves whatever flags and panels were
            ' already changed.
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try
    End Sub

    Private Sub doHome()
        ' Forgets the remembered clock, so setup items that check clockSelectedText refuse until a
        ' clock is picked again.
        clockSelectedIndex = 0
        clockSelectedText = ""
        doWriteMenus()
        AllPanelsInvisible()
        pnlStartup.Visible = True
    End Sub

    Private Sub doTimeclockConnections()
        clockSelectedIndex = 0
        clockSelectedText = ""
        doWriteMenus()
        AllPanelsInvisible()
        pnlTimeclockConnections.Enabled = True
        pnlTimeclockConnections.Visible = True
        ' With no clocks at all, the add-clock handler runs at once, with Nothing as its event
        ' arguments.
        If ClockDBListAllClocks.Count.Equals(0) Then
            btnTCAdd_Click(Me, Nothing)
        End If
    End Sub

    Private Sub doTimeclockSetup()
        ' Reloads the clock lists, then rebuilds the combo items from ClockDBName whenever
        ' ClockDBList is not empty.
        GetClockDBList()
        cboTSClockName.Text = ""
        selClock.ClockID = ""
        cboTSClockName.Visible = True
        lblTSClockID.Visible = True
        If ClockDBList.Count <> 0 Then
            cboTSClockName.Items.Clear()
            cboTSClockName.Enabled = True
            cboTSClockName.Visible = True
            Dim i As Integer
            For i = 0 To ClockDBName.Count - 1
                cboTSClockName.Items.Add(ClockDBName(i))
            Next i
        Else
            cboTSClockName.Items.Clear()
        End If
        ' Clearing the saved selection means the setup submenu guards in doMenuItem prompt for a
        ' clock until the user picks one.
        clockSelectedIndex = 0
        clockSelectedText = ""
        doWriteMainMenu(0, mainMenu.Length - 1)
        AllPanelsInvisible()

        ' pnlSubMenu is shared with Advanced Settings. It is re-parented here and its controls are
        ' cleared, so no buttons from the other screen remain.
        pnlSubMenu.Parent = pnlTimeclockSetup
        pnlSubMenu.Controls.Clear()
        btnUpdateClock.Enabled = False
        btnUpdateClock.Visible = False
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlTSWorkArea.Location = New Point(workAreaX, workAreaY)
        pnlTimeclockSetup.Enabled = True
        pnlTimeclockSetup.Visible = True
        ' The prompt text is written only after the items are loaded, so it is the last thing put
        ' in the combo.
        cboTSClockName.Text = strSelectNamePrompt

    End Sub

    Private Sub doSchedules()
        doWriteMenus()
        AllPanelsInvisible()
        setupCollSchScreen()

    End Sub

    Private Sub doBasicSetup()
        ' Set before doWriteMenus runs, so it is already 1 when the menus are redrawn.
        submenuActive = 1
        doWriteMenus()
        AllPanelsInvisible()
        ' AllPanelsInvisible hides the parent too, so pnlTimeclockSetup is shown again before the
        ' child panel is placed at the work-area point inside it.
        pnlTimeclockSetup.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = True
        pnlBasicSetup.Parent = pnlTimeclockSetup
        pnlBasicSetup.Location = New Point(workAreaX, workAreaY)
        pnlBasicSetup.Show()
        pnlBasicSetup.BringToFront()
        pnlBasicSetup.Enabled = True
        pnlBasicSetup.Visible = True
        ' make sure clock is selected
        If cboTSClockName.SelectedIndex < 0 Then
            ' After Home or Timeclock Setup the saved values are 0 and "", so this selects the
            ' first clock in the list.
            cboTSClockName.SelectedIndex = clockSelectedIndex
            cboTSClockName.Text = clockSelectedText
        End If

    End Sub

    Private Sub doWelcomeMessage()
        ' Unlike the other setup screens, submenuActive is left at whatever value it already had.
        doWriteMenus()
        AllPanelsInvisible()
        pnlTimeclockSetup.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = True
        pnlWelcomeMessage.Parent = pnlTimeclockSetup
        pnlWelcomeMessage.Location = New Point(workAreaX, workAreaY)
        pnlWelcomeMessage.Show()
        pnlWelcomeMessage.BringToFront()
        pnlWelcomeMessage.Enabled = True
        pnlWelcomeMessage.Visible = True
        If submenuSelected(0) = 1 Then
        Else
            pnlWelcomeMessage.Show()
            pnlWelcomeMessage.BringToFront()
            pnlWelcomeMessage.Visible = True
        End If
        If cboTSClockName.SelectedIndex < 0 Then
            cboTSClockName.SelectedIndex = clockSelectedIndex
            cboTSClockName.Text = clockSelectedText
        End If
        ' Puts the caret in the message box, ready for typing.
        txtWelcomeMessage.Focus()
    End Sub

    Private Sub doLunchKey()
        submenuActive = 1
        doWriteMenus()
        AllPanelsInvisible()
        pnlTimeclockSetup.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = True
        pnlLunchKey.Parent = pnlTimeclockSetup
        pnlLunchKey.Location = New Point(workAreaX, workAreaY)
        pnlLunchKey.Show()
        pnlLunchKey.BringToFront()
        pnlLunchKey.Enabled = True
        pnlLunchKey.Visible = True
        ' makesure clock is selected
        If cboTSClockName.SelectedIndex < 0 Then
            cboTSClockName.SelectedIndex = clockSelectedIndex
            cboTSClockName.Text = clockSelectedText
        End If
    End Sub

    Private Sub doTransfers()
        ' No combo restore here; the dispatcher's guard is the only check that a clock is picked.
        submenuActive = 1
        doWriteMenus()
        AllPanelsInvisible()
        pnlTimeclockSetup.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = True
        pnlTransfers.Parent = pnlTimeclockSetup
        pnlTransfers.Location = New Point(workAreaX, workAreaY)
        pnlTransfers.Show()
        pnlTransfers.BringToFront()
        pnlTransfers.Enabled = True
        pnlTransfers.Visible = True
    End Sub

    Private Sub doTnGR()
        submenuActive = 1
        doWriteMenus()
        AllPanelsInvisible()
        pnlTimeclockSetup.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = True
        pnlTandGR.Parent = pnlTimeclockSetup
        pnlTandGR.Location = New Point(workAreaX, workAreaY)
        pnlTandGR.Show()
        pnlTandGR.BringToFront()
        pnlTandGR.Enabled = True
        pnlTandGR.Visible = True
    End Sub

    Private Sub doLastPunch()
        submenuActive = 1
        doWriteMenus()
        AllPanelsInvisible()
        pnlTimeclockSetup.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = True
        pnlLastPunch.Parent = pnlTimeclockSetup
        pnlLastPunch.Location = New Point(workAreaX, workAreaY)
        pnlLastPunch.Show()
        pnlLastPunch.BringToFront()
        pnlLastPunch.Enabled = True
        pnlLastPunch.Visible = True
    End Sub
    Private Sub doBackupSettings()
        ' Redraws the submenu for the current menuIndex as well as the main menus, because the
        ' backup panel sits in the advanced-settings area.
        submenuActive = 1
        doWriteMenus()
        doWriteSubMenu(menuIndex)
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = False ' this is a funny way of refreshing the screen
        pnlSubMenu.Visible = True


        ' Placed at 0,0 inside pnlASWorkArea, which is itself already set at the work-area point.
        PnlBackupRestoreSettings.Parent = pnlASWorkArea
        PnlBackupRestoreSettings.Location = New Point(0, 0)
        PnlBackupRestoreSettings.Show()
        PnlBackupRestoreSettings.BringToFront()
        lblBackupSettings.Text = "The following settings will be backed up:"
        ' In backup mode the boxes are ticked and enabled but hidden behind the three labels, so
        ' all three options count as chosen.
        cboTimeclockSetup.Checked = True
        cboCollectionSchedule.Checked = True
        cboPRIRORIOHostConfig.Checked = True

        cboTimeclockSetup.Enabled = True
        cboCollectionSchedule.Enabled = True
        cboPRIRORIOHostConfig.Enabled = True

        cboTimeclockSetup.Visible = False
        cboCollectionSchedule.Visible = False
        cboPRIRORIOHostConfig.Visible = False

        lblBackRestorePRIRORIOHostConfig.Visible = True
        lblBackRestoreCollectionSched.Visible = True
        lblBackRestoreTCSettings.Visible = True

        PnlBackupRestoreSettings.Enabled = True
        PnlBackupRestoreSettings.Visible = True


    End Sub

    ''' <summary>
    ''' Returns 0 when the restore panel is ready and -1 otherwise. The dispatcher uses this value
    ''' to decide which screen stays shown.
    ''' </summary>
    Private Function doRestoreSettings() As Integer
        submenuActive = 1
        doWriteMenus()
        doWriteSubMenu(menuIndex)
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = False ' this is a funny way of refreshing the screen
        pnlSubMenu.Visible = True


        PnlBackupRestoreSettings.Parent = pnlASWorkArea
        PnlBackupRestoreSettings.Location = New Point(0, 0)
        PnlBackupRestoreSettings.Show()
        PnlBackupRestoreSettings.BringToFront()

        lblBackupSettings.Text = "Restore Settings"
        lblBackRestorePRIRORIOHostConfig.Visible = False
        lblBackRestoreCollectionSched.Visible = False
        lblBackRestoreTCSettings.Visible = False

        ' Restore shows the boxes in place of the labels. Each visit starts with all three ticked
        ' and enabled; options missing from the backup are cleared below.
        cboTimeclockSetup.Visible = True
        cboCollectionSchedule.Visible = True
        cboPRIRORIOHostConfig.Visible = True
        cboTimeclockSetup.Checked = True
        cboCollectionSchedule.Checked = True
        cboPRIRORIOHostConfig.Checked = True
        cboTimeclockSetup.Enabled = True
        cboCollectionSchedule.Enabled = True
        cboPRIRORIOHostConfig.Enabled = True

        Dim fbdRestoreFolder As New FolderBrowserDialog()

        Try
            fbdRestoreFolder.Description = "Select the directory with the restore data."
            fbdRestoreFolder.RootFolder = Environment.SpecialFolder.MyComputer

            If fbdRestoreFolder.ShowDialog = DialogResult.OK Then
                ' bkupDir is a shared field, and the paths below are built from it.
                bkupDir = fbdRestoreFolder.SelectedPath
            Else
                MessageBox.Show("Backup Folder not selected. Operation canceled.")
                Return -1
            End If


            ' verify that the backup files exist
            bkupClockDBPath = bkupDir & "\IXVINOR.db3"
            bkupSchedDBPath = bkupDir & backupSchedFname
            bkupDataFname = bkupDir & backupDataFname
            bkupFileUpRegFile = bkupDir & backupFileUpRegFile

            If Not File.Exists(bkupDataFname) Then
                Dim retrievedInfo As String = ""
                putMsg("The backup/restore options file '" & bkupDataFname & "' does not exist." & vbCrLf _
                       & "Please run 'Backup Settings' and try again.", "Restore Settings", True)
                Return -1
            End If

            ' Only the first line is read. An empty file gives Nothing, which becomes "", so every
            ' IndexOf test below fails and all three boxes end up cleared and disabled.
            Dim datafile As StreamReader = File.OpenText(bkupDataFname)
            Dim retInf As String = datafile.ReadLine
            If retInf Is Nothing Then retInf = ""
            datafile.Close()

            ' A plain substring test. The first line only needs to contain each option's text
            ' somewhere. String.IndexOf is not affected by Option Compare Text, so it matches
            ' case-sensitively.
            If retInf.IndexOf(backupRestoreOptions(TC_BKUP)) = -1 Then
                cboTimeclockSetup.Checked = False
                cboTimeclockSetup.Enabled = False
            End If
            If retInf.IndexOf(backupRestoreOptions(COLL_SCHED_BKUP)) = -1 Then
                cboCollectionSchedule.Checked = False
                cboCollectionSchedule.Enabled = False
            End If
            If retInf.IndexOf(backupRestoreOptions(PRIRORIO_HOST_CFG_BKUP)) = -1 Then
                cboPRIRORIOHostConfig.Checked = False
                cboPRIRORIOHostConfig.Enabled = False
            End If

            PnlBackupRestoreSettings.Enabled = True
            PnlBackupRestoreSettings.Visible = True

            Return 0


        Catch ex As Exception
            ' Unexpected errors go to putMsg with the full exception text and count as a failed
            ' restore.
            putMsg(ex.ToString, "Restore Settings", False)
            Return -1
        End Try
    End Function
    Private Sub doAdvancedSettings()
        Try
            ' Same clock reload as Timeclock Setup, but for the advanced-settings combo; the
            ' prompt text is set only when clocks exist.
            GetClockDBList()
            cboASClockName.Text = ""
            selClock.ClockID = ""
            If ClockDBList.Count <> 0 Then
                cboASClockName.Items.Clear()
                cboASClockName.Enabled = True
                cboASClockName.Visible = True
                Dim i As Integer
                For i = 0 To ClockDBName.Count - 1
                    cboASClockName.Items.Add(ClockDBName(i))
                Next i
                cboASClockName.Text = strPleaseSelect
            End If
            ' Forgets any clock picked on another screen.
            clockSelectedIndex = 0
            clockSelectedText = ""
            doWriteMainMenu(0, mainMenu.Length - 1)
            AllPanelsInvisible()

            ' Takes the shared submenu panel from Timeclock Setup and empties it, so it can be
            ' rebuilt for this screen.
            pnlSubMenu.Parent = pnlAdvancedSettings
            pnlSubMenu.Controls.Clear()
            pnlSubMenu.Location = New Point(subMenuX, subMenuY)
            pnlASWorkArea.Location = New Point(workAreaX, workAreaY)
            pnlAdvancedSettings.Enabled = True
            pnlAdvancedSettings.Visible = True
            ' The clock pickers and the Next button start hidden; only the main screen and its
            ' submenu are shown on entry.
            lblASWorkClockName.Visible = False
            cboASWorkClockName.Visible = False
            lblASClockName.Visible = False
            cboASClockName.Visible = False
            btnASWorkNext.Visible = False
            ' Set before doWriteSubMenu runs, so it is already 1 when the submenu for menuIndex is
            ' drawn. The dispatcher forces menuIndex to 5 for this menu, but the Restore fallback
            ' calls this with whatever menuIndex already holds.
            submenuActive = 1
            pnlSubMenu.Visible = False
            pnlSubMenu.Visible = True
            doWriteSubMenu(menuIndex)
        Catch ex As Exception

        End Try
    End Sub

End Class
