<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCommPortSettings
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
        Me.btnComPortOK = New System.Windows.Forms.Button()
        Me.pnlComPort = New System.Windows.Forms.Panel()
        Me.lblComPort = New System.Windows.Forms.Label()
        Me.rdoBitRate1200 = New System.Windows.Forms.RadioButton()
        Me.rdoBitRate9600 = New System.Windows.Forms.RadioButton()
        Me.rdoBitRate38400 = New System.Windows.Forms.RadioButton()
        Me.rdoBitRate2400 = New System.Windows.Forms.RadioButton()
        Me.rdoBitRate14400 = New System.Windows.Forms.RadioButton()
        Me.rdoBitRate57600 = New System.Windows.Forms.RadioButton()
        Me.rdoBitRate4800 = New System.Windows.Forms.RadioButton()
        Me.rdoBitRate19200 = New System.Windows.Forms.RadioButton()
        Me.rdoBitRate115200 = New System.Windows.Forms.RadioButton()
        Me.grpComPortBitRate = New System.Windows.Forms.GroupBox()
        Me.grpComPortParity = New System.Windows.Forms.GroupBox()
        Me.rdoParityEven = New System.Windows.Forms.RadioButton()
        Me.rdoParityOdd = New System.Windows.Forms.RadioButton()
        Me.rdoParityNone = New System.Windows.Forms.RadioButton()
        Me.grpComPortStop = New System.Windows.Forms.GroupBox()
        Me.rdoStopBits2 = New System.Windows.Forms.RadioButton()
        Me.rdoStopBits15 = New System.Windows.Forms.RadioButton()
        Me.rdoStopBits1 = New System.Windows.Forms.RadioButton()
        Me.grpComPortModem = New System.Windows.Forms.GroupBox()
        Me.rdoModemNo = New System.Windows.Forms.RadioButton()
        Me.rdoModemYes = New System.Windows.Forms.RadioButton()
        Me.grpComPortAutoAns = New System.Windows.Forms.GroupBox()
        Me.rdoAutoAnsNo = New System.Windows.Forms.RadioButton()
        Me.rdoAutoAnsYes = New System.Windows.Forms.RadioButton()
        Me.btnComPortCancel = New System.Windows.Forms.Button()
        Me.grpModemString = New System.Windows.Forms.GroupBox()
        Me.txtModemString = New System.Windows.Forms.TextBox()
        Me.lblModemString = New System.Windows.Forms.Label()
        Me.pnlComPort.SuspendLayout()
        Me.grpComPortBitRate.SuspendLayout()
        Me.grpComPortParity.SuspendLayout()
        Me.grpComPortStop.SuspendLayout()
        Me.grpComPortModem.SuspendLayout()
        Me.grpComPortAutoAns.SuspendLayout()
        Me.grpModemString.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnComPortOK
        '
        Me.btnComPortOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnComPortOK.Location = New System.Drawing.Point(334, 379)
        Me.btnComPortOK.Name = "btnComPortOK"
        Me.btnComPortOK.Size = New System.Drawing.Size(76, 30)
        Me.btnComPortOK.TabIndex = 0
        Me.btnComPortOK.Text = "OK"
        '
        'pnlComPort
        '
        Me.pnlComPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlComPort.Controls.Add(Me.lblComPort)
        Me.pnlComPort.Location = New System.Drawing.Point(20, 20)
        Me.pnlComPort.Name = "pnlComPort"
        Me.pnlComPort.Size = New System.Drawing.Size(105, 66)
        Me.pnlComPort.TabIndex = 1
        '
        'lblComPort
        '
        Me.lblComPort.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblComPort.Location = New System.Drawing.Point(1, 19)
        Me.lblComPort.Name = "lblComPort"
        Me.lblComPort.Size = New System.Drawing.Size(99, 25)
        Me.lblComPort.TabIndex = 0
        Me.lblComPort.Text = "COM"
        '
        'rdoBitRate1200
        '
        Me.rdoBitRate1200.AutoSize = True
        Me.rdoBitRate1200.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate1200.Location = New System.Drawing.Point(10, 17)
        Me.rdoBitRate1200.Name = "rdoBitRate1200"
        Me.rdoBitRate1200.Size = New System.Drawing.Size(49, 17)
        Me.rdoBitRate1200.TabIndex = 0
        Me.rdoBitRate1200.TabStop = True
        Me.rdoBitRate1200.Text = "1200"
        Me.rdoBitRate1200.UseVisualStyleBackColor = True
        '
        'rdoBitRate9600
        '
        Me.rdoBitRate9600.AutoSize = True
        Me.rdoBitRate9600.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate9600.Location = New System.Drawing.Point(10, 44)
        Me.rdoBitRate9600.Name = "rdoBitRate9600"
        Me.rdoBitRate9600.Size = New System.Drawing.Size(49, 17)
        Me.rdoBitRate9600.TabIndex = 1
        Me.rdoBitRate9600.TabStop = True
        Me.rdoBitRate9600.Text = "9600"
        Me.rdoBitRate9600.UseVisualStyleBackColor = True
        '
        'rdoBitRate38400
        '
        Me.rdoBitRate38400.AutoSize = True
        Me.rdoBitRate38400.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate38400.Location = New System.Drawing.Point(10, 71)
        Me.rdoBitRate38400.Name = "rdoBitRate38400"
        Me.rdoBitRate38400.Size = New System.Drawing.Size(55, 17)
        Me.rdoBitRate38400.TabIndex = 2
        Me.rdoBitRate38400.TabStop = True
        Me.rdoBitRate38400.Text = "38400"
        Me.rdoBitRate38400.UseVisualStyleBackColor = True
        '
        'rdoBitRate2400
        '
        Me.rdoBitRate2400.AutoSize = True
        Me.rdoBitRate2400.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate2400.Location = New System.Drawing.Point(80, 17)
        Me.rdoBitRate2400.Name = "rdoBitRate2400"
        Me.rdoBitRate2400.Size = New System.Drawing.Size(49, 17)
        Me.rdoBitRate2400.TabIndex = 3
        Me.rdoBitRate2400.TabStop = True
        Me.rdoBitRate2400.Text = "2400"
        Me.rdoBitRate2400.UseVisualStyleBackColor = True
        '
        'rdoBitRate14400
        '
        Me.rdoBitRate14400.AutoSize = True
        Me.rdoBitRate14400.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate14400.Location = New System.Drawing.Point(80, 44)
        Me.rdoBitRate14400.Name = "rdoBitRate14400"
        Me.rdoBitRate14400.Size = New System.Drawing.Size(55, 17)
        Me.rdoBitRate14400.TabIndex = 4
        Me.rdoBitRate14400.TabStop = True
        Me.rdoBitRate14400.Text = "14400"
        Me.rdoBitRate14400.UseVisualStyleBackColor = True
        '
        'rdoBitRate57600
        '
        Me.rdoBitRate57600.AutoSize = True
        Me.rdoBitRate57600.Checked = True
        Me.rdoBitRate57600.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate57600.Location = New System.Drawing.Point(80, 71)
        Me.rdoBitRate57600.Name = "rdoBitRate57600"
        Me.rdoBitRate57600.Size = New System.Drawing.Size(55, 17)
        Me.rdoBitRate57600.TabIndex = 5
        Me.rdoBitRate57600.TabStop = True
        Me.rdoBitRate57600.Text = "57600"
        Me.rdoBitRate57600.UseVisualStyleBackColor = True
        '
        'rdoBitRate4800
        '
        Me.rdoBitRate4800.AutoSize = True
        Me.rdoBitRate4800.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate4800.Location = New System.Drawing.Point(150, 17)
        Me.rdoBitRate4800.Name = "rdoBitRate4800"
        Me.rdoBitRate4800.Size = New System.Drawing.Size(49, 17)
        Me.rdoBitRate4800.TabIndex = 6
        Me.rdoBitRate4800.TabStop = True
        Me.rdoBitRate4800.Text = "4800"
        Me.rdoBitRate4800.UseVisualStyleBackColor = True
        '
        'rdoBitRate19200
        '
        Me.rdoBitRate19200.AutoSize = True
        Me.rdoBitRate19200.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate19200.Location = New System.Drawing.Point(150, 44)
        Me.rdoBitRate19200.Name = "rdoBitRate19200"
        Me.rdoBitRate19200.Size = New System.Drawing.Size(55, 17)
        Me.rdoBitRate19200.TabIndex = 7
        Me.rdoBitRate19200.TabStop = True
        Me.rdoBitRate19200.Text = "19200"
        Me.rdoBitRate19200.UseVisualStyleBackColor = True
        '
        'rdoBitRate115200
        '
        Me.rdoBitRate115200.AutoSize = True
        Me.rdoBitRate115200.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdoBitRate115200.Location = New System.Drawing.Point(150, 71)
        Me.rdoBitRate115200.Name = "rdoBitRate115200"
        Me.rdoBitRate115200.Size = New System.Drawing.Size(61, 17)
        Me.rdoBitRate115200.TabIndex = 8
        Me.rdoBitRate115200.TabStop = True
        Me.rdoBitRate115200.Text = "115200"
        Me.rdoBitRate115200.UseVisualStyleBackColor = True
        '
        'grpComPortBitRate
        '
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate115200)
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate2400)
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate19200)
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate1200)
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate4800)
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate9600)
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate57600)
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate38400)
        Me.grpComPortBitRate.Controls.Add(Me.rdoBitRate14400)
        Me.grpComPortBitRate.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpComPortBitRate.Location = New System.Drawing.Point(190, 15)
        Me.grpComPortBitRate.Name = "grpComPortBitRate"
        Me.grpComPortBitRate.Size = New System.Drawing.Size(220, 100)
        Me.grpComPortBitRate.TabIndex = 3
        Me.grpComPortBitRate.TabStop = False
        Me.grpComPortBitRate.Text = "Bit Rate"
        '
        'grpComPortParity
        '
        Me.grpComPortParity.Controls.Add(Me.rdoParityEven)
        Me.grpComPortParity.Controls.Add(Me.rdoParityOdd)
        Me.grpComPortParity.Controls.Add(Me.rdoParityNone)
        Me.grpComPortParity.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpComPortParity.Location = New System.Drawing.Point(76, 135)
        Me.grpComPortParity.Name = "grpComPortParity"
        Me.grpComPortParity.Size = New System.Drawing.Size(120, 55)
        Me.grpComPortParity.TabIndex = 4
        Me.grpComPortParity.TabStop = False
        Me.grpComPortParity.Text = "Parity"
        '
        'rdoParityEven
        '
        Me.rdoParityEven.CheckAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.rdoParityEven.Location = New System.Drawing.Point(80, 15)
        Me.rdoParityEven.Name = "rdoParityEven"
        Me.rdoParityEven.Size = New System.Drawing.Size(40, 30)
        Me.rdoParityEven.TabIndex = 2
        Me.rdoParityEven.TabStop = True
        Me.rdoParityEven.Text = "Even"
        Me.rdoParityEven.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rdoParityEven.UseVisualStyleBackColor = True
        '
        'rdoParityOdd
        '
        Me.rdoParityOdd.CheckAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.rdoParityOdd.Checked = True
        Me.rdoParityOdd.Location = New System.Drawing.Point(40, 15)
        Me.rdoParityOdd.Name = "rdoParityOdd"
        Me.rdoParityOdd.Size = New System.Drawing.Size(40, 30)
        Me.rdoParityOdd.TabIndex = 1
        Me.rdoParityOdd.TabStop = True
        Me.rdoParityOdd.Text = "Odd"
        Me.rdoParityOdd.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rdoParityOdd.UseVisualStyleBackColor = True
        '
        'rdoParityNone
        '
        Me.rdoParityNone.CheckAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.rdoParityNone.Location = New System.Drawing.Point(0, 15)
        Me.rdoParityNone.Name = "rdoParityNone"
        Me.rdoParityNone.Size = New System.Drawing.Size(40, 30)
        Me.rdoParityNone.TabIndex = 0
        Me.rdoParityNone.TabStop = True
        Me.rdoParityNone.Text = "None"
        Me.rdoParityNone.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rdoParityNone.UseVisualStyleBackColor = True
        '
        'grpComPortStop
        '
        Me.grpComPortStop.Controls.Add(Me.rdoStopBits2)
        Me.grpComPortStop.Controls.Add(Me.rdoStopBits15)
        Me.grpComPortStop.Controls.Add(Me.rdoStopBits1)
        Me.grpComPortStop.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpComPortStop.Location = New System.Drawing.Point(244, 135)
        Me.grpComPortStop.Name = "grpComPortStop"
        Me.grpComPortStop.Size = New System.Drawing.Size(120, 55)
        Me.grpComPortStop.TabIndex = 6
        Me.grpComPortStop.TabStop = False
        Me.grpComPortStop.Text = "Stop Bits"
        '
        'rdoStopBits2
        '
        Me.rdoStopBits2.CheckAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.rdoStopBits2.Checked = True
        Me.rdoStopBits2.Location = New System.Drawing.Point(80, 15)
        Me.rdoStopBits2.Name = "rdoStopBits2"
        Me.rdoStopBits2.Size = New System.Drawing.Size(40, 30)
        Me.rdoStopBits2.TabIndex = 2
        Me.rdoStopBits2.TabStop = True
        Me.rdoStopBits2.Text = "2"
        Me.rdoStopBits2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rdoStopBits2.UseVisualStyleBackColor = True
        '
        'rdoStopBits15
        '
        Me.rdoStopBits15.CheckAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.rdoStopBits15.Location = New System.Drawing.Point(40, 15)
        Me.rdoStopBits15.Name = "rdoStopBits15"
        Me.rdoStopBits15.Size = New System.Drawing.Size(40, 30)
        Me.rdoStopBits15.TabIndex = 1
        Me.rdoStopBits15.TabStop = True
        Me.rdoStopBits15.Text = "1.5"
        Me.rdoStopBits15.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rdoStopBits15.UseVisualStyleBackColor = True
        '
        'rdoStopBits1
        '
        Me.rdoStopBits1.CheckAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.rdoStopBits1.Location = New System.Drawing.Point(0, 15)
        Me.rdoStopBits1.Name = "rdoStopBits1"
        Me.rdoStopBits1.Size = New System.Drawing.Size(40, 30)
        Me.rdoStopBits1.TabIndex = 0
        Me.rdoStopBits1.TabStop = True
        Me.rdoStopBits1.Text = "1"
        Me.rdoStopBits1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.rdoStopBits1.UseVisualStyleBackColor = True
        '
        'grpComPortModem
        '
        Me.grpComPortModem.Controls.Add(Me.rdoModemNo)
        Me.grpComPortModem.Controls.Add(Me.rdoModemYes)
        Me.grpComPortModem.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpComPortModem.Location = New System.Drawing.Point(76, 210)
        Me.grpComPortModem.Name = "grpComPortModem"
        Me.grpComPortModem.Size = New System.Drawing.Size(125, 38)
        Me.grpComPortModem.TabIndex = 7
        Me.grpComPortModem.TabStop = False
        Me.grpComPortModem.Text = "Modem"
        '
        'rdoModemNo
        '
        Me.rdoModemNo.AutoSize = True
        Me.rdoModemNo.Checked = True
        Me.rdoModemNo.Location = New System.Drawing.Point(75, 15)
        Me.rdoModemNo.Name = "rdoModemNo"
        Me.rdoModemNo.Size = New System.Drawing.Size(39, 17)
        Me.rdoModemNo.TabIndex = 1
        Me.rdoModemNo.TabStop = True
        Me.rdoModemNo.Text = "No"
        Me.rdoModemNo.UseVisualStyleBackColor = True
        '
        'rdoModemYes
        '
        Me.rdoModemYes.AutoSize = True
        Me.rdoModemYes.Location = New System.Drawing.Point(11, 15)
        Me.rdoModemYes.Name = "rdoModemYes"
        Me.rdoModemYes.Size = New System.Drawing.Size(45, 17)
        Me.rdoModemYes.TabIndex = 0
        Me.rdoModemYes.TabStop = True
        Me.rdoModemYes.Text = "Yes"
        Me.rdoModemYes.UseVisualStyleBackColor = True
        '
        'grpComPortAutoAns
        '
        Me.grpComPortAutoAns.Controls.Add(Me.rdoAutoAnsNo)
        Me.grpComPortAutoAns.Controls.Add(Me.rdoAutoAnsYes)
        Me.grpComPortAutoAns.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpComPortAutoAns.Location = New System.Drawing.Point(244, 210)
        Me.grpComPortAutoAns.Name = "grpComPortAutoAns"
        Me.grpComPortAutoAns.Size = New System.Drawing.Size(125, 38)
        Me.grpComPortAutoAns.TabIndex = 8
        Me.grpComPortAutoAns.TabStop = False
        Me.grpComPortAutoAns.Text = "AutoAns"
        '
        'rdoAutoAnsNo
        '
        Me.rdoAutoAnsNo.AutoSize = True
        Me.rdoAutoAnsNo.Checked = True
        Me.rdoAutoAnsNo.Location = New System.Drawing.Point(75, 15)
        Me.rdoAutoAnsNo.Name = "rdoAutoAnsNo"
        Me.rdoAutoAnsNo.Size = New System.Drawing.Size(39, 17)
        Me.rdoAutoAnsNo.TabIndex = 1
        Me.rdoAutoAnsNo.TabStop = True
        Me.rdoAutoAnsNo.Text = "No"
        Me.rdoAutoAnsNo.UseVisualStyleBackColor = True
        '
        'rdoAutoAnsYes
        '
        Me.rdoAutoAnsYes.AutoSize = True
        Me.rdoAutoAnsYes.Location = New System.Drawing.Point(10, 15)
        Me.rdoAutoAnsYes.Name = "rdoAutoAnsYes"
        Me.rdoAutoAnsYes.Size = New System.Drawing.Size(45, 17)
        Me.rdoAutoAnsYes.TabIndex = 0
        Me.rdoAutoAnsYes.TabStop = True
        Me.rdoAutoAnsYes.Text = "Yes"
        Me.rdoAutoAnsYes.UseVisualStyleBackColor = True
        '
        'btnComPortCancel
        '
        Me.btnComPortCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnComPortCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnComPortCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnComPortCancel.Location = New System.Drawing.Point(243, 379)
        Me.btnComPortCancel.Name = "btnComPortCancel"
        Me.btnComPortCancel.Size = New System.Drawing.Size(76, 30)
        Me.btnComPortCancel.TabIndex = 9
        Me.btnComPortCancel.Text = "Cancel"
        Me.btnComPortCancel.UseVisualStyleBackColor = False
        '
        'grpModemString
        '
        Me.grpModemString.Controls.Add(Me.txtModemString)
        Me.grpModemString.Controls.Add(Me.lblModemString)
        Me.grpModemString.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpModemString.Location = New System.Drawing.Point(20, 273)
        Me.grpModemString.Name = "grpModemString"
        Me.grpModemString.Size = New System.Drawing.Size(390, 81)
        Me.grpModemString.TabIndex = 10
        Me.grpModemString.TabStop = False
        Me.grpModemString.Text = "Modem Initialization String"
        '
        'txtModemString
        '
        Me.txtModemString.Location = New System.Drawing.Point(23, 44)
        Me.txtModemString.Name = "txtModemString"
        Me.txtModemString.Size = New System.Drawing.Size(346, 21)
        Me.txtModemString.TabIndex = 1
        Me.txtModemString.Text = "&F1&B1&K0"
        '
        'lblModemString
        '
        Me.lblModemString.AutoSize = True
        Me.lblModemString.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.lblModemString.Location = New System.Drawing.Point(23, 19)
        Me.lblModemString.Name = "lblModemString"
        Me.lblModemString.Size = New System.Drawing.Size(113, 13)
        Me.lblModemString.TabIndex = 0
        Me.lblModemString.Text = "String Without 'AT'"
        '
        'frmCommPortSettings
        '
        Me.AcceptButton = Me.btnComPortOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(434, 434)
        Me.Controls.Add(Me.grpModemString)
        Me.Controls.Add(Me.btnComPortCancel)
        Me.Controls.Add(Me.btnComPortOK)
        Me.Controls.Add(Me.grpComPortAutoAns)
        Me.Controls.Add(Me.grpComPortModem)
        Me.Controls.Add(Me.grpComPortStop)
        Me.Controls.Add(Me.grpComPortParity)
        Me.Controls.Add(Me.grpComPortBitRate)
        Me.Controls.Add(Me.pnlComPort)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCommPortSettings"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Com Port Settings"
        Me.pnlComPort.ResumeLayout(False)
        Me.grpComPortBitRate.ResumeLayout(False)
        Me.grpComPortBitRate.PerformLayout()
        Me.grpComPortParity.ResumeLayout(False)
        Me.grpComPortStop.ResumeLayout(False)
        Me.grpComPortModem.ResumeLayout(False)
        Me.grpComPortModem.PerformLayout()
        Me.grpComPortAutoAns.ResumeLayout(False)
        Me.grpComPortAutoAns.PerformLayout()
        Me.grpModemString.ResumeLayout(False)
        Me.grpModemString.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnComPortOK As System.Windows.Forms.Button
    Friend WithEvents pnlComPort As System.Windows.Forms.Panel
    Friend WithEvents lblComPort As System.Windows.Forms.Label
    Friend WithEvents rdoBitRate57600 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBitRate14400 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBitRate2400 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBitRate38400 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBitRate9600 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBitRate1200 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBitRate4800 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBitRate19200 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoBitRate115200 As System.Windows.Forms.RadioButton
    Friend WithEvents grpComPortBitRate As System.Windows.Forms.GroupBox
    Friend WithEvents grpComPortParity As System.Windows.Forms.GroupBox
    Friend WithEvents rdoParityNone As System.Windows.Forms.RadioButton
    Friend WithEvents rdoParityEven As System.Windows.Forms.RadioButton
    Friend WithEvents rdoParityOdd As System.Windows.Forms.RadioButton
    Friend WithEvents grpComPortStop As System.Windows.Forms.GroupBox
    Friend WithEvents grpComPortModem As System.Windows.Forms.GroupBox
    Friend WithEvents grpComPortAutoAns As System.Windows.Forms.GroupBox
    Friend WithEvents rdoModemNo As System.Windows.Forms.RadioButton
    Friend WithEvents rdoModemYes As System.Windows.Forms.RadioButton
    Friend WithEvents rdoAutoAnsNo As System.Windows.Forms.RadioButton
    Friend WithEvents rdoAutoAnsYes As System.Windows.Forms.RadioButton
    Friend WithEvents rdoStopBits15 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoStopBits1 As System.Windows.Forms.RadioButton
    Friend WithEvents rdoStopBits2 As System.Windows.Forms.RadioButton
    Friend WithEvents btnComPortCancel As System.Windows.Forms.Button
    Friend WithEvents grpModemString As System.Windows.Forms.GroupBox
    Friend WithEvents lblModemString As System.Windows.Forms.Label
    Friend WithEvents txtModemString As System.Windows.Forms.TextBox
End Class
