' Runs the Home button into Advanced Settings and the Advanced Settings screens: menu buttons,
' border painting, engine path configuration, host settings, backup and restore, and enrollment
' updates. Each engine OK button reads the engine's configuration, overwrites its paths and sends
' it back. It writes My.Settings only after the engine accepts the change, so the matching Cancel
' button always reloads the last accepted values. Backup fills the bkup* path fields and restore
' reads them. Enrollment changes go first to the SQLite database as pending rows, then to each
' biometric clock, and are cleared only when every clock succeeds.
Option Compare Text

Imports System.IO
Imports System.Data.SQLite

' The handlers of the Home button to Advanced Settings and of the Advanced Settings screens.
Partial Public Class MainForm

    Private Sub btnAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdvanced.Click
        ' doMenuItem picks the screen from menuText, so menuText has to be set before the call.
        menuText = "Advanced Settings"
        doMenuItem()
    End Sub

    Private Sub btnBackupSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackupSettings.Click
        menuText = "Backup Settings"
        doMenuItem()
    End Sub

    ''' <summary>
    ''' The left menu pane is closed on the right by the border colour of the submenu.
    ''' </summary>
    Private Sub TaskListBackground_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles TaskListBackground.Paint
        Dim borderPen As Pen = New Pen(CType(clrConverter.ConvertFromString("#d5e2a4"), Color))
        borderPen.Width = 3
        ' With x at Width - 3, the 3-pixel pen stays inside the control. On a 200-pixel-wide pane
        ' the line is centred at x = 197.
        e.Graphics.DrawLine(borderPen, TaskListBackground.Width - 3, 0, TaskListBackground.Width - 3, TaskListBackground.Height)
        borderPen.Dispose()
    End Sub

    Private Sub pnlAdvancedSettings_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlAdvancedSettings.Paint
        Dim titlePen As Pen = New Pen(CType(clrConverter.ConvertFromString("#0070b6"), Color))
        titlePen.Width = 2
        ' Draws a 2-pixel rule across the panel width at the PanelTitleLine height.
        e.Graphics.DrawLine(titlePen, 0, PanelTitleLine, PanelWidth, PanelTitleLine)
        titlePen.Dispose()
    End Sub

#Region "Configure AEE / AES"

    ''' <summary>
    ''' Hands the script, download and event paths to the engine, which the service allows only
    ''' while it is stopped, then saves all the paths to the settings.
    ''' </summary>
    Private Sub btnConfigureAEEOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigureAEEOK.Click
        Dim config = GetIxnoNorConfiguration(AEE)
        If config Is Nothing Then
            MessageBox.Show("Unable to retrieve the Ethernet engine configuration.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        config.ScriptPath = txtAEEScriptsPath.Text
        config.DownloadPath = txtAEEDownloadPath.Text
        config.EventPath = txtAEEEventPath.Text
        ' If the engine refuses the change, the handler exits before any setting is written. The
        ' text boxes keep the edits, and Cancel can still bring back the saved paths.
        If SetIxnoNorConfiguration(AEE, config) = False Then
            MessageBox.Show("Unable to set the Ethernet engine configuration. Stop the engine and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' The data path is stored only in the settings. It is not part of the engine configuration
        ' sent above.
        My.Settings.AEEScriptPath = txtAEEScriptsPath.Text
        My.Settings.AEEDataPath = txtAEEDataPath.Text
        My.Settings.AEEDownloadPath = txtAEEDownloadPath.Text
        My.Settings.AEEEventPath = txtAEEEventPath.Text
    End Sub

    Private Sub btnConfigureAEECancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigureAEECancel.Click
        ' My.Settings changes only after a successful OK, so this restores the last paths the
        ' engine accepted.
        txtAEEScriptsPath.Text = My.Settings.AEEScriptPath
        txtAEEDataPath.Text = My.Settings.AEEDataPath
        txtAEEDownloadPath.Text = My.Settings.AEEDownloadPath
        txtAEEEventPath.Text = My.Settings.AEEEventPath
    End Sub

    Private Sub btnConfigureAESOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigureAESOK.Click
        Dim config = GetIxnoNorConfiguration(AES)
        If config Is Nothing Then
            MessageBox.Show("Unable to retrieve the Serial engine configuration.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The serial engine's configuration must be an IxnoNorSerialConfig. CType throws on any
        ' other type, and this handler has no Try.
        CType(config, GalveLor.IxnoNorSerialConfig).ModemScriptPath = txtAESModemScripts.Text
        config.DownloadPath = txtAESDownloads.Text
        config.EventPath = txtAESEvents.Text
        config.ScriptPath = txtAESDirConScripts.Text
        If SetIxnoNorConfiguration(AES, config) = False Then
            MessageBox.Show("Unable to set the Serial engine configuration. Stop the engine and try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        My.Settings.AESModemScripts = txtAESModemScripts.Text
        ' The punch data path is kept only in the settings. The engine never receives it.
        My.Settings.AESPunchData = txtAESPunchData.Text
        My.Settings.AESDownloads = txtAESDownloads.Text
        My.Settings.AESEvents = txtAESEvents.Text
        My.Settings.AESDirConScripts = txtAESDirConScripts.Text
    End Sub

#End Region

    ''' <summary>
    ''' Configure PRIRORIO Host: the OK button of the panel and its older twin save the four host
    ''' settings.
    ''' </summary>
    Private Sub btnPRIRORIOConfigureOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPRIRORIOConfigureOK.Click, btnConfigureADPOK.Click
        ' Two buttons share this handler, so both write exactly the same four settings.
        My.Settings.PRIRORIONamespace = txtPRIRORIONamespace.Text
        My.Settings.PRIRORIOCookieDomain = txtPRIRORIOCookieDomain.Text
        My.Settings.PRIRORIOAuthWebService = txtPRIRORIOAuthWebService.Text
        My.Settings.PRIRORIOCustNo = txtPRIRORIOConfigCustNo.Text
    End Sub

#Region "Backup / Restore Settings"

    ''' <summary>
    ''' Backup (its submenu entry clicked last) writes the clock database, the schedules and the
    ''' host settings into the TCM_backup folder of a chosen folder, with the options file listing
    ''' them. Restore takes back the options doRestoreSettings left ticked from the folder it chose.
    ''' </summary>
    Private Sub btnBackupRestoreSettingsOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackupRestoreSettingsOK.Click
        ' These names serve both as My.Settings keys and as the keys of the name=value lines in
        ' the host settings file.
        Dim hostSettings As String() = {"PRIRORIONamespace", "PRIRORIOCookieDomain", "PRIRORIOAuthWebService", "PRIRORIOCustNo"}
        Try
            ' A value of 1 for the backup entry selects backup. Any other value runs restore.
            If submenuClicked(BACKUPSETTINGS_ITEM) = 1 Then
                Dim fbdBackupFolder As New FolderBrowserDialog()
                fbdBackupFolder.Description = "Select the directory for the backup data."
                fbdBackupFolder.RootFolder = Environment.SpecialFolder.MyComputer
                If fbdBackupFolder.ShowDialog <> DialogResult.OK Then
                    MessageBox.Show("Backup Folder not selected. Operation canceled.")
                    Exit Sub
                End If

                ' backupSubdir is appended straight to the chosen path, with no separator added
                ' here.
                bkupDir = fbdBackupFolder.SelectedPath & backupSubdir
                ' CreateDirectory does nothing if the folder already exists. The copies pass True
                ' to overwrite, so repeating a backup into the same folder replaces the earlier
                ' files.
                Directory.CreateDirectory(bkupDir)
                bkupClockDBPath = bkupDir & "\IXVINOR.db3"
                bkupSchedDBPath = bkupDir & backupSchedFname
                bkupDataFname = bkupDir & backupDataFname
                bkupFileUpRegFile = bkupDir & backupFileUpRegFile

                ' The option markers are joined with no separator. If nothing is ticked, the
                ' options file holds only a line break.
                Dim options As String = ""
                If cboTimeclockSetup.Checked Then
                    ' The timeclock and schedule options both copy the GetDBSource() file, each
                    ' under its own name.
                    File.Copy(GetDBSource(), bkupClockDBPath, True)
                    options &= backupRestoreOptions(TC_BKUP)
                End If
                If cboCollectionSchedule.Checked Then
                    File.Copy(GetDBSource(), bkupSchedDBPath, True)
                    options &= backupRestoreOptions(COLL_SCHED_BKUP)
                End If
                If cboPRIRORIOHostConfig.Checked Then
                    ' Each setting becomes one line, for example "PRIRORIOCustNo=1234".
                    File.WriteAllLines(bkupFileUpRegFile, hostSettings.Select(Function(name) name & "=" & My.Settings(name).ToString))
                    options &= backupRestoreOptions(PRIRORIO_HOST_CFG_BKUP)
                End If
                File.WriteAllText(bkupDataFname, options & vbCrLf)
                MessageBox.Show("Settings backed up to " & bkupDir & ".", "Backup Settings")
            Else
                ' Restore reads bkupClockDBPath, bkupSchedDBPath and bkupFileUpRegFile as they
                ' stand. This branch sets none of them.
                If cboTimeclockSetup.Checked Then
                    ' backupDB runs before the live database is overwritten by the copy.
                    backupDB()
                    File.Copy(bkupClockDBPath, GetDBSource(), True)
                End If
                If cboCollectionSchedule.Checked Then
                    restoreSchedules(bkupSchedDBPath)
                End If
                If cboPRIRORIOHostConfig.Checked Then
                    For Each line As String In File.ReadAllLines(bkupFileUpRegFile)
                        ' Only the first "=" splits a line, so "PRIRORIOCustNo=a=b" restores the
                        ' value "a=b". Lines with no "=" or with "=" first give a pos of -1 or 0
                        ' and are skipped. So are unknown names.
                        Dim pos As Integer = line.IndexOf("=")
                        If pos > 0 AndAlso hostSettings.Contains(line.Substring(0, pos)) Then My.Settings(line.Substring(0, pos)) = line.Substring(pos + 1)
                    Next
                End If
                MessageBox.Show("Settings restored from " & bkupDir & ".", "Restore Settings")
            End If
            ' Either branch returns to the Advanced Settings screen. After an exception this call
            ' is skipped and the current screen stays.
            doAdvancedSettings()
        Catch ex As Exception
            putMsg(ex.ToString, lblBackupSettings.Text, True)
        End Try
    End Sub

    Private Sub btnBackupRestoreSettingsCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackupRestoreSettingsCancel.Click
        doAdvancedSettings()
    End Sub

