Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Collections.Specialized

' The handlers of Home, Timeclock Connections, Timeclock Setup and Cloud Upgrade.
Partial Public Class MainForm

#Region "Home"

    Private Sub pbxStep1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbxStep1.Click
        menuText = "Timeclock Connections"
        doMenuItem()
    End Sub

    Private Sub pbxStep2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbxStep2.Click
        menuText = "Timeclock Setup"
        doMenuItem()
    End Sub

    Private Sub pbxStep3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbxStep3.Click
        menuText = "Collection Schedule"
        doMenuItem()
    End Sub

    Private Sub pbxStep4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbxStep4.Click
        menuText = "Cloud Upgrade"
        doMenuItem()
    End Sub

    ''' <summary>
    ''' The line under the screen title.
    ''' </summary>
    Private Sub pnlTitle_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlStartup.Paint, pnlTimeclockConnections.Paint, pnlTimeclockSetup.Paint
        Dim titlePen As Pen = New Pen(CType(clrConverter.ConvertFromString("#0070b6"), Color))
        titlePen.Width = 2
        e.Graphics.DrawLine(titlePen, 0, PanelTitleLine, PanelWidth, PanelTitleLine)
        titlePen.Dispose()
    End Sub

    ''' <summary>
    ''' The header band is closed at the bottom by the border colour of the submenu, as the left
    ''' menu pane is on its right.
    ''' </summary>
    Private Sub WelcomeBackground_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles WelcomeBackground.Paint
        Dim borderPen As Pen = New Pen(CType(clrConverter.ConvertFromString("#d5e2a4"), Color))
        borderPen.Width = 3
        e.Graphics.DrawLine(borderPen, 0, WelcomeBackground.Height - 2, WelcomeBackground.Width, WelcomeBackground.Height - 2)
        borderPen.Dispose()
    End Sub

#End Region

#Region "Timeclock Connections"

    ''' <summary>
    ''' Each time the screen is shown it starts over: Add, Change and Delete to choose from, the
    ''' clock list read anew, no connection shown.
    ''' </summary>
    Private Sub pnlTimeclockConnections_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTimeclockConnections.VisibleChanged
        If pnlTimeclockConnections.Visible Then
            GetClockDBList()
            newClock = 0
            btnTCAdd.Enabled = True
            btnTCChange.Enabled = ClockDBListAllClocks.Count > 0
            btnTCDelete.Enabled = ClockDBListAllClocks.Count > 0
            cboTCClockName.Items.Clear()
            cboTCClockName.Text = ""
            rdoTCEthernet.Checked = False
            rdoTCDirect.Checked = False
            rdoTCModem.Checked = False
            For Each c As Control In {lblTCCommType, rdoTCEthernet, rdoTCModem, rdoTCDirect, lblTCClockSerial, txtTCClockSerial, cbTCEthSerNum, cbTCSerialSerNum,
                                      btnTCSerNumRefresh, lblTCPortNo, txtTCPortNo, btnTCPortConfig, lblTCPhoneNumber, txtTCPhoneNo, btnTCNext, btnTCSave, btnTCRefresh}
                c.Visible = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Change mode: the stored clocks to pick from; picking one shows its connection, and OK
    ''' (btnTCSave_Click) stores the change.
    ''' </summary>
    Private Sub btnTCChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTCChange.Click
        btnTCAdd.Enabled = False
        btnTCDelete.Enabled = False
        ListTCClockNames()
    End Sub

    ''' <summary>
    ''' Delete mode: the stored clocks to pick from; picking one deletes it once confirmed.
    ''' </summary>
    Private Sub btnTCDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTCDelete.Click
        btnTCAdd.Enabled = False
        btnTCChange.Enabled = False
        ListTCClockNames()
    End Sub

    ''' <summary>
    ''' Every stored clock, migrated ones with MIGRATED_SUFFIX, in the name box.
    ''' </summary>
    Private Sub ListTCClockNames()
        GetClockDBList()
        cboTCClockName.Items.Clear()
        For Each name As String In ClockDbNameAllClocks
            cboTCClockName.Items.Add(name)
        Next
        cboTCClockName.Text = strSelectNamePrompt
        btnTCRefresh.Visible = True
        btnTCRefresh.Enabled = True
        cboTCClockName.Focus()
    End Sub

    ''' <summary>
    ''' Cancel: closes the embedded port settings, if open, and starts the screen over.
    ''' </summary>
    Private Sub btnTCRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTCRefresh.Click
        If flgInTC Then
            pnlConfigurePorts.Visible = False
            pnlPorts.Controls.Clear()
            flgInTC = False
        End If
        pnlTimeclockConnections.Visible = False
        pnlTimeclockConnections.Visible = True
    End Sub

    ''' <summary>
    ''' In add mode Next is offered once a name is typed.
    ''' </summary>
    Private Sub cboTCClockName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTCClockName.TextChanged
        If btnTCAdd.Enabled And Not btnTCChange.Enabled Then
            btnTCNext.Enabled = cboTCClockName.Text <> "" And cboTCClockName.Text <> strAddNamePrompt
            btnTCNext.Visible = btnTCNext.Enabled
        End If
    End Sub

    ''' <summary>
    ''' A name box left empty in add mode shows the prompt again.
    ''' </summary>
    Private Sub cboTCClockName_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTCClockName.Leave
        If btnTCAdd.Enabled And Not btnTCChange.Enabled And cboTCClockName.Text = "" Then
            cboTCClockName.Text = strAddNamePrompt
        End If
    End Sub

    ''' <summary>
    ''' A clock picked in change mode is loaded and its connection shown; in delete mode it is
    ''' deleted once confirmed.
    ''' </summary>
    Private Sub cboTCClockName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTCClockName.SelectedIndexChanged
        If cboTCClockName.SelectedIndex < 0 Or btnTCAdd.Enabled Then Exit Sub
        defaultClockVal(selClock)
        If GetClock(cboTCClockName.Text, "NameAllClocks", selClock) <> 1 Then Exit Sub

        If btnTCChange.Enabled Then
            If cboTCClockName.Text.EndsWith(MIGRATED_SUFFIX) Then cboTCClockName.Text = selClock.ClockName
            For Each c As Control In {lblTCCommType, rdoTCEthernet, rdoTCDirect}
                c.Visible = True
                c.Enabled = True
            Next
            rdoTCEthernet.Checked = False
            rdoTCDirect.Checked = False
            rdoTCModem.Checked = False
            rdoTCEthernet.Checked = selClock.CommType = "E"
            rdoTCDirect.Checked = selClock.CommType = "D"
        Else
            If MessageBox.Show("Are you sure you want to delete clock " & selClock.ClockName & "?", "Delete Clock",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                If DeleteDBRecord(selClock) > 0 Then
                    listClockHostUpdate.Remove(selClock.ClockName)
                    MessageBox.Show("Clock " & selClock.ClockName & " deleted.")
                End If
            End If
            pnlTimeclockConnections.Visible = False
            pnlTimeclockConnections.Visible = True
        End If
    End Sub

    Private Sub rdoTCEthernet_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoTCEthernet.CheckedChanged
        If rdoTCEthernet.Checked Then
            FillTCSerialNumbers(cbTCEthSerNum, strEthernetEngineName)
            cbTCEthSerNum.Location = New Point(locTCSerialnoX, locTCSerialnoY)
            cbTCEthSerNum.Text = selClock.ClockSerial
            ShowTCConnection(cbTCEthSerNum, lblTCClockSerial, btnTCSerNumRefresh)
        End If
    End Sub

    Private Sub rdoTCDirect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoTCDirect.CheckedChanged
        If rdoTCDirect.Checked Then
            FillTCSerialNumbers(cbTCSerialSerNum, strSerialEngineName)
            cbTCSerialSerNum.Location = New Point(locTCSerialnoX, locTCSerialnoY + locSerialnoOffset)
            cbTCSerialSerNum.Text = selClock.ClockSerial
            txtTCPortNo.Location = New Point(locTCNumPortX, locTCNumPortY)
            txtTCPortNo.Text = selClock.PortNo
            btnTCPortConfig.Location = New Point(locTCPortConfigX, locTCNumPortY)
            ShowTCConnection(cbTCSerialSerNum, lblTCClockSerial, btnTCSerNumRefresh, lblTCPortNo, txtTCPortNo, btnTCPortConfig)
        End If
    End Sub

    ''' <summary>
    ''' Modem clocks are not supported (btnTCSave_Click refuses to add one); only the phone number
    ''' is shown.
    ''' </summary>
    Private Sub rdoTCModem_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoTCModem.CheckedChanged
        If rdoTCModem.Checked Then
            txtTCPhoneNo.Text = selClock.PhoneNo
            ShowTCConnection(lblTCPhoneNumber, txtTCPhoneNo)
        End If
    End Sub

    ''' <summary>
    ''' Shows the given connection controls, hides the other ones, and offers OK and Cancel.
    ''' </summary>
    Private Sub ShowTCConnection(ByVal ParamArray shown As Control())
        For Each c As Control In {lblTCClockSerial, cbTCEthSerNum, cbTCSerialSerNum, btnTCSerNumRefresh, lblTCPortNo, txtTCPortNo, btnTCPortConfig, lblTCPhoneNumber, txtTCPhoneNo}
            c.Visible = shown.Contains(c)
            c.Enabled = c.Visible
        Next
        For Each c As Control In {btnTCSave, btnTCRefresh}
            c.Visible = True
            c.Enabled = True
        Next
    End Sub

    Private Sub btnTCSerNumRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTCSerNumRefresh.Click
        Cursor = Cursors.WaitCursor
        If rdoTCEthernet.Checked Then
            FillTCSerialNumbers(cbTCEthSerNum, strEthernetEngineName)
        Else
            FillTCSerialNumbers(cbTCSerialSerNum, strSerialEngineName)
        End If
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The serial numbers of the clocks the engine sees, to pick from; the typed text stays.
    ''' </summary>
    Private Sub FillTCSerialNumbers(ByVal box As ComboBox, ByVal engineName As String)
        Dim typed As String = box.Text
        box.Items.Clear()
        Dim clocks As GalveLor.ClockDetails() = GetEngineClockDetails(engineName)
        If clocks IsNot Nothing Then
            For Each clk As GalveLor.ClockDetails In clocks
                If Not String.IsNullOrEmpty(clk.SerialNumber) AndAlso Not box.Items.Contains(clk.SerialNumber) Then box.Items.Add(clk.SerialNumber)
            Next
        End If
        box.Text = typed
    End Sub

#End Region

#Region "Timeclock Setup"

    ''' <summary>
    ''' Basic Setup shows the selected clock's formats, time zone (from the zone list file beside
    ''' the program), language, password and host search.
    ''' </summary>
    Private Sub pnlBasicSetup_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlBasicSetup.VisibleChanged
        If pnlBasicSetup.Visible Then
            rdoUSFormat.Checked = selClock.DateFormat = DATEFORMATUS
            rdoEuropeanFormat.Checked = selClock.DateFormat <> DATEFORMATUS
            rdoTimeFormat12.Checked = selClock.TimeFormat = TIMEFORMAT12
            rdoTimeFormat24.Checked = selClock.TimeFormat <> TIMEFORMAT12
            If cboTimeZone.Items.Count = 0 And File.Exists(Application.StartupPath & strTimeZoneFile) Then
                cboTimeZone.Items.AddRange(File.ReadAllLines(Application.StartupPath & strTimeZoneFile).Where(Function(z) z.Trim <> "").ToArray)
            End If
            cboTimeZone.SelectedIndex = cboTimeZone.Items.IndexOf(selClock.TimeZone)
            cboLanguage.SelectedIndex = cboLanguage.Items.IndexOf(selClock.Language)
            txtNewPassword.Text = selClock.Password
            chkboxHostSearch.Checked = selClock.HostSearchEnabled = 1
        End If
    End Sub

    ''' <summary>
    ''' The stored message is three lines of lenWelcomeMessage characters, one to each box.
    ''' </summary>
    Private Sub pnlWelcomeMessage_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlWelcomeMessage.VisibleChanged
        If pnlWelcomeMessage.Visible Then
            Dim message As String = If(selClock.WelcomeMessage, "").PadRight(3 * lenWelcomeMessage)
            txtWelcomeMessage.Text = message.Substring(0, lenWelcomeMessage).Trim
            txtWelcomeMessage1.Text = message.Substring(lenWelcomeMessage, lenWelcomeMessage).Trim
            txtWelcomeMessage2.Text = message.Substring(2 * lenWelcomeMessage, lenWelcomeMessage).Trim
        End If
    End Sub

    Private Sub txtWelcomeMessage_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtWelcomeMessage.GotFocus
        lblWelcomeMessageText.Text = (lenWelcomeMessage - txtWelcomeMessage.Text.Length) & " Characters Left. "
    End Sub

    Private Sub txtWelcomeMessage_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtWelcomeMessage.TextChanged
        lblWelcomeMessageText.Text = (lenWelcomeMessage - txtWelcomeMessage.Text.Length) & " Characters Left. "
        ' A full first line moves on to the second.
        If txtWelcomeMessage.Text.Length = lenWelcomeMessage Then
            txtWelcomeMessage1.Focus()
        End If
    End Sub

    Private Sub pnlLunchKey_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlLunchKey.VisibleChanged
        If pnlLunchKey.Visible Then
            rdoLunchKeyEnable.Checked = selClock.LunchKey <> LUNCHKEYDISABLE
            rdoLunchKeyDisable.Checked = selClock.LunchKey = LUNCHKEYDISABLE
        End If
    End Sub

    ''' <summary>
    ''' The transfer type and its field lengths are offered only while transfers are enabled.
    ''' </summary>
    Private Sub pnlTransfers_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTransfers.VisibleChanged
        If pnlTransfers.Visible Then
            rdoTransfersEnabled.Checked = selClock.TransfersKey <> 0
            rdoTransfersDisabled.Checked = selClock.TransfersKey = 0
            lblTransferType.Visible = selClock.TransfersKey <> 0
            pnlTransferType.Visible = selClock.TransfersKey <> 0
            rdoTransferJob.Checked = selClock.TransfersJob = 1 And selClock.TransfersDept = 0
            rdoTransferDepartment.Checked = selClock.TransfersJob = 0 And selClock.TransfersDept = 1
            rdoTransferBoth.Checked = selClock.TransfersJob = 1 And selClock.TransfersDept = 1
            cboTransferJob.Visible = False
            cboTransferDept.Visible = False
            lblTransferFieldLen.Visible = False
            ' The type's own click places and fills its length boxes.
            If rdoTransferBoth.Checked Then
                rdoTransferBoth_Click(rdoTransferBoth, e)
            ElseIf rdoTransferJob.Checked Then
                rdoTransferJob_Click(rdoTransferJob, e)
            ElseIf rdoTransferDepartment.Checked Then
                rdoTransferDepartment_Click(rdoTransferDepartment, e)
            End If
        End If
    End Sub

    Private Sub rdoTransfersEnabled_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoTransfersEnabled.Click
        selClock.TransfersKey = 1
        lblTransferType.Visible = True
        pnlTransferType.Visible = True
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    Private Sub rdoTransfersDisabled_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoTransfersDisabled.Click
        selClock.TransfersKey = 0
        lblTransferType.Visible = False
        pnlTransferType.Visible = False
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    ''' <summary>
    ''' Entry type and currency are offered only while tips and gross receipts are enabled.
    ''' </summary>
    Private Sub pnlTandGR_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlTandGR.VisibleChanged
        If pnlTandGR.Visible Then
            rdoTandGREnable.Checked = selClock.TipsAndGR <> 0
            rdoTandGRDisable.Checked = selClock.TipsAndGR = 0
            ShowTandGRChoices(selClock.TipsAndGR <> 0)
            rdoTips.Checked = selClock.TipsOnly = 1
            rdoTipsandGR.Checked = selClock.TipsPlusGR = 1
            rdoTandGRUSD.Checked = selClock.CurrencySymbol = curUSD
            rdoTandGRAUD.Checked = selClock.CurrencySymbol = curAUD
            rdoTandGREuro.Checked = selClock.CurrencySymbol = curEuro
            rdoTandGRPound.Checked = selClock.CurrencySymbol = curPound
        End If
    End Sub

    Private Sub ShowTandGRChoices(ByVal enabled As Boolean)
        For Each c As Control In {lblTandGREntryType, pnlTipsandGRSel, lblCurrencyFormat, pnlCurrencyType}
            c.Visible = enabled
        Next
    End Sub

    Private Sub rdoTandGREnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoTandGREnable.Click
        selClock.TipsAndGR = 1
        ShowTandGRChoices(True)
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

    Private Sub rdoTandGRDisable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoTandGRDisable.Click
        selClock.TipsAndGR = 0
        ShowTandGRChoices(False)
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
    End Sub

#End Region

#Region "Cloud Upgrade"

    ''' <summary>
    ''' Copy: the clock list, with its column titles, to the clipboard.
    ''' </summary>
    Private Sub btnClockCopyPasteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClockCopyPasteButton.Click
        dgvClockList.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        dgvClockList.SelectAll()
        If dgvClockList.GetClipboardContent() IsNot Nothing Then
            Clipboard.SetDataObject(dgvClockList.GetClipboardContent())
        End If
    End Sub

    Private Sub btnRegTcNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegTcNext.Click
        menuText = subMenuRS(1)
        doMenuItem()
    End Sub

    ''' <summary>
    ''' The picked clock's serial number, registration state, cloud ID and code are shown.
    ''' </summary>
    Private Sub cboCloudSelectedClock_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCloudSelectedClock.SelectedIndexChanged
        If cboCloudSelectedClock.SelectedIndex > -1 Then
            defaultClockVal(selClock)
            GetClock(cboCloudSelectedClock.Text, "Name", selClock)
            LblClockSerialNumber.Text = selClock.ClockSerial
            LblCloudRegStatus.Text = If(String.IsNullOrEmpty(selClock.CloudResponseMessage), "Not registered", selClock.CloudResponseMessage)
            TxtCloudID.Text = selClock.CloudID
            Dim code As String() = If(selClock.CloudRegCode, "").Split("-"c)
            TxtRegistrationCodeA.Text = code(0)
            TxtRegistrationCodeB.Text = If(code.Length > 1, code(1), "")
        End If
        EnableRegisterClock()
    End Sub

    Private Sub TxtCloudID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TxtCloudID.TextChanged, TxtRegistrationCodeA.TextChanged, TxtRegistrationCodeB.TextChanged
        EnableRegisterClock()
    End Sub

    ''' <summary>
    ''' Register is offered once a clock is picked and its cloud ID and both code parts are given.
    ''' </summary>
    Private Sub EnableRegisterClock()
        BtnRegisterClock.Enabled = cboCloudSelectedClock.SelectedIndex > -1 And TxtCloudID.Text.Trim <> "" And
                                   TxtRegistrationCodeA.Text.Trim <> "" And TxtRegistrationCodeB.Text.Trim <> ""
    End Sub

    ''' <summary>
    ''' Registers the clock with the cloud and stores and shows the answer, or the refusal.
    ''' </summary>
    Private Sub BtnRegisterClock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnRegisterClock.Click
        Cursor = Cursors.WaitCursor
        selClock.CloudID = TxtCloudID.Text.Trim
        selClock.CloudRegCode = TxtRegistrationCodeA.Text.Trim & "-" & TxtRegistrationCodeB.Text.Trim
        RegisterCloudClock(selClock)
        If UpdateClockDBRecord(selClock) = -1 Then
            MessageBox.Show("Clock Database Update Failed.")
        End If
        LblCloudRegStatus.Text = selClock.CloudResponseMessage
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Posts the clock's serial number, cloud ID and registration code to the cloud upgrade
    ''' server (My.Settings.PRIRORIOCloudUpgradeURL). Its answer goes to CloudResponseMessage, with
    ''' CloudMigrated "Y" when it took the clock and "N" when it refused or could not be reached.
    ''' </summary>
    Private Sub RegisterCloudClock(ByRef clock As General.Clock)
        Using client As New WebClient
            Try
                Dim answer As Byte() = client.UploadValues(My.Settings.PRIRORIOCloudUpgradeURL, New NameValueCollection From {
                                                           {"serial", clock.ClockSerial}, {"cloudid", clock.CloudID}, {"code", clock.CloudRegCode}})
                clock.CloudMigrated = "Y"
                clock.CloudResponseMessage = System.Text.Encoding.UTF8.GetString(answer)
            Catch ex As WebException
                clock.CloudMigrated = "N"
                clock.CloudResponseMessage = ex.Message
                If ex.Response IsNot Nothing Then
                    Using reader As New StreamReader(ex.Response.GetResponseStream())
                        clock.CloudResponseMessage = reader.ReadToEnd()
                    End Using
                End If
                debugWTL(DebugLevels.Critical, "Cloud registration of clock " & clock.ClockName & ": " & clock.CloudResponseMessage)
            End Try
        End Using
    End Sub

#End Region

End Class
