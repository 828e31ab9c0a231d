<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BackupUtility
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BackupUtility))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnPurgeOK = New System.Windows.Forms.Button()
        Me.dtpPurgeFiles = New System.Windows.Forms.DateTimePicker()
        Me.ckbADP = New System.Windows.Forms.CheckBox()
        Me.ckbPunch = New System.Windows.Forms.CheckBox()
        Me.ckbDataBase = New System.Windows.Forms.CheckBox()
        Me.lblPurgeArchives1 = New System.Windows.Forms.Label()
        Me.lblPurgeArchives = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnBackupOK = New System.Windows.Forms.Button()
        Me.btnSelectDest = New System.Windows.Forms.Button()
        Me.btnSelectFiles = New System.Windows.Forms.Button()
        Me.rdoADPFiles = New System.Windows.Forms.RadioButton()
        Me.rdoPunchFiles = New System.Windows.Forms.RadioButton()
        Me.rdoDataBaseFiles = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ofdDestinationFiles = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnPurgeOK)
        Me.GroupBox1.Controls.Add(Me.dtpPurgeFiles)
        Me.GroupBox1.Controls.Add(Me.ckbADP)
        Me.GroupBox1.Controls.Add(Me.ckbPunch)
        Me.GroupBox1.Controls.Add(Me.ckbDataBase)
        Me.GroupBox1.Controls.Add(Me.lblPurgeArchives1)
        Me.GroupBox1.Controls.Add(Me.lblPurgeArchives)
        Me.GroupBox1.Location = New System.Drawing.Point(20, 287)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(556, 245)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Purge Archives"
        '
        'btnPurgeOK
        '
        Me.btnPurgeOK.Location = New System.Drawing.Point(447, 189)
        Me.btnPurgeOK.Name = "btnPurgeOK"
        Me.btnPurgeOK.Size = New System.Drawing.Size(76, 30)
        Me.btnPurgeOK.TabIndex = 6
        Me.btnPurgeOK.Text = "OK"
        Me.btnPurgeOK.UseVisualStyleBackColor = True
        '
        'dtpPurgeFiles
        '
        Me.dtpPurgeFiles.Location = New System.Drawing.Point(275, 95)
        Me.dtpPurgeFiles.Name = "dtpPurgeFiles"
        Me.dtpPurgeFiles.Size = New System.Drawing.Size(200, 20)
        Me.dtpPurgeFiles.TabIndex = 5
        '
        'ckbADP
        '
        Me.ckbADP.AutoSize = True
        Me.ckbADP.Location = New System.Drawing.Point(40, 155)
        Me.ckbADP.Name = "ckbADP"
        Me.ckbADP.Size = New System.Drawing.Size(171, 17)
        Me.ckbADP.TabIndex = 4
        Me.ckbADP.Text = "...\Archive\ToADP (ADP Files)"
        Me.ckbADP.UseVisualStyleBackColor = True
        '
        'ckbPunch
        '
        Me.ckbPunch.AutoSize = True
        Me.ckbPunch.Location = New System.Drawing.Point(40, 125)
        Me.ckbPunch.Name = "ckbPunch"
        Me.ckbPunch.Size = New System.Drawing.Size(198, 17)
        Me.ckbPunch.TabIndex = 3
        Me.ckbPunch.Text = "...\Archive\RawPunch (Punch Files)"
        Me.ckbPunch.UseVisualStyleBackColor = True
        '
        'ckbDataBase
        '
        Me.ckbDataBase.AutoSize = True
        Me.ckbDataBase.Location = New System.Drawing.Point(40, 95)
        Me.ckbDataBase.Name = "ckbDataBase"
        Me.ckbDataBase.Size = New System.Drawing.Size(154, 17)
        Me.ckbDataBase.TabIndex = 2
        Me.ckbDataBase.Text = "...\Archive\DB (Data base)"
        Me.ckbDataBase.UseVisualStyleBackColor = True
        '
        'lblPurgeArchives1
        '
        Me.lblPurgeArchives1.AutoSize = True
        Me.lblPurgeArchives1.Location = New System.Drawing.Point(20, 55)
        Me.lblPurgeArchives1.Name = "lblPurgeArchives1"
        Me.lblPurgeArchives1.Size = New System.Drawing.Size(274, 13)
        Me.lblPurgeArchives1.TabIndex = 1
        Me.lblPurgeArchives1.Text = "All files from the selected date and before will be deleted!"
        '
        'lblPurgeArchives
        '
        Me.lblPurgeArchives.AutoSize = True
        Me.lblPurgeArchives.Location = New System.Drawing.Point(20, 30)
        Me.lblPurgeArchives.Name = "lblPurgeArchives"
        Me.lblPurgeArchives.Size = New System.Drawing.Size(264, 13)
        Me.lblPurgeArchives.TabIndex = 0
        Me.lblPurgeArchives.Text = "Select Archive directories to purge and the Begin Date"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnBackupOK)
        Me.GroupBox2.Controls.Add(Me.btnSelectDest)
        Me.GroupBox2.Controls.Add(Me.btnSelectFiles)
        Me.GroupBox2.Controls.Add(Me.rdoADPFiles)
        Me.GroupBox2.Controls.Add(Me.rdoPunchFiles)
        Me.GroupBox2.Controls.Add(Me.rdoDataBaseFiles)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Location = New System.Drawing.Point(20, 20)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(556, 245)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Backup Archives"
        '
        'btnBackupOK
        '
        Me.btnBackupOK.Location = New System.Drawing.Point(447, 189)
        Me.btnBackupOK.Name = "btnBackupOK"
        Me.btnBackupOK.Size = New System.Drawing.Size(76, 30)
        Me.btnBackupOK.TabIndex = 7
        Me.btnBackupOK.Text = "OK"
        Me.btnBackupOK.UseVisualStyleBackColor = True
        '
        'btnSelectDest
        '
        Me.btnSelectDest.Location = New System.Drawing.Point(347, 189)
        Me.btnSelectDest.Name = "btnSelectDest"
        Me.btnSelectDest.Size = New System.Drawing.Size(76, 30)
        Me.btnSelectDest.TabIndex = 6
        Me.btnSelectDest.Text = "Select Dest."
        Me.btnSelectDest.UseVisualStyleBackColor = True
        '
        'btnSelectFiles
        '
        Me.btnSelectFiles.Location = New System.Drawing.Point(247, 189)
        Me.btnSelectFiles.Name = "btnSelectFiles"
        Me.btnSelectFiles.Size = New System.Drawing.Size(76, 30)
        Me.btnSelectFiles.TabIndex = 5
        Me.btnSelectFiles.Text = "Select Files"
        Me.btnSelectFiles.UseVisualStyleBackColor = True
        '
        'rdoADPFiles
        '
        Me.rdoADPFiles.AutoSize = True
        Me.rdoADPFiles.Location = New System.Drawing.Point(40, 155)
        Me.rdoADPFiles.Name = "rdoADPFiles"
        Me.rdoADPFiles.Size = New System.Drawing.Size(170, 17)
        Me.rdoADPFiles.TabIndex = 4
        Me.rdoADPFiles.TabStop = True
        Me.rdoADPFiles.Text = "...\Archive\ToADP (ADP Files)"
        Me.rdoADPFiles.UseVisualStyleBackColor = True
        '
        'rdoPunchFiles
        '
        Me.rdoPunchFiles.AutoSize = True
        Me.rdoPunchFiles.Location = New System.Drawing.Point(40, 125)
        Me.rdoPunchFiles.Name = "rdoPunchFiles"
        Me.rdoPunchFiles.Size = New System.Drawing.Size(197, 17)
        Me.rdoPunchFiles.TabIndex = 3
        Me.rdoPunchFiles.TabStop = True
        Me.rdoPunchFiles.Text = "...\Archive\RawPunch (Punch Files)"
        Me.rdoPunchFiles.UseVisualStyleBackColor = True
        '
        'rdoDataBaseFiles
        '
        Me.rdoDataBaseFiles.AutoSize = True
        Me.rdoDataBaseFiles.Location = New System.Drawing.Point(40, 95)
        Me.rdoDataBaseFiles.Name = "rdoDataBaseFiles"
        Me.rdoDataBaseFiles.Size = New System.Drawing.Size(153, 17)
        Me.rdoDataBaseFiles.TabIndex = 2
        Me.rdoDataBaseFiles.TabStop = True
        Me.rdoDataBaseFiles.Text = "...\Archive\DB (Data base)"
        Me.rdoDataBaseFiles.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 55)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(322, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "All files will be COPIED to the destination (Use Purge to delete files)"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(238, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select Directory to be backed up and destination"
        '
        'ofdDestinationFiles
        '
        Me.ofdDestinationFiles.FileName = "OpenFileDialog1"
        '
        'BackupUtility
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(598, 560)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "BackupUtility"
        Me.Text = "ADP TCM Backup Utility"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblPurgeArchives1 As System.Windows.Forms.Label
    Friend WithEvents lblPurgeArchives As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnPurgeOK As System.Windows.Forms.Button
    Friend WithEvents dtpPurgeFiles As System.Windows.Forms.DateTimePicker
    Friend WithEvents ckbADP As System.Windows.Forms.CheckBox
    Friend WithEvents ckbPunch As System.Windows.Forms.CheckBox
    Friend WithEvents ckbDataBase As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rdoADPFiles As System.Windows.Forms.RadioButton
    Friend WithEvents rdoPunchFiles As System.Windows.Forms.RadioButton
    Friend WithEvents rdoDataBaseFiles As System.Windows.Forms.RadioButton
    Friend WithEvents btnBackupOK As System.Windows.Forms.Button
    Friend WithEvents btnSelectDest As System.Windows.Forms.Button
    Friend WithEvents btnSelectFiles As System.Windows.Forms.Button
    Friend WithEvents ofdDestinationFiles As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog

End Class
