' Builds each Advanced Settings sub-screen of the main form. Each doXxx routine marks the submenu
' active, hides the other panels through AllPanelsInvisible and shows pnlAdvancedSettings. It then
' either fills the clock-name picker from GetClockDBList or docks a dedicated panel into
' pnlASWorkArea at its top-left corner. displayEnrollmentData copies the enrollment SQLite table
' into dgvManageEnroll for the Manage Enrollments screen. doConfigurePorts creates one check box
' per serial port and ticks those listed in the registry; comCheckBox_Click then fills
' frmCommPortSettings from that port's stored settings. Option Compare Text makes every = string
' comparison below case-insensitive.
Option Compare Text

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'All the Submenu stuff

    Private Sub doFirmware()
        ' Prepares the clock picker for a firmware update. Next stays hidden and disabled, and the
        ' selection is reset to index 0 with empty text. Any runtime error jumps to the handler,
        ' which shows a message but writes nothing to the debug log.
        Dim index As Int32
        On Error GoTo ErrorHandler
        submenuActive = 1
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        doWriteSubMenu(menuIndex)
        clockSelectedIndex = 0
        clockSelectedText = ""
        lblASWorkClockName.Visible = True
        cboASWorkClockName.Visible = True
        btnASWorkNext.Enabled = False
        btnASWorkNext.Visible = False

        GetClockDBList()
        cboASWorkClockName.Text = ""
        ' Items are cleared only when the list has entries, so an empty list leaves the old items
        ' in place with blank text. The loop indexes ClockDBName by ClockDBList's count, so
        ' ClockDBName must hold at least that many names.
        If ClockDBList.Count <> 0 Then
            cboASWorkClockName.Items.Clear()
            For index = 0 To ClockDBList.Count - 1
                cboASWorkClockName.Items.Add(ClockDBName(index))
            Next
        End If

        ' Runs the submenu's VisibleChanged handler directly with the stored sender and event
        ' arguments, before the visibility toggle below.
        Call pnlSubMenu_VisibleChanged(mySender, myEvent)

        ' Hiding and then showing the already visible panel raises VisibleChanged twice, so the
        ' panel's visibility handling runs again.
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True
        Exit Sub
