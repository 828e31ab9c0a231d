Imports System.IO

''' <summary>
''' A form with two independent parts. Backup moves chosen archive files into one destination
''' folder, and purge deletes files older than the picked date from the checked archive folders
''' after a Yes confirmation.
''' </summary>
Public Class BackupUtility
    'Variable definitions
    Dim ofdSelectFiles As New System.Windows.Forms.OpenFileDialog 'File dialog to select files for destination dir.
    Dim sfdDestination As New System.Windows.Forms.SaveFileDialog 'Save dialog for destination directory
    ''' <summary>
    ''' StartupPath has no trailing backslash, so the relative paths below begin with one: "C:\App"
    ''' &amp; "\Files\archive\DB\" gives "C:\App\Files\archive\DB\".
    ''' </summary>
    Public AppPath As String = Application.StartupPath  'Get installation dir.
    Public filePath As String = ""  'Initialize file path
    Public dbPath As String = "\Files\archive\DB\"  'Database files are stored in this directory, below the application directory
    Public punchPath As String = "\Files\archive\RawPunch\" 'Punch files are stored in this directroy, off of the app dir
    Public adpPath As String = "\Files\archive\ToPRIRORIO\"  'ADP files are stored in this dir cwhich is off the app dir.

    Public dbFilter As String = "Database Files(*.db3)|*.db3|All Files(*.*)|*.*"    'Filter to display database file types in file dialogs
    Public punchFilter As String = "Punch Files(*.dat)|*.dat|All Files(*.*)|*.*"    'Filter to display Punch Files in file dialogs
    Public adpFilter As String = "ADP Files(*.adp)|*.adp|All Files(*.*)|*.*"    'Filter to display ADP files in file dialogs
    Public allfilesFilter As String = "All Files(*.*)|*.*"  'Filter for ALL FILES in file dialogs
    Public strSelectFiles As String = "Select Files"    'Title for selctfiles dialog
    Public strSelectDest As String = "Select Destination"   'Title for save dialog
    ''' <summary>
    ''' Stays Nothing until files are selected, which btnSelectDest_Click checks before opening the
    ''' dialog.
    ''' </summary>
    Public filesToMove() As String 'Files selected to be moved
    ''' <summary>
    ''' Replaced for each checked folder in turn.
    ''' </summary>
    Public filesToPurge() As FileInfo    'Files selected to be deleted (Purged)
    Public filesDest As String = "" 'Directory where files will be moved
    Public purgeDB As Boolean = False   'Flag to indicated of dbs should be purged
    Public purgePunch As Boolean = False    'flag to indicate if punch files should be purged
    Public purgeADP As Boolean = False  'Flag to indidcate if ADP files should be purged
    ''' <summary>
    ''' Starts at the picker's value and follows it in dtpPurgeFiles_ValueChanged.
    ''' </summary>
    Public purgeDate As DateTime 'Date used to purge files older than Date
    'Purge message dispayed to the user
    'The message will be assembeled in pieces based on the items that are selected to be purged.
    'purge message will be in one of these formats depending on the number of archive dirs selected.
    ' Do you really want to purge X file (s) prior to: XX/XX/XXXX?
    Public purgeMsg1 As String = "Do you really want to purge "
    Public purgeMsg2 As String = "files prior to: "
    Public purgeMsgDatabase As String = "Database"
    Public purgeMsgPunch As String = "Punch"
    Public purgeMsgADP As String = "ADP"

    Public Sub New()
        InitializeComponent()
        purgeDate = dtpPurgeFiles.Value
        ' btnSelectFiles is wired here rather than with Handles. Adding a Handles clause to the
        ' same method would run it twice per click.
        AddHandler btnSelectFiles.Click, AddressOf btnSelectFiles_Click
    End Sub

    'Select the archive files to be moved from the directory chosen with the radio buttons
    Private Sub btnSelectFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dialogresult As Integer
        Try
            ofdSelectFiles.Multiselect = True   'More than one file can be backed up at a time
            dialogresult = ofdSelectFiles.ShowDialog()
            'A result of 1 (user clicked OK), keep the selected files
            If dialogresult = 1 Then
                filesToMove = ofdSelectFiles.FileNames
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    'Select the destination directory for the selected files
    Private Sub btnSelectDest_Click(ByVal sender As System.Object, _
                    ByVal e As System.EventArgs) Handles btnSelectDest.Click
        Dim dialogresult As Integer
        Dim filestomoveFI As FileInfo
        Try
            'Check to see if any files have been selected.
            'If not, display a message and exit the routine
            If filesToMove Is Nothing Then
                MessageBox.Show("Please select files to be copied.")
                Exit Sub
            End If

            'Set up file  information of a selected file.  This will be used to move files to a backup directory.
            filestomoveFI = New FileInfo(filesToMove(0))

            'Set a save file dialog the user will use to select the backup directory for the newly 
            'selected file(s)
            sfdDestination.Title = strSelectDest    'Reset the title of the dialog
            sfdDestination.InitialDirectory = "C:\" 'Set the initial directory 
            sfdDestination.ValidateNames = False    'Turn off validate names to all user to select a directory and not a filename
            sfdDestination.CheckFileExists = False  'Turn off file existance check because a filename is not selected yet
            sfdDestination.CheckPathExists = False  'Turn off path existance check because a path is not selected yet
            sfdDestination.FileName = filestomoveFI.Name    'We don't really want asave file dialog, but it has what 
            'we need to display a path dialog and this identifies the directory

            'Calling the save file dialog
            dialogresult = sfdDestination.ShowDialog()

            'Check the dialog results, perform the neccessay action
            'A result of 1 (user clicked OK), set the destination directory
            'A result 2 (user clicked cancel), dispose the dialog
            'Anything else, do nothing
            If dialogresult = 1 Then

                ' The chosen file name is dropped and only its folder is kept as the destination.
                filestomoveFI = New FileInfo(sfdDestination.FileName)
                filesDest = filestomoveFI.DirectoryName
                ' DirectoryName already ends in a backslash only for a drive root, so the check
                ' adds one only where missing: "D:\Backup" becomes "D:\Backup\", while "C:\" stays
                ' as is.
                If filesDest.Last <> "\" Then           'In case no file is selected this adds the teminating backslash to 
                    filesDest = filesDest & "\"         'the path
                End If
            ElseIf dialogresult = 2 Then 'Cancel button clicked
                sfdDestination.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub
    Private Sub btnBackupOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBackupOK.Click
        Dim movefileFI As FileInfo
        Dim sourceFile As String
        Try
            'Without a destination folder nothing is moved
            If filesDest = "" Then
                MessageBox.Show("Please select a destination folder.")
                Exit Sub
            End If
            For Each sourceFile In filesToMove
                movefileFI = New FileInfo(sourceFile)
                ' A failure ends the loop. Files moved before it stay in the destination, and the
                ' rest stay in place.
                File.Move(sourceFile, filesDest & movefileFI.Name)

                movefileFI = Nothing
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub
    Private Sub ckbADP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ckbADP.CheckedChanged
        purgeADP = ckbADP.Checked
    End Sub
    Private Sub ckbPunch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ckbPunch.CheckedChanged
        purgePunch = ckbPunch.Checked
    End Sub
    Private Sub ckbDataBase_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ckbDataBase.CheckedChanged
        purgeDB = ckbDataBase.Checked
    End Sub
    Private Sub rdoDataBaseFiles_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rdoDataBaseFiles.CheckedChanged
        If rdoDataBaseFiles.Checked = True Then
            ' Each radio button points the open dialog at its archive folder and filter and clears
            ' any earlier file name.
            filePath = AppPath & dbPath

            ofdSelectFiles.Title = strSelectFiles
            ofdSelectFiles.FileName = ""
            ofdSelectFiles.InitialDirectory = filePath
            ofdSelectFiles.Filter = dbFilter

        End If
    End Sub
    Private Sub rdoPunchFiles_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rdoPunchFiles.CheckedChanged
        If rdoPunchFiles.Checked = True Then
            filePath = AppPath & punchPath
            ofdSelectFiles.Title = "Select Files"
            ofdSelectFiles.FileName = ""
            ofdSelectFiles.InitialDirectory = filePath
            ofdSelectFiles.Filter = punchFilter
        End If
    End Sub
    Private Sub rdoADPFiles_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rdoADPFiles.CheckedChanged
        If rdoADPFiles.Checked = True Then
            filePath = AppPath & adpPath
            ofdSelectFiles.Title = "Select Files"
            ofdSelectFiles.FileName = ""
            ofdSelectFiles.InitialDirectory = filePath
            ofdSelectFiles.Filter = adpFilter
        End If
    End Sub
    Private Sub btnPurgeOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPurgeOK.Click
        'Delete all files earlier than given date
        Dim purgeDirectory As DirectoryInfo
        Dim confirmMsg As String 'Purge confirmation message
        Dim drPurge As DialogResult 'response from Purge confirmation
        Dim PurgeFileInfo As FileInfo
        Dim fi As FileInfo 'Loop code file information viariable
        'Check to make sure at least one item is checked.
        'If not, display a message box and exit the routine
        If purgeADP = False And purgeDB = False And purgePunch = False Then
            MessageBox.Show("Nothing to do!")
            Exit Sub
        End If

        'Concatenate purge message based on the items selected in the check boxes
        'Purge message is in the form of:
        'Do you really want to purge (DB, Punch, ADP) file (s) prior to: XX/XX/XXXX?
        'purge message will be in one of these formats depending on the number of archive dirs selected.
        ' Do you really want to purge X file (s) prior to: XX/XX/XXXX?
        'Use a confirmMsg string to concatenate the purge message

        confirmMsg = purgeMsg1 & " ("
        ' Built from the checkboxes, which the purge flags mirror. With Database and ADP checked
        ' this reads "Do you really want to purge  (Database ADP ) files prior to: " followed by
        ' the date text and "?".
        If ckbDataBase.Checked = True Then
            confirmMsg = confirmMsg & purgeMsgDatabase & " "
        End If
        If ckbPunch.Checked = True Then
            confirmMsg = confirmMsg & purgeMsgPunch & " "
        End If
        If ckbADP.Checked = True Then
            confirmMsg = confirmMsg & purgeMsgADP & " "
        End If


        confirmMsg = confirmMsg & ") " & purgeMsg2 & dtpPurgeFiles.Text & "?"
        drPurge = MessageBox.Show(confirmMsg, "Purge", MessageBoxButtons.YesNo)
        If drPurge <> System.Windows.Forms.DialogResult.Yes Then
            Exit Sub
        End If

        'Purge files if the files have been selected
        Try
            If ckbDataBase.Checked = True Then
                purgeDirectory = New DirectoryInfo(AppPath & dbPath)
                ' Only files directly in the folder are listed, of every extension, not just the type
                ' named in the matching filter.
                filesToPurge = purgeDirectory.GetFiles("*.*")
                For Each PurgeFileInfo In filesToPurge
                    ' DateTimePicker.Value includes the time of day, so with 3/10 14:30 picked, a file
                    ' written 3/10 09:00 is deleted and one written 3/10 16:00 is kept. The
                    ' confirmation shows only the picker text, not this time.
                    If PurgeFileInfo.LastWriteTime < purgeDate Then
                        PurgeFileInfo.Delete()
                    End If
                Next PurgeFileInfo
            End If
            If ckbPunch.Checked = True Then
                purgeDirectory = New DirectoryInfo(AppPath & punchPath)
                filesToPurge = purgeDirectory.GetFiles("*.*")
                For Each fi In filesToPurge
                    If fi.LastWriteTime < purgeDate Then
                        fi.Delete()
                    End If
                Next
            End If
            If ckbADP.Checked = True Then
                purgeDirectory = New DirectoryInfo(AppPath & adpPath)
                filesToPurge = purgeDirectory.GetFiles("*.*")
                For Each fi In filesToPurge
                    If fi.LastWriteTime < purgeDate Then
                        fi.Delete()
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub
    Private Sub dtpPurgeFiles_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dtpPurgeFiles.ValueChanged
        purgeDate = dtpPurgeFiles.Value
    End Sub
End Class
