''' <summary>
''' Hosts a web browser whose document-completed handler takes no action.
''' </summary>
Public Class frmWebPage

    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

    End Sub
End Class
