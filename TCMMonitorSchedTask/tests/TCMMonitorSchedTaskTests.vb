Imports System.IO
Imports System.Reflection

''' <summary>
''' Drives the tray form through its own timers and menu items. Its paths come from
''' Application.StartupPath, which under the test runner is the runner's folder, so the flag file and
''' the blink icons are put there, beside the running exe, as the program expects them.
''' </summary>
Public Class TCMMonitorSchedTaskTests
    Implements IDisposable

    Private ReadOnly flag As String = Path.Combine(Application.StartupPath, "schedCommErrNotify.flag")
    Private ReadOnly iconDir As String = Path.Combine(Application.StartupPath, "Files")
    Private ReadOnly addedIconDir As Boolean = Not Directory.Exists(iconDir)
    Private ReadOnly addedIcons As New List(Of String)
    Private ReadOnly root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TCMMonitorTests_" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly oldDir As String = Environment.CurrentDirectory
    Private ReadOnly oldPath As String = Environment.GetEnvironmentVariable("PATH")
    Private ReadOnly started As New List(Of Process)
    Private ReadOnly form As Global.TCMMonitorSchedTask.TCMMonitorSchedTask

    Public Sub New()
        Directory.CreateDirectory(iconDir)
        For Each ico In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files"), "*.ico")
            Dim target = Path.Combine(iconDir, Path.GetFileName(ico))
            If Not File.Exists(target) Then File.Copy(ico, target) : addedIcons.Add(target)
        Next
        File.Delete(flag)
        form = New Global.TCMMonitorSchedTask.TCMMonitorSchedTask()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        started.ForEach(Sub(p) If Not p.HasExited Then p.Kill())
        Environment.CurrentDirectory = oldDir
        Environment.SetEnvironmentVariable("PATH", oldPath)
        File.Delete(flag)
        addedIcons.ForEach(Sub(f) File.Delete(f))
        If addedIconDir AndAlso Not Directory.EnumerateFileSystemEntries(iconDir).Any() Then Directory.Delete(iconDir)
        Directory.Delete(root, True)
    End Sub

    ' The form's components are Friend WithEvents properties, reached here by name.
    Private Function Part(Of T)(name As String) As T
        Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function

    ' Pumps this thread's messages, so the form's timers tick, until the condition holds or time runs out.
    Private Shared Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until condition() OrElse Date.Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    ' Writes an executable shell script that records its arguments in "<name>.args" beside it.
    Private Function Recorder(name As String) As String
        Dim p = Path.Combine(root, name)
        File.WriteAllText(p, "#!/bin/sh" & vbLf & "printf '%s' ""$*"" > ""$0.args""" & vbLf)
        Process.Start("chmod", "+x """ & p & """").WaitForExit()
        Return p & ".args"
    End Function

    <Fact>
    Public Sub FlagFile_ShowsBlinkingIconWithBalloon_UntilItGoes()
        Dim icon = Part(Of NotifyIcon)("SchedCommErrNotifyIcon")
        Assert.False(icon.Visible)

        File.WriteAllText(flag, "")
        Assert.True(WaitFor(Function() icon.Visible, 6))
        ' Mono shows the balloon as a window of its own.
        Assert.Contains(Application.OpenForms.Cast(Of Form)(), Function(f) f.GetType().Name = "BalloonWindow" AndAlso f.Visible)
        ' The blink loads the Off and On icons from Files\ anew every 500 ms.
        Dim shown As New HashSet(Of Drawing.Icon)
        Assert.True(WaitFor(Function()
                                shown.Add(icon.Icon)
                                Return shown.Count > 3
                            End Function, 3))

        File.Delete(flag)
        Assert.True(WaitFor(Function() Not icon.Visible, 6))
    End Sub

    <Fact>
    Public Sub ClearError_DeletesFlagFile()
        File.WriteAllText(flag, "")
        Part(Of ToolStripMenuItem)("ClearErrorToolStripMenuItem").PerformClick()
        Assert.False(File.Exists(flag))
    End Sub

    <Fact>
    Public Sub OpenTCM_StartsMainProgramUnlessItRuns()
        Environment.CurrentDirectory = root
        Dim startedWith = Recorder(IXVINOR.General.TCM_Executable)
        Part(Of ToolStripMenuItem)("CommProbMenuItemOpenTCM").PerformClick()
        Assert.True(WaitFor(Function() File.Exists(startedWith), 5))

        ' A process under the main program's name counts as running: nothing more is started.
        File.Delete(startedWith)
        Dim running = Path.Combine(root, IXVINOR.General.procNameTCM)
        File.Copy("/bin/sleep", running)
        Process.Start("chmod", "+x """ & running & """").WaitForExit()
        started.Add(Process.Start(running, "30"))
        Part(Of ToolStripMenuItem)("CommProbMenuItemOpenTCM").PerformClick()
        Assert.False(WaitFor(Function() File.Exists(startedWith), 2))
    End Sub

    <Fact>
    Public Sub ViewErrorLog_OpensLogInNotepad()
        Dim openedWith = Recorder("notepad.exe")
        Environment.SetEnvironmentVariable("PATH", root & ":" & oldPath)
        Part(Of ToolStripMenuItem)("CommProbMenuItemViewLog").PerformClick()
        Assert.True(WaitFor(Function() File.Exists(openedWith), 5))
        Assert.Equal(IXVINOR.General.schedLogFile, File.ReadAllText(openedWith))
    End Sub
End Class
