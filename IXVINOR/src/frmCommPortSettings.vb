''' <summary>
''' Collects serial-port settings from groups of radio buttons and writes them into the shared
''' comConfig object, then passes the port name to setComReg. The OK handler builds
''' comConfig.settings in a fixed order (bit rate, then parity, then stop bits), joining the parts
''' with strComma. It stores the modem and auto-answer choices as strings. If a group has no
''' selection, it shows a message and returns before setComReg, so earlier fields may already be
''' changed. The modem init-string group is shown only while modem Yes is checked.
''' </summary>
Public Class frmCommPortSettings

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnComPortOK.Click
        Dim ex As Exception

        Try
            DialogResult = System.Windows.Forms.DialogResult.OK

            comConfig.name = lblComPort.Text
            ' This default init1 is always replaced by txtModemString.Text further down, even when
            ' the modem group is hidden.
            comConfig.init1 = "&F1&B1&k0"
            comConfig.initdone = "True"

            ' Bit rate must be first because the later steps append to settings. For example,
            ' 9600, None and 1 stop bit give str9600 & strComma & strN & strComma & str1.
            If rdoBitRate1200.Checked Then
                comConfig.settings = str1200
            ElseIf rdoBitRate2400.Checked Then
                comConfig.settings = str2400
            ElseIf rdoBitRate4800.Checked Then
                comConfig.settings = str4800
            ElseIf rdoBitRate9600.Checked Then
                comConfig.settings = str9600
            ElseIf rdoBitRate19200.Checked Then
                comConfig.settings = str19200
            ElseIf rdoBitRate38400.Checked Then
                comConfig.settings = str38400
            ElseIf rdoBitRate57600.Checked Then
                comConfig.settings = str57600
            ElseIf rdoBitRate115200.Checked Then
                comConfig.settings = str115200
            Else
                MessageBox.Show("Please select Bit rate.")
                ' Only the bit-rate branch refocuses the form before returning.
                Focus()
                Exit Sub
            End If

            If rdoParityEven.Checked Then
                comConfig.settings = comConfig.settings & strComma & strE
            ElseIf rdoParityNone.Checked Then
                comConfig.settings = comConfig.settings & strComma & strN
            ElseIf rdoParityOdd.Checked Then
                comConfig.settings = comConfig.settings & strComma & strO
            Else
                MessageBox.Show("Please select Parity.")
                Exit Sub
            End If

            If rdoStopBits1.Checked Then
                comConfig.settings = comConfig.settings & strComma & str1
            ElseIf rdoStopBits15.Checked Then
                comConfig.settings = comConfig.settings & strComma & str1andHalf
            ElseIf rdoStopBits2.Checked Then
                comConfig.settings = comConfig.settings & strComma & str2
            Else
                MessageBox.Show("Please select Number of Stop Bits.")
                Exit Sub
            End If

            If rdoModemNo.Checked Then
                ' Modem uses literal strings, while auto-answer uses the strFalse/strTrue values.
                comConfig.modem = "False"
            ElseIf rdoModemYes.Checked Then
                comConfig.modem = "True"
            Else
                MessageBox.Show("Please select Modem options.")
                Exit Sub
            End If

            If rdoAutoAnsNo.Checked Then
                comConfig.autoans = strFalse
            ElseIf rdoAutoAnsYes.Checked Then
                comConfig.autoans = strTrue
            Else
                MessageBox.Show("Please select Auto Answer options.")
                Exit Sub
            End If

            comConfig.init1 = txtModemString.Text

            ' Reached only after all five groups have a selection, so only a complete
            ' configuration is passed on.
            setComReg(comConfig.name)

            ' set focus back on the main window
            My.Forms.MainForm.Focus()
            Me.Close()

        Catch ex
            ' Any exception is logged at Critical level and the form stays open.
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub rdoBitRate4800_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoBitRate4800.CheckedChanged

    End Sub

    Private Sub grpComPortBitRate_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles grpComPortBitRate.Paint

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Closes without touching comConfig, so earlier settings are kept.
    ''' </summary>
    Private Sub btnComPortCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnComPortCancel.Click
        Me.Close()
    End Sub

    Private Sub frmCommPortSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Hides the init-string group at load unless modem Yes is already selected.
        If Not rdoModemYes.Checked Then
            grpModemString.Enabled = False
            grpModemString.Visible = False
        End If
    End Sub

    Private Sub rdoModemYes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoModemYes.CheckedChanged
        ' Also runs when modem Yes becomes unchecked because No was picked, which hides the group
        ' again.
        If rdoModemYes.Checked Then
            grpModemString.Enabled = True
            grpModemString.Visible = True
        Else
            grpModemString.Enabled = False
            grpModemString.Visible = False
        End If
    End Sub
End Class
