' Dialog form whose OK and Cancel handlers set DialogResult and close it, while a timer closes it
' without user input.
Option Compare Text

Public Class myscreen
    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    ''' <summary>
    ''' Closes without setting DialogResult, unlike the buttons, then disposes the form.
    ''' </summary>
    Private Sub mytimer_Tick(sender As System.Object, e As System.EventArgs) Handles mytimer.Tick
        Me.Close()
        Me.Dispose()
    End Sub

End Class
