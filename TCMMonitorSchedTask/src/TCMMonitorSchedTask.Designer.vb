<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TCMMonitorSchedTask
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TCMMonitorSchedTask))
        Me.CheckComErrStatus = New System.Windows.Forms.Timer(Me.components)
        Me.SchedCommErrNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuCommProblem = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CommProbMenuItemViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.CommProbMenuItemOpenTCM = New System.Windows.Forms.ToolStripMenuItem()
        Me.ComErrBlinkTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ClearErrorToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuCommProblem.SuspendLayout()
        Me.SuspendLayout()
        '
        'CheckComErrStatus
        '
        Me.CheckComErrStatus.Enabled = True
        Me.CheckComErrStatus.Interval = 5000
        '
        'SchedCommErrNotifyIcon
        '
        Me.SchedCommErrNotifyIcon.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Warning
        Me.SchedCommErrNotifyIcon.BalloonTipText = "ADP Scheduled Timeclock Collection Error Detected"
        Me.SchedCommErrNotifyIcon.BalloonTipTitle = "Warning"
        Me.SchedCommErrNotifyIcon.ContextMenuStrip = Me.ContextMenuCommProblem
        Me.SchedCommErrNotifyIcon.Icon = CType(resources.GetObject("SchedCommErrNotifyIcon.Icon"), System.Drawing.Icon)
        Me.SchedCommErrNotifyIcon.Text = "ADP Scheduled Timeclock Collection Error Detected"
        '
        'ContextMenuCommProblem
        '
        Me.ContextMenuCommProblem.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CommProbMenuItemViewLog, Me.CommProbMenuItemOpenTCM, Me.ClearErrorToolStripMenuItem})
        Me.ContextMenuCommProblem.Name = "ContextMenuCommProblem"
        Me.ContextMenuCommProblem.Size = New System.Drawing.Size(267, 92)
        '
        'CommProbMenuItemViewLog
        '
        Me.CommProbMenuItemViewLog.Name = "CommProbMenuItemViewLog"
        Me.CommProbMenuItemViewLog.Size = New System.Drawing.Size(266, 22)
        Me.CommProbMenuItemViewLog.Text = "View Error Log"
        '
        'CommProbMenuItemOpenTCM
        '
        Me.CommProbMenuItemOpenTCM.Name = "CommProbMenuItemOpenTCM"
        Me.CommProbMenuItemOpenTCM.Size = New System.Drawing.Size(266, 22)
        Me.CommProbMenuItemOpenTCM.Text = "Open ADP Time Collection Manager"
        '
        'ComErrBlinkTimer
        '
        Me.ComErrBlinkTimer.Interval = 500
        '
        'ClearErrorToolStripMenuItem
        '
        Me.ClearErrorToolStripMenuItem.Name = "ClearErrorToolStripMenuItem"
        Me.ClearErrorToolStripMenuItem.Size = New System.Drawing.Size(266, 22)
        Me.ClearErrorToolStripMenuItem.Text = "Clear Error"
        '
        'TCMMonitorSchedTask
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Enabled = False
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(-500, -500)
        Me.Name = "TCMMonitorSchedTask"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "TCMMonitorSchedTask"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ContextMenuCommProblem.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CheckComErrStatus As System.Windows.Forms.Timer
    Friend WithEvents SchedCommErrNotifyIcon As NotifyIcon
    Friend WithEvents ComErrBlinkTimer As Timer
    Friend WithEvents ContextMenuCommProblem As ContextMenuStrip
    Friend WithEvents CommProbMenuItemViewLog As ToolStripMenuItem
    Friend WithEvents CommProbMenuItemOpenTCM As ToolStripMenuItem
    Friend WithEvents ClearErrorToolStripMenuItem As ToolStripMenuItem

End Class
