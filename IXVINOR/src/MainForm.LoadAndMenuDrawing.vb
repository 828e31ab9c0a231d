Option Compare Text

Imports System.IO
Imports System.Threading
Imports System.Runtime.Remoting.Messaging
Imports Microsoft.Win32.TaskScheduler

' The MainForm members that its other files call and none of them declares.
Public Delegate Sub CommProblemEventHandler(ByVal Reason As String)

Partial Public Class MainForm

    ''' <summary>
    ''' Set by the Delete/All box of Manage Enrollments; cleared whenever a menu item is chosen.
    ''' </summary>
    Dim cboDeletAllHasBeenClicked As Boolean = False

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = ProgramTitle & " " & versionString & "." & buildString

        clrConverter = New ColorConverter
        listClockHostUpdate = New List(Of String)

        ' Layout: the left menu pane and the header band frame the screens; every screen panel
        ' fills the area right of the menu, and its sub screens sit in the work area beside the
        ' submenu, where the designer put pnlTSWorkArea.
        For Each pnl As Panel In {pnlStartup, pnlTimeclockConnections, pnlTimeclockSetup, pnlCollSchedule, pnlAdvancedSettings}
            pnl.Location = New Point(TaskListBackground.Right, WelcomeBackground.Bottom)
        Next
        PanelTitleLine = lblHome.Bottom + 4
        PanelWidth = pnlStartup.Width
        subMenuX = 0
        subMenuY = pnlTSWorkArea.Top
        workAreaX = pnlTSWorkArea.Left
        workAreaY = pnlTSWorkArea.Top
        startLeftMainMenu = 12
        startTop = TaskListBackground.Top + 20
        heightMenu = 30
        submenuTop = 10
        lenWelcomeMessage = 20
        helpFile = "TCM User Guide.pdf"

        locTCSerialnoX = cbTCEthSerNum.Left
        locTCSerialnoY = cbTCEthSerNum.Top
        locSerialnoOffset = cbTCSerialSerNum.Top - cbTCEthSerNum.Top
        locTCNumPortX = txtTCPortNo.Left
        locTCNumPortY = txtTCPortNo.Top
        locTCPortConfigX = btnTCPortConfig.Left
        ' Transfers: one length box beside the chosen radio button, or both on the Both row.
        locTransJobH = cboTransferDept.Left
        locTransJobV = rdoTransferJob.Top
        locTransDeptH = cboTransferDept.Left
        locTransDeptV = rdoTransferDepartment.Top
        locTransJBH = cboTransferJob.Left
        locTransBV = rdoTransferBoth.Top

        mainMenu = {"Home", "Timeclock Connections", "Timeclock Setup", "Collection Schedule", "Cloud Upgrade", "Advanced Settings"}
        nameMainMenu = {"lnkHome", "lnkTimeclockConnections", "lnkTimeclockSetup", "lnkCollectionSchedule", "lnkCloudUpgrade", "lnkAdvancedSettings"}
        submenuTS = {"Basic Setup", "Welcome Message", "Lunch Key", "Transfers", "Tips / Receipts", "Punch Setup"}
        submenuAS = {"Update Firmware", "Timeclock Status", "Proximity Card File", "Configure Enrollment", "Manage Enrollments",
                     "Configure AEE", "Configure AES", "Configure PRIRORIO Host", "Backup Settings", "Restore Settings"}
        subMenuRS = {"View Timeclocks", "Register Timeclock"}
        ' Indexes reach past the lists (menuIndex 17, submenu 12 for "Configure PRIRORIO").
        ReDim menuClicked(20), menuSelected(20), submenuDisplayed(20), submenuClicked(20), submenuSelected(20)

        If InitDB() <> 0 Then MessageBox.Show("Unable to open the clock database " & dbName & ". See the log file.", ProgramTitle)
        InitMySettings()

        menuText = "Home"
        doMenuItem()

        ' The first-run checks start once the window is up.
        Timer1.Enabled = True
    End Sub

#Region "Menus"

    ''' <summary>
    ''' Redraws the left menu and, while a screen with a submenu is active, its submenu.
    ''' </summary>
    Private Sub doWriteMenus()
        doWriteMainMenu(0, mainMenu.Length - 1)
        If submenuActive = 1 Then doWriteSubMenu(menuIndex)
    End Sub

    ''' <summary>
    ''' Draws the main menu entries first to last as links over the left pane; the selected entry
    ''' is shown bold.
    ''' </summary>
    Private Sub doWriteMainMenu(ByVal first As Integer, ByVal last As Integer)
        For Each old As LinkLabel In Controls.OfType(Of LinkLabel)().Where(Function(c) "mainmenu".Equals(c.Tag)).ToList
            If Array.IndexOf(mainMenu, old.Text) >= first And Array.IndexOf(mainMenu, old.Text) <= last Then
                Controls.Remove(old)
                ' Disposed once the click that redraws the menu is over: the clicked link still
                ' handles its mouse-up.
                BeginInvoke(New MethodInvoker(AddressOf old.Dispose))
            End If
        Next
        For i As Integer = first To last
            newLink = New LinkLabel
            newLink.Name = nameMainMenu(i)
            newLink.Text = mainMenu(i)
            newLink.Tag = "mainmenu"
            newLink.AutoSize = True
            newLink.BackColor = Color.Transparent
            newLink.LinkBehavior = LinkBehavior.HoverUnderline
            newLink.Location = New Point(startLeftMainMenu, startTop + i * heightMenu)
            If menuSelected(i) = 1 Then
                menuHighlight = i
                newLink.Font = New Font(Font, FontStyle.Bold)
                newLink.LinkColor = Color.Black
            Else
                newLink.LinkColor = CType(clrConverter.ConvertFromString("#0070b6"), Color)
            End If
            AddHandler newLink.Click, AddressOf menuItem_Click
            Controls.Add(newLink)
            newLink.BringToFront()
        Next
    End Sub

    ''' <summary>
    ''' Draws the submenu of main menu entry idx (Timeclock Setup, Cloud Upgrade, Advanced
    ''' Settings) as buttons in pnlSubMenu, heightMenu apart from submenuTop; the selected one is
    ''' shaded. Other controls of the panel stay.
    ''' </summary>
    Private Sub doWriteSubMenu(ByVal idx As Integer)
        Dim items As String()
        Select Case idx
            Case 2
                items = submenuTS
            Case 4
                items = subMenuRS
            Case 5
                items = submenuAS
            Case Else
                items = New String() {}
        End Select
        For Each old As Button In pnlSubMenu.Controls.OfType(Of Button)().Where(Function(c) "submenu".Equals(c.Tag)).ToList
            pnlSubMenu.Controls.Remove(old)
            BeginInvoke(New MethodInvoker(AddressOf old.Dispose))
        Next
        allsubMenus = items.Length
        For i As Integer = 0 To items.Length - 1
            newButton = New Button
            newButton.Text = items(i)
            newButton.Tag = "submenu"
            newButton.FlatStyle = FlatStyle.Flat
            newButton.FlatAppearance.BorderSize = 0
            newButton.TextAlign = ContentAlignment.MiddleLeft
            newButton.Location = New Point(subMenuX + 10, submenuTop + i * heightMenu)
            newButton.Size = New Size(pnlSubMenu.Width - 20, heightMenu - 6)
            If submenuSelected(i) = 1 Then
                submenuHighlight = i
                newButton.BackColor = CType(clrConverter.ConvertFromString("#d5e2a4"), Color)
            Else
                newButton.BackColor = Color.White
            End If
            AddHandler newButton.Click, AddressOf menuItem_Click
            pnlSubMenu.Controls.Add(newButton)
        Next
        submenuDisplayed(idx) = 1
    End Sub

    Private Sub clearMenuHighlight()
        For i As Integer = 0 To menuSelected.Length - 1
            menuSelected(i) = 0
        Next
        menuHighlight = -1
    End Sub

    Private Sub clearSubMenuHighlight()
        For i As Integer = 0 To submenuSelected.Length - 1
            submenuSelected(i) = 0
        Next
        submenuHighlight = -1
    End Sub

    ''' <summary>
    ''' Marks submenu entry n as the one chosen; the screens read submenuSelected to know which
    ''' job their Next button does.
    ''' </summary>
    Private Sub submenuClick(ByVal n As Integer)
        submenuIndex = n
        submenuClicked(n) = 1
        submenuSelected(n) = 1
        submenuHighlight = n
    End Sub

    ''' <summary>
    ''' Hides every screen panel and the submenu before one screen is shown.
    ''' </summary>
    Private Sub AllPanelsInvisible()
        For Each pnl As Panel In {pnlStartup, pnlTimeclockConnections, pnlTimeclockSetup, pnlCollSchedule, pnlAdvancedSettings, pnlSubMenu,
                                   pnlBasicSetup, pnlWelcomeMessage, pnlLunchKey, pnlTransfers, pnlTandGR, pnlLastPunch, pnlPassword,
                                   pnlTimeclockStatus, pnlConfigureEnrollment, pnlManageEnrollments, pnlConfigureAEE, pnlConfigureAES,
                                   pnlConfigureHost, pnlConfigurePorts, PnlBackupRestoreSettings, pnlListClocks, pnlRegisterClock}
            pnl.Visible = False
        Next
    End Sub

#End Region

#Region "Cloud Upgrade"

    ''' <summary>
    ''' The Cloud Upgrade screen: the Advanced Settings frame with the View/Register submenu.
    ''' </summary>
    Private Sub DoRegisterClock()
        GetClockDBList()
        clockSelectedIndex = 0
        clockSelectedText = ""
        doWriteMainMenu(0, mainMenu.Length - 1)
        AllPanelsInvisible()
        pnlSubMenu.Parent = pnlAdvancedSettings
        pnlSubMenu.Controls.Clear()
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlASWorkArea.Location = New Point(workAreaX, workAreaY)
        lblASWorkClockName.Visible = False
        cboASWorkClockName.Visible = False
        btnASWorkNext.Visible = False
        pnlAdvancedSettings.Enabled = True
        pnlAdvancedSettings.Visible = True
        submenuActive = 1
        pnlSubMenu.Visible = True
        doWriteSubMenu(menuIndex)
    End Sub

    Private Sub ShowCloudPanel(ByVal pnl As Panel, ByVal item As Integer)
        clearSubMenuHighlight()
        submenuClick(item)
        doWriteSubMenu(menuIndex)
        pnlAdvancedSettings.Visible = True
        pnlSubMenu.Visible = True
        pnlListClocks.Visible = False
        pnlRegisterClock.Visible = False
        pnl.Parent = pnlASWorkArea
        pnl.Location = New Point(0, 0)
        pnl.BringToFront()
        pnl.Enabled = True
        pnl.Visible = True
    End Sub

    ''' <summary>
    ''' View Timeclocks: the clocks with their serial numbers and cloud state, to copy.
    ''' </summary>
    Private Sub DoListClockSubMenu()
        GetClockDBList()
        dgvClockList.Columns.Clear()
        dgvClockList.Columns.Add("colName", "Timeclock")
        dgvClockList.Columns.Add("colSerial", "Serial Number")
        dgvClockList.Columns.Add("colCloud", "Cloud ID")
        Dim clk As New Clock
        For Each name As String In ClockDBNameEthernetOnly
            If GetClock(name, "Name", clk) = 1 Then dgvClockList.Rows.Add(clk.ClockName, clk.ClockSerial, clk.CloudID)
        Next
        ShowCloudPanel(pnlListClocks, 0)
    End Sub

    ''' <summary>
    ''' Register Timeclock: pick an Ethernet clock, enter its cloud ID and registration code.
    ''' </summary>
    Private Sub DoRegisterCloudSubMenu()
        GetClockDBList()
        cboCloudSelectedClock.Items.Clear()
        For Each name As String In ClockDBNameEthernetOnly
            cboCloudSelectedClock.Items.Add(name)
        Next
        cboCloudSelectedClock.Text = strPleaseSelect
        LblClockSerialNumber.Text = ""
        LblCloudRegStatus.Text = ""
        BtnRegisterClock.Enabled = False
        ShowCloudPanel(pnlRegisterClock, 1)
    End Sub

#End Region

#Region "Timeclock Connections"

    ''' <summary>
    ''' Add mode of Timeclock Connections: a blank clock, the name prompt, Next to choose the
    ''' connection. btnTCSave_Click adds when btnTCAdd is the enabled button. e may be Nothing.
    ''' </summary>
    Private Sub btnTCAdd_Click(sender As Object, e As EventArgs) Handles btnTCAdd.Click
        defaultClockVal(selClock)
        newClock = 1
        btnTCAdd.Enabled = True
        btnTCChange.Enabled = False
        btnTCDelete.Enabled = False
        For Each c As Control In {lblTCCommType, rdoTCEthernet, rdoTCModem, rdoTCDirect, cbTCEthSerNum, cbTCSerialSerNum, btnTCSerNumRefresh,
                                  lblTCPortNo, txtTCPortNo, btnTCPortConfig, lblTCPhoneNumber, txtTCPhoneNo}
            c.Visible = False
        Next
        cboTCClockName.Items.Clear()
        cboTCClockName.Text = strAddNamePrompt
        btnTCNext.Enabled = False
        btnTCNext.Visible = False
        btnTCRefresh.Enabled = True
        btnTCRefresh.Visible = True
        cboTCClockName.Focus()
    End Sub

    ''' <summary>
    ''' Waits, one second a step up to MaxWaitTime, for the clock with the target serial number
    ''' to be seen by its engine. A direct clock is first added to the serial engine on its port,
    ''' where the engine then looks for it. Result: 2 found online, 1 found offline, 0 not found,
    ''' -1 engine not available.
    ''' </summary>
    Private Function AddVirtualClock(ByVal info As ClockConnectInfo) As Integer
        Try
            info.Result = -1
            Dim engInfo As GalveLor.EngineInfo = GetIxnoNorEngineInfo(info.EngineName)
            If engInfo Is Nothing Then Return -1
            If engInfo.State <> GalveLor.EngineStateType.RUNNING AndAlso Not StartIxnoNorEngine(info.EngineName) Then Return -1

            If info.TargetClock.CommType = "D" Then
                Dim details As New GalveLor.ClockDetails
                details.Name = info.TargetClock.ClockName
                details.SerialNumber = info.TargetClock.ClockSerial
                details.CommInterface = If(IsNumeric(info.TargetClock.PortNo), "COM" & info.TargetClock.PortNo, info.TargetClock.PortNo)
                Dim client As New GalveLor.IxnoNorClient()
                client.Open()
                client.AddEngineClock(engInfo.EngineID, details)
                client.Close()
            End If

            info.Result = 0
            For wait As Integer = 0 To info.MaxWaitTime
                info.UpDateDlg.SetPrograssBar(wait)
                info.UpDateDlg.SetMessage("Looking for clock " & info.TargetClock.ClockSerial & " ...", 0)
                If info.UpDateDlg.Canceled Then Exit For
                Dim clocks As GalveLor.ClockDetails() = GetEngineClockDetails(info.EngineName)
                If clocks IsNot Nothing Then
                    For Each clk As GalveLor.ClockDetails In clocks
                        If CompareSerialNumbers(info.TargetClock.ClockSerial, clk.SerialNumber) = 0 Then
                            info.FoundClock = clk
                            info.Result = If(clk.ClockStatus = GalveLor.ClockStatus.Offline Or clk.ClockStatus = GalveLor.ClockStatus.Unknown, 1, 2)
                        End If
                    Next
                End If
                If info.Result = 2 Then Exit For
                Thread.Sleep(1000)
            Next
            Return info.Result
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "AddVirtualClock: " & ex.ToString)
            info.Result = -1
            Return -1
        End Try
    End Function

    Private Sub WaitForClockConnectCallback(ByVal ar As IAsyncResult)
        Dim info As ClockConnectInfo = CType(ar.AsyncState, ClockConnectInfo)
        Dim caller As Func(Of ClockConnectInfo, Integer) = CType(CType(ar, AsyncResult).AsyncDelegate, Func(Of ClockConnectInfo, Integer))
        info.Result = caller.EndInvoke(ar)
        info.UpDateDlg.Close()
    End Sub

    ''' <summary>
    ''' Copies what the engine knows of the clock into its record: the engine's name for it
    ''' becomes the ClockID, with the MAC, the terminal type and versions, and the biometric mode.
    ''' </summary>
    Private Sub UpdateClockFromDetails(ByRef clock As Clock, ByVal details As GalveLor.ClockDetails)
        clock.ClockID = details.Name
        If Not String.IsNullOrEmpty(details.MAC) Then clock.MacAddr = details.MAC
        If Not String.IsNullOrWhiteSpace(details.OSVersion) Then
            clock.TerminalInfo = (If(details.ProductID, "").Trim & "/" & details.OSVersion.Trim).TrimStart("/"c)
        End If
        If details.AuxDevice IsNot Nothing Then
            If details.AuxDevice.Contains(strIdentify) Then
                clock.Biometrics = BiometricMode.Identify
            ElseIf details.AuxDevice.Contains(strVerify) Then
                clock.Biometrics = BiometricMode.Verify
            Else
                clock.Biometrics = BiometricMode.None
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Puts the collection schedules stored in the database dbPath back into the Task Scheduler,
    ''' replacing tasks of the same name; schedules not in the current database are added to it.
    ''' Returns the number restored, or -1 on error.
    ''' </summary>
    Private Function restoreSchedules(ByVal dbPath As String) As Integer
        Dim restored As Integer = 0
        Try
            If GetScheduleDBList(dbPath) <> 0 Then Return 0
            Dim TS As New TaskService()
            For Each schName As String In ScheduleDBList
                Dim sched As New Schedule
                sched.ScheduleName = schName
                If GetScheduleDBRecordByName(sched, dbPath) <> 0 Then Continue For

                Dim task As TaskDefinition = TS.NewTask()
                Dim start As String = sched.ScheduleDate & " " & sched.ScheduleTime
                If sched.ScheduleType = "D" And sched.WeekDays = 0 Then
                    Dim dtrig As DailyTrigger = task.Triggers.Add(New DailyTrigger(CShort(1)))
                    dtrig.DaysInterval = If(sched.EveryDay = 1 Or sched.DayInterval = 0, 1, sched.DayInterval)
                    dtrig.StartBoundary = start
                Else
                    Dim wtrig As WeeklyTrigger = task.Triggers.Add(New WeeklyTrigger(DaysOfTheWeek.Sunday, 1))
                    wtrig.StartBoundary = start
                    If sched.ScheduleType = "D" Then
                        wtrig.DaysOfWeek = DaysOfTheWeek.Monday Or DaysOfTheWeek.Tuesday Or DaysOfTheWeek.Wednesday Or DaysOfTheWeek.Thursday Or DaysOfTheWeek.Friday
                    Else
                        wtrig.WeeksInterval = If(sched.WeekInterval = 0, 1, sched.WeekInterval)
                        Dim dow As Integer = sched.DowSu * DaysOfTheWeek.Sunday + sched.DowM * DaysOfTheWeek.Monday + sched.DowT * DaysOfTheWeek.Tuesday + sched.DowW * DaysOfTheWeek.Wednesday + sched.DowTh * DaysOfTheWeek.Thursday + sched.DowF * DaysOfTheWeek.Friday + sched.DowSa * DaysOfTheWeek.Saturday
                        If dow <> 0 Then wtrig.DaysOfWeek = dow
                    End If
                End If
                task.RegistrationInfo.Description = "Transmit Punch Data to PRIRORIO"
                task.Actions.Add(New ExecAction(nameComm, "", ""))
                task.Principal.LogonType = TaskLogonType.ServiceAccount
                task.Principal.UserId = "NT Authority\System"

                If TS.GetTask(schName) IsNot Nothing Then TS.RootFolder.DeleteTask(schName, False)
                TS.RootFolder.RegisterTaskDefinition(schName, task, TaskCreation.Create, "", "", TaskLogonType.ServiceAccount, "")

                Dim existing As New Schedule
                existing.ScheduleName = schName
                If GetScheduleDBRecordByName(existing, connString) <> 0 Then AddNewScheduleDBRecord(sched)
                restored += 1
            Next
            debugWTL(DebugLevels.Critical, "restoreSchedules: " & restored & " schedule(s) restored from " & dbPath)
            Return restored
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, "restoreSchedules: " & ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' True when a Notepad window already shows the log file.
    ''' </summary>
    Private Function IsLogFileOpen(ByVal filename As String) As Boolean
        For Each proc As Process In Process.GetProcessesByName("notepad")
            If proc.MainWindowTitle.Contains(Path.GetFileName(filename)) Then Return True
        Next
        Return False
    End Function

End Class
