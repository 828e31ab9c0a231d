Option Compare Text

' The MainForm members that its other files call and none of them declares.
Public Delegate Sub CommProblemEventHandler(ByVal Reason As String)

Partial Public Class MainForm

End Class
