' About dialog for the application. On load, it fills one label with the file version's major,
' minor and build parts plus the BuildDate resource text, and another label with the assembly
' version's revision. The link writes the user guide path into the shared MainForm.helpDoc field
' and then opens it. Failures are reported in warning boxes.
Option Compare Text
Option Explicit On
Imports System.Data.SQLite
Imports IXVINOR.GalveLor
Imports Microsoft.Win32.TaskScheduler
Imports TCMUtils


Partial Public NotInheritable Class AboutTCM

    Private Sub lnkTCMUserGuide_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkTCMUserGuide.LinkClicked

        Try
            ' Any error building the path or opening the guide is caught and shown to the user
            ' in a message.
            IXVINOR.MainForm.helpDoc = General.fileLoc & "\" & IXVINOR.MainForm.helpFile
            ' The path is rebuilt on every click, so changes to fileLoc or helpFile take effect
            ' without reopening the dialog.
            Process.Start(IXVINOR.MainForm.helpDoc)

        Catch ex As Exception
            MessageBox.Show("Unable to open the user guide: " & ex.Message, "TCM", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub btnTCMHelpAboutOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTCMHelpAboutOK.Click

        Me.Close()
    End Sub

    Private Sub AboutTCM_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim fileVersion As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assembly.Location)

            Dim ver As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Dim resourceManager As New System.Resources.ResourceManager(GetType(String))
            Dim buildDate As String = My.Resources.BuildDate

            ' For file version 3.2.1 the text reads "PRIRORIO Time Collection Manager - Version
            ' 3.2.1 - Date " followed by the resource text, with two spaces because the literal
            ' and the format both supply one.
            lblAboutTCM.Text = String.Format("{0} {1}.{2}.{3} - " _
                                  & "Date {4}", _
                "PRIRORIO Time Collection Manager - Version ", _
                fileVersion.FileMajorPart, _
                fileVersion.FileMinorPart, _
                fileVersion.FileBuildPart, _
                buildDate _
                )
            ' Revision comes from the assembly version, not the file version, so it can disagree
            ' with the numbers shown above.
            lblBuild.Text = "Revision " & ver.Revision.ToString
        Catch ex As Exception
            ' On failure the labels keep whatever text they already had.
            MessageBox.Show("Error retrieving About program data", "TCM", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

    End Sub

End Class
