' Drives the backup form end to end inside a throwaway folder tree. Each test writes files into
' the form's three archive folders, sets controls and clicks buttons. WhenDialogOpens arms a
' one-shot timer that finds the next modal dialog, records its caption and visible buttons in
' seen, and answers it. A click blocks until its dialog closes, so the timer must be armed before
' the click, and a dialog opened from inside an answer needs its own timer armed inside that
' answer.
Imports System.IO

''' <summary>
''' Drives the BackupUtility form through its own buttons. Its dialogs are modal, so a timer on the
''' test's thread, which runs inside the dialog's message loop, answers each one as a user would.
''' </summary>
Public Class BackupUtilityTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID for each instance gives every test its own temporary tree, because xUnit builds a
    ''' new instance for each test; Dispose deletes the tree.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "BackupUtilityTests_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Global. is needed because the namespace and the form class share the name BackupUtility.
    ''' </summary>
    Private ReadOnly form As New Global.BackupUtility.BackupUtility()
    Private ReadOnly timers As New List(Of Timer)
    Private ReadOnly seen As New List(Of String)

    Public Sub New()
        form.AppPath = Path.Combine(root, "app")
        For Each folder In {form.dbPath, form.punchPath, form.adpPath}
            Directory.CreateDirectory(form.AppPath & folder)
        Next
        ' PerformClick does nothing on a button that cannot be selected, which includes a button
        ' on a form that is not shown.
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timers.ForEach(Sub(t) t.Dispose())
        form.Dispose()
        Directory.Delete(root, True)
    End Sub

    ' Puts a file in one of the form's archive folders (paths with backslashes, as the form builds them).
    Private Function Archive(folder As String, file As String, Optional written As Date = Nothing) As String
        Dim p = form.AppPath & folder & file
        IO.File.WriteAllText(p, file)
        ' Nothing for a Date is its zero value, so the write time is changed only when the test
        ' passes one.
        If written <> Nothing Then IO.File.SetLastWriteTime(p, written)
        Return p
    End Function

    Private Function Ctl(Of T As Control)(name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ' Answers the next modal dialog: records its caption and buttons, then acts on it.
    Private Sub WhenDialogOpens(answer As Action(Of Form))
        ' Ticks are handled on the test thread and still run while a modal dialog's loop pumps
        ' messages, which is what lets the handler answer the dialog.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(o) o.Modal)
                               If dlg Is Nothing Then Return
                               ' Stopped before answering, so each call handles exactly one
                               ' dialog; until a modal form appears, the handler just waits for
                               ' the next tick, 100 ms later.
                               t.Stop()
                               ' Each entry reads caption:buttons; for example, a message box with
                               ' no caption and one OK button gives ":OK".
                               seen.Add(dlg.Text & ":" & String.Join("/", dlg.Controls.OfType(Of Button)().Where(Function(b) b.Visible).Select(Function(b) b.Text)))
                               answer(dlg)
                           End Sub
        timers.Add(t)
        t.Start()
    End Sub

    Private Shared Sub Press(dlg As Form, text As String)
        dlg.Controls.OfType(Of Button)().First(Function(b) b.Text = text).PerformClick()
    End Sub

    ' Types into the file dialog's "File name" box and presses its Open or Save button.
    Private Shared Sub Choose(dlg As Form, fileName As String, button As String)
        ' The editable File name box is the combo box whose style is DropDown; several names go in
        ' as one quoted, space-separated string.
        dlg.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
        Press(dlg, button)
    End Sub

    Private Sub Click(button As String, Optional answer As Action(Of Form) = Nothing)
        ' Armed before the click, because PerformClick does not return until the dialog it opens
        ' is closed.
        If answer IsNot Nothing Then WhenDialogOpens(answer)
        Ctl(Of Button)(button).PerformClick()
    End Sub

    <Fact>
    Public Sub Backup_MovesChosenArchiveFilesToChosenFolder()
        Dim a = Archive(form.dbPath, "a.db3"), b = Archive(form.dbPath, "b.db3"), c = Archive(form.dbPath, "c.db3")
        Dim dest = Directory.CreateDirectory(Path.Combine(root, "dest")).FullName

        Ctl(Of RadioButton)("rdoDataBaseFiles").Checked = True
        Click("btnSelectFiles", Sub(d) Choose(d, """a.db3"" ""b.db3""", "Open"))
        ' OK before a destination is chosen asks for one and moves nothing.
        Click("btnBackupOK", Sub(d) Press(d, "OK"))
        Assert.True(IO.File.Exists(a))
        Click("btnSelectDest", Sub(d) Choose(d, Path.Combine(dest, "a.db3"), "Save"))
        ' The Save dialog is given a file path, but the form keeps only that file's folder with a
        ' trailing backslash.
        Assert.Equal(dest & "\", form.filesDest)
        Click("btnBackupOK")

        Assert.Equal({"Select Files:Cancel/Open", ":OK", "Select Destination:Cancel/Save"}, seen)
        Assert.Equal({"a.db3", "b.db3"}, Directory.GetFiles(dest).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.False(IO.File.Exists(a) OrElse IO.File.Exists(b))
        Assert.True(IO.File.Exists(c))
    End Sub

    <Fact>
    Public Sub Backup_NothingChosen_ChangesNothing()
        Dim a = Archive(form.punchPath, "a.dat")
        Ctl(Of RadioButton)("rdoPunchFiles").Checked = True
        Click("btnSelectFiles", Sub(d) Press(d, "Cancel"))
        Assert.Null(form.filesToMove)
        ' With no files chosen, this button shows a message box instead of a Save dialog, as the
        ' recorded sequence shows, and filesDest stays empty.
        Click("btnSelectDest", Sub(d) Press(d, "OK"))
        Assert.Equal("", form.filesDest)
        Click("btnBackupOK", Sub(d) Press(d, "OK"))

        Assert.Equal({"Select Files:Cancel/Open", ":OK", ":OK"}, seen)
        Assert.True(IO.File.Exists(a))
    End Sub

    <Fact>
    Public Sub Purge_Yes_DeletesOlderFilesOfCheckedArchivesOnly()
        ' Files are dated five days on either side of a cutoff ten days back, so only the old ones
        ' fall before it.
        Dim cutoff = Date.Now.AddDays(-10)
        Dim oldDb = Archive(form.dbPath, "old.db3", cutoff.AddDays(-5)), newDb = Archive(form.dbPath, "new.db3", cutoff.AddDays(5))
        Dim oldPunch = Archive(form.punchPath, "old.dat", cutoff.AddDays(-5))
        Dim oldAdp = Archive(form.adpPath, "old.adp", cutoff.AddDays(-5))

        Ctl(Of CheckBox)("ckbDataBase").Checked = True
        Ctl(Of CheckBox)("ckbPunch").Checked = True
        Ctl(Of DateTimePicker)("dtpPurgeFiles").Value = cutoff
        Click("btnPurgeOK", Sub(d) Press(d, "Yes"))

        Assert.Equal({"Purge:Yes/No"}, seen)
        Assert.False(IO.File.Exists(oldDb) OrElse IO.File.Exists(oldPunch))
        Assert.True(IO.File.Exists(newDb) AndAlso IO.File.Exists(oldAdp))
    End Sub

    <Fact>
    Public Sub Purge_WithThePickerLeftAtToday_DeletesOlderFiles()
        Dim old = Archive(form.adpPath, "old.adp", Date.Now.AddDays(-20))
        Ctl(Of CheckBox)("ckbADP").Checked = True
        Click("btnPurgeOK", Sub(d) Press(d, "Yes"))
        Assert.False(IO.File.Exists(old))
        ' A missing archive folder is reported, not thrown.
        Directory.Delete(form.AppPath & form.adpPath)
        Click("btnPurgeOK", Sub(d)
                                ' Armed inside the first answer because the error box opens during
                                ' the same click, before Click could return to arm another timer.
                                WhenDialogOpens(Sub(m) Press(m, "OK"))
                                Press(d, "Yes")
                            End Sub)
        Assert.Equal({"Purge:Yes/No", "Purge:Yes/No", ":OK"}, seen)
    End Sub

    <Fact>
    Public Sub Purge_NothingCheckedOrNo_DeletesNothing()
        Dim oldAdp = Archive(form.adpPath, "old.adp", Date.Now.AddDays(-20))
        Ctl(Of DateTimePicker)("dtpPurgeFiles").Value = Date.Now.AddDays(-10)
        ' With no archive checked, the button shows a plain message box instead of the Purge
        ' question.
        Click("btnPurgeOK", Sub(d) Press(d, "OK"))
        Ctl(Of CheckBox)("ckbADP").Checked = True
        Click("btnPurgeOK", Sub(d) Press(d, "No"))

        Assert.Equal({":OK", "Purge:Yes/No"}, seen)
        Assert.True(IO.File.Exists(oldAdp))
    End Sub
End Class
