' Stands in for Windows Notepad (notepad.exe), which this machine lacks: shows the text file named on
' its command line, read-only, in a window titled the way Notepad titles it. The notepad.exe script
' beside it starts it.
Imports System.IO
Imports System.Windows.Forms

Module Notepad
    Sub Main(ByVal args() As String)
        ' Notepad takes its whole command line as one file name; a missing file shows empty.
        Dim fileName As String = String.Join(" ", args)
        Dim text As String = If(File.Exists(fileName), File.ReadAllText(fileName), "")
        Dim window As New Form With {.Text = fileName & " - Notepad", .Size = New Drawing.Size(640, 480)}
        window.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
                                              .Dock = DockStyle.Fill, .Text = text})
        Application.Run(window)
    End Sub
End Module
