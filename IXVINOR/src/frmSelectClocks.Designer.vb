<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectClocks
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
        Me.pnlClockList = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnSelectClocksCancel = New System.Windows.Forms.Button()
        Me.btnSelectClocksOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'pnlClockList
        '
        Me.pnlClockList.AutoScroll = True
        Me.pnlClockList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlClockList.Location = New System.Drawing.Point(20, 62)
        Me.pnlClockList.Name = "pnlClockList"
        Me.pnlClockList.Size = New System.Drawing.Size(290, 260)
        Me.pnlClockList.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(231, 26)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Select clocks for punches to be sent to ADP." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "If no clocks are selected, " & _
    "all clocks will be sent." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'btnSelectClocksCancel
        '
        Me.btnSelectClocksCancel.Location = New System.Drawing.Point(133, 397)
        Me.btnSelectClocksCancel.Name = "btnSelectClocksCancel"
        Me.btnSelectClocksCancel.Size = New System.Drawing.Size(76, 30)
        Me.btnSelectClocksCancel.TabIndex = 2
        Me.btnSelectClocksCancel.Text = "Cancel"
        Me.btnSelectClocksCancel.UseVisualStyleBackColor = True
        '
        'btnSelectClocksOK
        '
        Me.btnSelectClocksOK.Location = New System.Drawing.Point(243, 397)
        Me.btnSelectClocksOK.Name = "btnSelectClocksOK"
        Me.btnSelectClocksOK.Size = New System.Drawing.Size(76, 30)
        Me.btnSelectClocksOK.TabIndex = 3
        Me.btnSelectClocksOK.Text = "OK"
        Me.btnSelectClocksOK.UseVisualStyleBackColor = True
        '
        'frmSelectClocks
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(334, 452)
        Me.Controls.Add(Me.btnSelectClocksOK)
        Me.Controls.Add(Me.btnSelectClocksCancel)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pnlClockList)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelectClocks"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Clocks"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlClockList As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnSelectClocksCancel As System.Windows.Forms.Button
    Friend WithEvents btnSelectClocksOK As System.Windows.Forms.Button
End Class