#End Region

#Region "Manage Enrollments"

    Private Sub cboDeleteAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDeleteAll.Click
        ' The flag is set on every click, whether the box is being ticked or unticked.
        cboDeletAllHasBeenClicked = True
        For Each row As DataGridViewRow In dgvManageEnroll.Rows
            row.Cells(colDeleteBadge.Index).Value = cboDeleteAll.Checked
        Next
        ' Unticking also enables the update button, because it changes every row.
        btnUpdateTCEnrollments.Enabled = True
    End Sub

    ''' <summary>
    ''' Stores the grid in the enrollment database, marking the changed badges pending, then sends
    ''' the pending changes to every biometric clock with its setup download.
    ''' </summary>
    Private Sub btnUpdateTCEnrollments_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateTCEnrollments.Click
        Dim failed As String = ""
        Try
            Using myConnection As New SQLiteConnection("Data Source=" & enrollmentDBPath)
                myConnection.Open()
                For Each row As DataGridViewRow In dgvManageEnroll.Rows
                    Using myCommand As SQLiteCommand = myConnection.CreateCommand
                        ' The inequality test means only rows whose values changed become Pending.
                        ' Unchanged badges are not written.
                        myCommand.CommandText = "UPDATE Enrollments SET AllowPINEntry = @AllowPINEntry, DeleteBadge = @DeleteBadge, Pending = 1 " &
                            "WHERE BadgeID = @BadgeID AND (AllowPINEntry <> @AllowPINEntry OR DeleteBadge <> @DeleteBadge)"
                        ' The flags are stored as the text "True" or "False", from
                        ' Boolean.ToString.
                        myCommand.Parameters.AddWithValue("@AllowPINEntry", CBool(row.Cells(colAllowPIN.Index).Value).ToString)
                        myCommand.Parameters.AddWithValue("@DeleteBadge", CBool(row.Cells(colDeleteBadge.Index).Value).ToString)
                        myCommand.Parameters.AddWithValue("@BadgeID", row.Cells(colBadgeID.Index).Value.ToString)
                        myCommand.ExecuteNonQuery()
                    End Using
                Next
            End Using

            Me.Cursor = Cursors.WaitCursor
            GetClockDBList()
            ' With no biometric clocks, Math.Max keeps Maximum at 1 and the loop does not run.
            pbarUpdateTimeclocks.Maximum = Math.Max(ClockDBBiometricsByName.Count, 1)
            pbarUpdateTimeclocks.Value = 0
            pbarUpdateTimeclocks.Visible = True
            lblUpdateTCProgBar.Visible = True
            ' Lets the progress bar paint before the clock loop blocks the UI thread.
            Application.DoEvents()
            ' ToList takes a snapshot, so the loop walks a fixed list of names.
            For Each clockName As String In ClockDBBiometricsByName.ToList
                Dim clk As New Clock
                GetClock(clockName, "Name", clk)
                ' Clearing first makes LastErrorMessage describe only this clock. A failure is
                ' recorded and the loop goes on to the next clock.
                ClearLastError()
                If SetupDownload(clk, enrollmentUpdateType.vFilesOnly) <> 0 Then
                    failed &= clockName & ": " & LastErrorMessage & vbCrLf
                End If
                pbarUpdateTimeclocks.Value += 1
            Next
            pbarUpdateTimeclocks.Visible = False
            lblUpdateTCProgBar.Visible = False
            Me.Cursor = Cursors.Default

            ' Pending flags are cleared only when every clock succeeded. After any failure the
            ' rows stay pending and the button stays enabled for another try.
            If failed = "" Then
                ClearPendingEnrollments()
                MessageBox.Show("Enrollment updates sent to the timeclocks.", "Manage Enrollments")
                btnUpdateTCEnrollments.Enabled = False
            Else
                MessageBox.Show("Enrollment update failed for" & vbCrLf & failed, "Manage Enrollments")
            End If
            ' Setting Checked does not raise Click, so the row cells are not rewritten. The grid
            ' is reloaded from the database instead.
            cboDeleteAll.Checked = False
            displayEnrollmentData()
        Catch ex As Exception
            ' Restores the cursor, which may still show the wait cursor if the exception came
            ' during the clock loop.
            Me.Cursor = Cursors.Default
            putMsg(ex.ToString, "Manage Enrollments", True)
        End Try
    End Sub

#End Region

End Class
