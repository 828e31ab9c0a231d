Option Compare Text
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutTCM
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
        Me.lnkTCMUserGuide = New System.Windows.Forms.LinkLabel()
        Me.btnTCMHelpAboutOK = New System.Windows.Forms.Button()
        Me.lblAboutTCM = New System.Windows.Forms.Label()
        Me.lblBuild = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lnkTCMUserGuide
        '
        Me.lnkTCMUserGuide.ActiveLinkColor = System.Drawing.Color.Black
        Me.lnkTCMUserGuide.AutoSize = True
        Me.lnkTCMUserGuide.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lnkTCMUserGuide.LinkColor = System.Drawing.Color.Black
        Me.lnkTCMUserGuide.Location = New System.Drawing.Point(88, 87)
        Me.lnkTCMUserGuide.Name = "lnkTCMUserGuide"
        Me.lnkTCMUserGuide.Size = New System.Drawing.Size(243, 16)
        Me.lnkTCMUserGuide.TabIndex = 1
        Me.lnkTCMUserGuide.TabStop = True
        Me.lnkTCMUserGuide.Text = "PRIRORIO Time Collection Manager User Guide"
        '
        'btnTCMHelpAboutOK
        '
        Me.btnTCMHelpAboutOK.Location = New System.Drawing.Point(172, 140)
        Me.btnTCMHelpAboutOK.Name = "btnTCMHelpAboutOK"
        Me.btnTCMHelpAboutOK.Size = New System.Drawing.Size(76, 30)
        Me.btnTCMHelpAboutOK.TabIndex = 2
        Me.btnTCMHelpAboutOK.Text = "OK"
        Me.btnTCMHelpAboutOK.UseVisualStyleBackColor = True
        '
        'lblAboutTCM
        '
        Me.lblAboutTCM.AutoSize = True
        Me.lblAboutTCM.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAboutTCM.Location = New System.Drawing.Point(24, 40)
        Me.lblAboutTCM.Name = "lblAboutTCM"
        Me.lblAboutTCM.Size = New System.Drawing.Size(378, 16)
        Me.lblAboutTCM.TabIndex = 0
        Me.lblAboutTCM.Text = "PRIRORIO Time Collection Manager - Version 1.99a - Date 10/21/2010" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'lblBuild
        '
        Me.lblBuild.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBuild.Location = New System.Drawing.Point(98, 61)
        Me.lblBuild.Name = "lblBuild"
        Me.lblBuild.Size = New System.Drawing.Size(218, 13)
        Me.lblBuild.TabIndex = 3
        Me.lblBuild.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'AboutTCM
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(414, 198)
        Me.Controls.Add(Me.lblBuild)
        Me.Controls.Add(Me.btnTCMHelpAboutOK)
        Me.Controls.Add(Me.lnkTCMUserGuide)
        Me.Controls.Add(Me.lblAboutTCM)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AboutTCM"
        Me.Padding = New System.Windows.Forms.Padding(9)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "TCM for PRIRORIO"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lnkTCMUserGuide As System.Windows.Forms.LinkLabel
    Friend WithEvents btnTCMHelpAboutOK As System.Windows.Forms.Button
    Friend WithEvents lblAboutTCM As System.Windows.Forms.Label
    Friend WithEvents lblBuild As System.Windows.Forms.Label
End Class
