''' <summary>
''' Collects the names of ticked clock checkboxes into General.selectedClocks, then closes and calls
''' MainForm.finishPRIRORIOSend; Cancel closes without touching the selection.
''' </summary>
Public Class frmSelectClocks

    Public Sub clockCheckBox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
  
  
    Private Sub btnSelectClocksOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectClocksOK.Click
        Dim clockCheck As CheckBox

        If General.selectedClocks Is Nothing Then
            General.selectedClocks = New List(Of String)
        End If

        General.selectedClocks.Clear()
        ' Each panel control is cast to CheckBox, so a non-checkbox control there would throw.
        For Each clockCheck In pnlClockList.Controls
            If clockCheck.Checked Then
                General.selectedClocks.Add(clockCheck.Name)
            End If
        Next

        ' No ticked clocks leaves selectedClocks as Nothing, not an empty list.
        If General.selectedClocks.Count = 0 Then
            General.selectedClocks = Nothing
        End If

        Me.Close()
        MainForm.finishPRIRORIOSend()

    End Sub

    Private Sub btnSelectClocksCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectClocksCancel.Click
        Me.Close()

    End Sub

End Class
