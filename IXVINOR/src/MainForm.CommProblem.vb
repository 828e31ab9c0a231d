' Shows a balloon notification and starts a timer when a CommProblem event is raised, and passes
' menu clicks to doMenuItem through shared fields.
Option Compare Text

Imports System.Threading
Imports Microsoft.Win32

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Public WithEvents NotifyIconCommProblem As System.Windows.Forms.NotifyIcon

#Region "Published Events"

    Protected Sub MainForm_CommProblem(ByVal Reason As String) Handles Me.CommProblem
        NotifyIconCommProblem.Visible = True
        NotifyIconCommProblem.ShowBalloonTip(3000)
        NotifyIconTimer.Enabled = True
    End Sub
#End Region

    Private Sub menuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim tmpStringArray As String() = Split(sender.ToString, ":")

            ' Keeps the text after the first colon minus its first character, so "Item: Open"
            ' gives "Open"; a caption without a colon throws, and the error is logged below.
            menuText = tmpStringArray(1).Substring(1, tmpStringArray(1).Length - 1)

            mySender = New Object
            myEvent = New System.EventArgs
            ' The sender and event are set only while doMenuItem runs, then cleared.
            mySender = sender
            myEvent = e
            doMenuItem()
            mySender = Nothing
            myEvent = Nothing
        Catch ex As Exception
            debugWTL(DebugLevels.Critical, ex.ToString)
        End Try
    End Sub

End Class