ErrorHandler:
        MessageBox.Show("Fatal Error - Firmware update setup.")

    End Sub
    ''' <summary>
    ''' Does the same clock-picker setup as doFirmware but has no error handling, so any exception
    ''' goes to the caller.
    ''' </summary>
    Private Sub doTimeclockStatus()
        Dim index As Int32
        submenuActive = 1
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        doWriteSubMenu(menuIndex)
        clockSelectedIndex = 0
        clockSelectedText = ""
        lblASWorkClockName.Visible = True
        cboASWorkClockName.Visible = True
        btnASWorkNext.Enabled = False
        btnASWorkNext.Visible = False
        GetClockDBList()
        cboASWorkClockName.Text = ""
        If ClockDBList.Count <> 0 Then
            cboASWorkClockName.Items.Clear()
            For index = 0 To ClockDBList.Count - 1
                cboASWorkClockName.Items.Add(ClockDBName(index))
            Next
        End If
        Call pnlSubMenu_VisibleChanged(mySender, myEvent)
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True

    End Sub

    ''' <summary>
    ''' Does the same clock-picker setup as doFirmware, but any exception is shown as a message and
    ''' also logged at Critical level.
    ''' </summary>
    Private Sub doProximityCard()
        Dim index As Int32
        Try


            submenuActive = 1
            AllPanelsInvisible()
            pnlAdvancedSettings.Visible = True
            doWriteSubMenu(menuIndex)
            clockSelectedIndex = 0
            clockSelectedText = ""
            lblASWorkClockName.Visible = True
            cboASWorkClockName.Visible = True
            btnASWorkNext.Enabled = False
            btnASWorkNext.Visible = False
            GetClockDBList()
            cboASWorkClockName.Text = ""
            If ClockDBList.Count <> 0 Then
                cboASWorkClockName.Items.Clear()
                For index = 0 To ClockDBList.Count - 1
                    cboASWorkClockName.Items.Add(ClockDBName(index))
                Next
            End If
            Call pnlSubMenu_VisibleChanged(mySender, myEvent)
            pnlSubMenu.Visible = False
            pnlSubMenu.Visible = True
        Catch Ex As Exception
            MessageBox.Show("Fatal Error - Proximity update setup.")
            debugWTL(DebugLevels.Critical, Ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Docks pnlPassword into the work area. Unlike the clock-picker screens, it redraws the menus
    ''' with doWriteMenus and does not call doWriteSubMenu.
    ''' </summary>
    Private Sub doPassword()
        submenuActive = 1
        doWriteMenus()
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True
        pnlPassword.Parent = pnlASWorkArea
        pnlPassword.Location = New Point(0, 0)
        pnlPassword.Show()
        pnlPassword.BringToFront()
        pnlPassword.Enabled = True
        pnlPassword.Visible = True
    End Sub

    ''' <summary>
    ''' Does the same clock-picker setup as the other screens, but fills the combo box through
    ''' PopulateClockListComboBox instead of an inline loop.
    ''' </summary>
    Private Sub doConfigureEnrollment()
        submenuActive = 1
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        doWriteSubMenu(menuIndex)
        clockSelectedIndex = 0
        clockSelectedText = ""
        lblASWorkClockName.Visible = True
        cboASWorkClockName.Visible = True
        btnASWorkNext.Enabled = False
        btnASWorkNext.Visible = False
        GetClockDBList()
        PopulateClockListComboBox(cboASWorkClockName, ClockDBName)

        Call pnlSubMenu_VisibleChanged(mySender, myEvent)
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True

    End Sub
    ''' <summary>
    ''' Copies itemList into the combo box in order and always blanks its text. When itemList is
    ''' empty the existing items are kept. The list is only read, although it is passed ByRef.
    ''' </summary>
    Private Sub PopulateClockListComboBox(ByVal comboBox As ComboBox, ByRef itemList As List(Of String))
        Dim index As Int32
        comboBox.Text = ""
        If itemList.Count <> 0 Then
            comboBox.Items.Clear()
            For index = 0 To itemList.Count - 1
                comboBox.Items.Add(itemList.Item(index))
            Next
        End If
    End Sub


    ''' <summary>
    ''' Shows the Manage Enrollments panel with the clock picker hidden and the grid reloaded. The
    ''' update button is visible, but it is enabled only when FPUpdatesNeeded reports pending work.
    ''' pendingBadgeIDs is handed to that check and not used afterwards.
    ''' </summary>
    Private Sub doManageEnrollments()
        Dim pendingBadgeIDs As New ArrayList
        Try
            submenuActive = 1
            doWriteMenus()
            AllPanelsInvisible()

            lblASWorkClockName.Visible = False
            cboASWorkClockName.Visible = False
            pnlAdvancedSettings.Visible = True
            pnlSubMenu.Location = New Point(subMenuX, subMenuY)
            pnlSubMenu.Visible = False
            pnlSubMenu.Visible = True
            pnlManageEnrollments.Parent = pnlASWorkArea
            pnlManageEnrollments.Location = New Point(0, 0)
            pnlManageEnrollments.Show()
            pnlManageEnrollments.BringToFront()
            pnlManageEnrollments.Enabled = True
            pnlManageEnrollments.Visible = True

            btnUpdateTCEnrollments.Visible = True
            btnUpdateTCEnrollments.Enabled = False
            cboDeleteAll.BringToFront()
            cboDeleteAll.Checked = False
            ' Lets the form process pending messages, such as painting the new panel, before the
            ' update check and the database read start.
            Application.DoEvents()
            ' The flag is set before FPUpdatesNeeded is called, so that code already sees the
            ' Manage Enrollments screen as active.
            ManageEnrollments.inManageEnrollments = True
            If ManageEnrollments.FPUpdatesNeeded(pendingBadgeIDs, False) Then btnUpdateTCEnrollments.Enabled = True

            ' Any nonzero result from displayEnrollmentData is treated as a failure. That function
            ' returns -1 only after catching an exception.
            If displayEnrollmentData() <> 0 Then
                MessageBox.Show("ERROR: displayEnrollmentData failed")
            End If

        Catch Ex As Exception
            debugWTL(DebugLevels.Critical, Ex.ToString)
            MessageBox.Show(Ex.ToString, "doManageEnrollments")
        End Try
    End Sub
    ''' <summary>
    ''' Reloads dgvManageEnroll from the Enrollments table. It returns 0 on success and also when
    ''' the database file is missing or zero-length; in those two cases the grid keeps its old rows.
    ''' It returns -1 after reporting an exception through putMsg.
    ''' </summary>
    Function displayEnrollmentData() As Int32
        Dim lineID As Int32
        Try

            Dim dbFileInfo As System.IO.FileInfo
            Dim myReader As System.Data.SQLite.SQLiteDataReader
            Dim myErrCode As System.Data.SQLite.SQLiteErrorCode
            Dim dataCount As Int32
            myErrCode = 0

            If Not (System.IO.File.Exists(enrollmentDBPath)) Then
                logEnrollMessage(enrollmentDBPath & " does not exist in function 'displayEnrollmentData'")
                ' The extra log line appears only when the call comes during punch collection, so
                ' the log shows which path hit the missing file.
                If calledFromCollectingPunches Then logEnrollMessage(vbTab & "...called from SendPRIRORIO during collect/send punches")
                Return 0
            Else
                dbFileInfo = My.Computer.FileSystem.GetFileInfo(enrollmentDBPath)
                If dbFileInfo.Length = 0 Then
                    logEnrollMessage("Enrollment DB is empty")
                    Return 0
                End If
            End If
            Using myConnection As New System.Data.SQLite.SQLiteConnection
                myConnection.ConnectionString = "Data Source=" & enrollmentDBPath
                myConnection.Open()

                Using myCommand As System.Data.SQLite.SQLiteCommand = myConnection.CreateCommand
                    ' Rows are sorted by BadgeID, so the grid lists badges in the order the
                    ' database sorts that column.
                    myCommand.CommandText = "SELECT * from Enrollments ORDER BY BadgeID"

                    myReader = myCommand.ExecuteReader()

                    lineID = 0
                    dataCount = 1

                    'Remove All rows from DataGridView
                    While dgvManageEnroll.RowCount > 0
                        dgvManageEnroll.Rows.RemoveAt(0)
                    End While

                    Dim row As DataGridViewRow
                    Dim cell As DataGridViewCell
                    ' Each record becomes one row with three cells in this order: BadgeID as text,
                    ' then AllowPINEntry and DeleteBadge as check boxes.
                    While (myReader.Read())
                        row = New DataGridViewRow
                        cell = New DataGridViewTextBoxCell
                        cell.Value = myReader("BadgeID").ToString
                        row.Cells.Add(cell)
                        cell = New DataGridViewCheckBoxCell
                        Dim allowPinText As String = myReader("AllowPINEntry").ToString
                        ' The box is ticked when the stored text equals [checked].ToString.
                        ' Because of Option Compare Text, this match ignores letter case.
                        cell.Value = (allowPinText = [checked].ToString)
                        row.Cells.Add(cell)

                        cell = New DataGridViewCheckBoxCell
                        Dim deleteBadgeText As String = myReader("DeleteBadge").ToString
                        cell.Value = (deleteBadgeText = [checked].ToString)
                        row.Cells.Add(cell)

                        ' Odd rows get a light green background of red 190, green 255, blue 190.
                        ' For example, rows 1 and 3 are tinted while rows 0, 2 and 4 keep the
                        ' default colour.
                        If (lineID Mod 2 <> 0) Then
                            row.DefaultCellStyle.BackColor = Color.FromArgb(CType(&HBE, Byte), CType(&HFF, Byte), CType(&HBE, Byte))
                        End If
                        dgvManageEnroll.Rows.Add(row)
                        lineID += 1
                    End While
                End Using
            End Using

            ' Draws a 3-pixel vertical line in colour #d5e2a4 at x = Width - 3, from the top of
            ' pnlSubMenu to its bottom edge.
            Dim pUpper As Pen = New Pen(CType(clrConverter.ConvertFromString("#d5e2a4"), System.Drawing.Color))
            pUpper.Width = 3
            Dim grphcs As Graphics = pnlSubMenu.CreateGraphics
            grphcs.DrawLine(pUpper, pnlSubMenu.Width - 3, 0, pnlSubMenu.Width - 3, pnlSubMenu.Height)

            Application.DoEvents()

            Return 0
        Catch Ex As Exception
            putMsg(Ex.ToString, "displayEnrollmentData", False)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Docks pnlConfigureAEE into the work area after redrawing both the menus and the submenu for
    ''' the current menuIndex.
    ''' </summary>
    Private Sub doConfigureAEE()
        submenuActive = 1
        doWriteMenus()
        doWriteSubMenu(menuIndex)
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True
        pnlConfigureAEE.Parent = pnlASWorkArea
        pnlConfigureAEE.Location = New Point(0, 0)
        pnlConfigureAEE.Show()
        pnlConfigureAEE.BringToFront()
        pnlConfigureAEE.Enabled = True
        pnlConfigureAEE.Visible = True
    End Sub
    ''' <summary>
    ''' Works like doConfigureAEE, but docks pnlConfigureAES instead.
    ''' </summary>
    Private Sub doConfigureAES()
        submenuActive = 1
        doWriteMenus()
        doWriteSubMenu(menuIndex)
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True
        pnlConfigureAES.Parent = pnlASWorkArea
        pnlConfigureAES.Location = New Point(0, 0)
        pnlConfigureAES.Show()
        pnlConfigureAES.BringToFront()
        pnlConfigureAES.Enabled = True
        pnlConfigureAES.Visible = True
    End Sub
    ''' <summary>
    ''' Works like doConfigureAEE, but docks pnlConfigureHost instead.
    ''' </summary>
    Private Sub doConfigurePRIRORIOHost()
        submenuActive = 1
        doWriteMenus()
        doWriteSubMenu(menuIndex)
        AllPanelsInvisible()
        pnlAdvancedSettings.Visible = True
        pnlSubMenu.Location = New Point(subMenuX, subMenuY)
        pnlSubMenu.Visible = False
        pnlSubMenu.Visible = True
        pnlConfigureHost.Parent = pnlASWorkArea
        pnlConfigureHost.Location = New Point(0, 0)
        pnlConfigureHost.Show()
        pnlConfigureHost.BringToFront()
        pnlConfigureHost.Enabled = True
        pnlConfigureHost.Visible = True
    End Sub
    ''' <summary>
    ''' Lists every serial port on the machine as a check box in pnlPorts. Each box is ticked when
    ''' its port number appears in the comma-separated registry value regValueComPorts.
    ''' </summary>
    Private Sub doConfigurePorts()
        Dim portNames() As String
        Dim myPort As System.IO.Ports.SerialPort = New System.IO.Ports.SerialPort
        Dim cb1 As CheckBox
        Dim txt As String
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim regComs As String
        Dim checkLoc_x As Integer = 20
        Dim checkLoc_y As Integer = 20
        Dim checkGap As Integer = 34

        ' When flgInTC is false, the panel is shown as an Advanced Settings screen with no border.
        ' Otherwise it is placed inside pnlTimeclockConnections at (132, 121) with a single
        ' border, and the menus are left alone.
        If General.flgInTC = False Then
            ' The submenu click and the reset of submenuSelected(0) happen before the menus are
            ' redrawn, so doWriteMenus and doWriteSubMenu draw the updated selection.
            submenuClick(CONFIGAES_ITEM)
            submenuSelected(0) = 0
            submenuActive = 1
            doWriteMenus()
            doWriteSubMenu(menuIndex)
            AllPanelsInvisible()
            pnlAdvancedSettings.Visible = True
            pnlSubMenu.Location = New Point(subMenuX, subMenuY)
            pnlSubMenu.Visible = False
            pnlSubMenu.Visible = True
            pnlConfigurePorts.Parent = pnlASWorkArea
            pnlConfigurePorts.Location = New Point(0, 0)
            pnlConfigurePorts.BorderStyle = BorderStyle.None
            pnlConfigurePorts.Show()
            pnlConfigurePorts.BringToFront()
            pnlConfigurePorts.Enabled = True
            pnlConfigurePorts.Visible = True
        Else 'called from Timeclock_Selected_Item_Submenu()
            pnlConfigurePorts.Parent = pnlTimeclockConnections
            pnlConfigurePorts.Location = New Point(132, 121)
            pnlConfigurePorts.BorderStyle = BorderStyle.FixedSingle
            pnlConfigurePorts.Show()
            pnlConfigurePorts.BringToFront()
            pnlConfigurePorts.Enabled = True
            pnlConfigurePorts.Visible = True
        End If

        ' OpenSubKey returns Nothing when the key is missing. When the key exists but the value
        ' does not, GetValue returns the empty default.
        regKey = My.Computer.Registry.LocalMachine.OpenSubKey(regKeyPrefixSer)
        ' Without the key or its value no port is ticked.
        comList = {}
        If Not (regKey Is Nothing) Then
            regComs = regKey.GetValue(regValueComPorts, "").ToString
            comList = regComs.Split(CType(",", Char))
        End If

        ' Boxes are stacked 34 pixels apart starting at (20, 20). The first port goes at y 20, the
        ' second at 54 and the third at 88.
        portNames = System.IO.Ports.SerialPort.GetPortNames     'Get all com ports
        For Each portName As String In portNames    'Each com port gets a checkbox
            cb1 = New CheckBox
            cb1.Name = portName    'Name of object is "COMX#"
            cb1.Text = portName    'Text displayed on the screen is "COMX"
            cb1.Parent = pnlPorts
            cb1.Location = New Point(checkLoc_x, checkLoc_y)
            checkLoc_y += checkGap
            ' Every box shares comCheckBox_Click, which reads the port from the box's Name.
            AddHandler cb1.Click, AddressOf comCheckBox_Click
            pnlPorts.Controls.Add(cb1)
            cb1.Show()
            cb1.BringToFront()
            For Each txt In comList
                ' Drops the first three characters and compares the rest with each registry entry.
                ' For example, COM12 gives "12", so a registry value of "3,12" ticks COM12 but not
                ' COM1.
                If portName.Substring(3, (portName.Length - 3)) = txt = True Then
                    cb1.Checked = True
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Acts only when the click leaves the box checked; unchecking a box does nothing here. Any
    ''' exception is logged at Critical level and not shown to the user.
    ''' </summary>
    Private Sub comCheckBox_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim cb1 As CheckBox, readResult As Integer, comPortName As String
        Dim settings() As String
        Try
            cb1 = CType(sender, CheckBox)
            If cb1.Checked = True Then
                comPortName = cb1.Name
                ' A result of 0 means stored settings for the port were loaded into comConfig.
                ' Otherwise the dialog opens with its radio buttons unchanged.
                readResult = getComReg(comPortName)

                frmCommPortSettings.lblComPort.Text = cb1.Name

                If readResult = 0 Then 'comPort has settings
                    ' Only the No answer is set here. A stored value other than strFalse leaves
                    ' the auto-answer buttons as they were.
                    If comConfig.autoans = strFalse Then frmCommPortSettings.rdoAutoAnsNo.Checked = True
                    frmCommPortSettings.txtModemString.Text = comConfig.init1
                    If comConfig.modem = strFalse Then
                        frmCommPortSettings.rdoModemNo.Checked = True
                    Else
                        frmCommPortSettings.rdoModemYes.Checked = True
                    End If
                    ' The settings string is split on commas. Field 0 picks the bit rate, field 1
                    ' the parity and field 3 the stop bits; field 2 is not read. A value that
                    ' matches none of the options changes none of the buttons. A string with fewer
                    ' than four fields throws at field 3, and that exception is only logged.
                    settings = comConfig.settings.Split(","c)
                    If settings(0) = str1200 Then
                        frmCommPortSettings.rdoBitRate1200.Checked = True
                    ElseIf settings(0) = str2400 Then
                        frmCommPortSettings.rdoBitRate2400.Checked = True
                    ElseIf settings(0) = str4800 Then
                        frmCommPortSettings.rdoBitRate4800.Checked = True
                    ElseIf settings(0) = str9600 Then
                        frmCommPortSettings.rdoBitRate9600.Checked = True
                    ElseIf settings(0) = str14400 Then
                        frmCommPortSettings.rdoBitRate14400.Checked = True
                    ElseIf settings(0) = str19200 Then
                        frmCommPortSettings.rdoBitRate19200.Checked = True
                    ElseIf settings(0) = str38400 Then
                        frmCommPortSettings.rdoBitRate38400.Checked = True
                    ElseIf settings(0) = str57600 Then
                        frmCommPortSettings.rdoBitRate57600.Checked = True
                    ElseIf settings(0) = str115200 Then
                        frmCommPortSettings.rdoBitRate115200.Checked = True
                    End If
                    If settings(1) = strN Then
                        frmCommPortSettings.rdoParityNone.Checked = True
                    ElseIf settings(1) = strO Then
                        frmCommPortSettings.rdoParityOdd.Checked = True
                    ElseIf settings(1) = strE Then
                        frmCommPortSettings.rdoParityEven.Checked = True
                    End If
                    If settings(3) = str1 Then
                        frmCommPortSettings.rdoStopBits1.Checked = True
                    ElseIf settings(3) = str1andHalf Then
                        frmCommPortSettings.rdoStopBits15.Checked = True
                    ElseIf settings(3) = str2 Then
                        frmCommPortSettings.rdoStopBits2.Checked = True
                    End If
                End If 'settings to be read
                frmCommPortSettings.Enabled = True
                frmCommPortSettings.Visible = True
                frmCommPortSettings.Show()
                ' The main form drops TopMost before the settings form takes it, so the dialog
                ' stays above the main form while it has focus.
                Me.TopMost = False
                frmCommPortSettings.TopMost = True
                frmCommPortSettings.Focus()
            End If
        Catch Ex As Exception
            debugWTL(DebugLevels.Critical, Ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Only redraws the menus and hides every panel; no biometrics panel is shown.
    ''' </summary>
    Private Sub doBiometrics()
        doWriteMenus()
        AllPanelsInvisible()
    End Sub

    ''' <summary>
    ''' Used for a selection that matches no known screen; it just shows a generic message.
    ''' </summary>
    Private Sub doErrorSelect()
        MessageBox.Show("Internal Error")
    End Sub

End Class
