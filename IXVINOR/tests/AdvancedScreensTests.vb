' These tests drive the program's main window in the same process, finding controls by reflection,
' calling their click handlers and answering from a timer the modal dialogs a click opens.
' AdvancedScreensTests checks the schedule, host and backup screens against the database, the
' settings and the Task Scheduler. AdvancedStage is a class fixture: it copies the built programs
' to a temporary folder, writes engine registry values and configuration there, starts the service
' under mono-service and launches clock processes that connect to the Ethernet engine. It gathers
' the output of those processes in one log, and the engine tests search that log for the commands
' a job sent. A lock file allows one stage per machine at a time. All three test classes share the
' "Program folder" collection, so xunit runs them one after another.
Imports System.Data.SQLite
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Drives the real main window: finds its controls, clicks them, and answers the dialogs the jobs
''' open (message boxes with Yes or OK, the folder and file pickers with the given path).
''' </summary>
Friend Module FormDriver
    ''' <summary>
    ''' VB exposes WithEvents control fields as properties, so this looks up a property, public or
    ''' not. A name with no such property makes GetProperty return Nothing, and the call then
    ''' throws.
    ''' </summary>
    Friend Function Ctl(form As MainForm, name As String) As Control
        Return CType(GetType(MainForm).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(form), Control)
    End Function

    ''' <summary>
    ''' The test has no message loop of its own, so DoEvents lets Load and the first layout run
    ''' before controls are read. The caller owns the window and disposes it with Using.
    ''' </summary>
    Friend Function Shown() As MainForm
        Dim form As New MainForm
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>
    ''' Calling the protected OnClick runs the Click handlers of any control, including link labels
    ''' and radio buttons that have no PerformClick. DoEvents then handles the messages the handlers
    ''' posted.
    ''' </summary>
    Friend Sub Click(c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    ''' <summary>Opens a main menu entry, then, if given, an entry of its submenu.</summary>
    Friend Sub Menu(form As MainForm, entry As String, Optional subEntry As String = Nothing)
        ' First throws when no link has exactly this text. The submenu buttons exist only after
        ' the main entry's click fills pnlSubMenu, which is why the two clicks come in this order.
        Click(form.Controls.OfType(Of LinkLabel)().First(Function(l) l.Text = entry))
        If subEntry IsNot Nothing Then Click(Ctl(form, "pnlSubMenu").Controls.OfType(Of Button)().First(Function(b) b.Text = subEntry))
    End Sub

    ''' <summary>
    ''' Runs act while a timer answers the dialogs it opens; returns the message box texts. Each
    ''' answer is posted, so a dialog it opens in turn is answered too.
    ''' </summary>
    Friend Function Answering(act As Action, Optional path As String = Nothing) As List(Of String)
        ' A Windows Forms timer ticks on this thread, and only while messages are pumped, for
        ' example inside a modal dialog's loop that act enters. The list and the set are therefore
        ' used by one thread only.
        Dim texts As New List(Of String)
        ' Add returns False for a form that is already in the set, so each dialog is answered
        ' once. Forms removed from the set again are examined on a later tick.
        Dim answered As New HashSet(Of Form)
        ' The folder and file pickers show themselves as forms of this nested non-public type,
        ' which the loop recognises with IsInstanceOfType.
        Dim dialogForm = GetType(CommonDialog).GetNestedType("DialogForm", BindingFlags.NonPublic)
        ' Reads a private instance field declared on t. The declaring type has to be passed
        ' because GetField with these flags does not return private fields of base classes.
        Dim field = Function(o As Object, t As Type, name As String) t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
        ' One answer per second at most. Leaving the Using block stops and disposes the timer once
        ' act returns.
        Using t As New Timer With {.Interval = 1000}
            AddHandler t.Tick, Sub()
                                   ' ToList copies the new forms before the loop, because
                                   ' answering opens and closes forms and would otherwise change
                                   ' OpenForms during the enumeration.
                                   For Each f In Application.OpenForms.Cast(Of Form).Where(Function(o) answered.Add(o)).ToList
                                       ' The message box form is matched by its type name because
                                       ' that type is not public.
                                       If f.GetType.Name = "MessageBoxForm" Then
                                           texts.Add(CStr(field(f, f.GetType, "msgbox_text")))
                                           ' Yes is pressed when the box offers it, after removing
                                           ' the & that marks an access key. Otherwise Close
                                           ' dismisses an OK-only box.
                                           Dim yes = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")
                                           ' BeginInvoke posts the answer, so this tick finishes
                                           ' first and a box that the answer opens gets its own
                                           ' later tick.
                                           f.BeginInvoke(New Action(Sub() If yes IsNot Nothing Then yes.PerformClick() Else f.Close()))
                                       ElseIf dialogForm.IsInstanceOfType(f) Then
                                           ' The CommonDialog object that the form belongs to
                                           ' decides how the form is answered.
                                           Dim owner = field(f, dialogForm, "owner")
                                           If TypeOf owner Is FileDialog Then
                                               ' As the user does: the name typed in, then Open (again on a later tick
                                               ' while the dialog stays).
                                               answered.Remove(f)
                                               ' The path is typed into the name box and then Open
                                               ' or Save is pressed. A Nothing path leaves the name
                                               ' box empty.
                                               CType(field(owner, GetType(FileDialog), "fileNameComboBox"), ComboBox).Text = path
                                               f.BeginInvoke(New Action(AddressOf CType(field(owner, GetType(FileDialog), "openSaveButton"), Button).PerformClick))
                                           ElseIf TypeOf owner Is FolderBrowserDialog Then
                                               ' The path is set on the dialog object and the form
                                               ' then ends with OK, so the caller's ShowDialog
                                               ' returns OK and the caller reads SelectedPath.
                                               DirectCast(owner, FolderBrowserDialog).SelectedPath = path
                                               f.BeginInvoke(New Action(Sub() f.DialogResult = DialogResult.OK))
                                           End If
                                       Else
                                           ' Forms of any other kind, the main window among them,
                                           ' are dropped from the set again and are checked anew
                                           ' on each tick.
                                           answered.Remove(f)
                                       End If
                                   Next
                               End Sub
            t.Start()
            ' act runs on the test thread. Any modal dialog it opens blocks inside act until the
            ' timer answers it, so the texts are complete when act returns.
            act()
        End Using
        Return texts
    End Function
End Module

''' <summary>
''' Collection Schedule and the Advanced Settings screens that need no service. Tasks go to the
''' Task Scheduler stand-in's folder of these tests.
''' </summary>
<Collection("Program folder")>
Public Class AdvancedScreensTests
    Implements IDisposable

    ''' <summary>
    ''' TASKSCHEDULER_DIR is set to this folder in each test's constructor. The folder is deleted
    ''' before each test and after it.
    ''' </summary>
    Private ReadOnly tasksDir As String = Path.Combine(Path.GetTempPath(), "IXVINOR.Tests.Tasks")
    Private ReadOnly backupDir As String = Path.Combine(Path.GetTempPath(), "IXVINOR.Tests.Backup")

    ''' <summary>
    ''' xunit makes a new instance for each test, so the constructor and Dispose bracket every test.
    ''' Each test starts with a cleaned database, the archive folder present, and no task or backup
    ''' folder left over.
    ''' </summary>
    Public Sub New()
        DatabaseTests.Cleanup()
        Directory.CreateDirectory(General.appPath & General.strArchiveDB)
        For Each d In {tasksDir, backupDir}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", tasksDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Nothing)
        For Each d In {tasksDir, backupDir}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        DatabaseTests.Cleanup()
    End Sub

    Private Function Schedule(name As String) As General.Schedule
        Dim s As New General.Schedule With {.ScheduleName = name}
        Assert.Equal(0, General.GetScheduleDBRecordByName(s, General.GetDBSource()))
        Return s
    End Function

    Private Function Task(name As String) As Microsoft.Win32.TaskScheduler.Task
        ' GetTask returns Nothing for an absent task, which the delete test relies on.
        Return New Microsoft.Win32.TaskScheduler.TaskService().GetTask(name)
    End Function

    <Fact>
    Public Sub CollectionSchedule_IsAddedChangedAndDeleted_InTheDatabaseAndTheTaskScheduler()
        ' Adding "Nightly" stores the schedule as "ADPTCM_Nightly". Saving without any other
        ' choice gives type "D" with EveryDay 1, and the task runs General.nameComm.
        Using form = Shown()
            Menu(form, "Collection Schedule")
            Click(Ctl(form, "btnCollScheduleAdd"))
            Ctl(form, "cboCollScheduleName").Text = "Nightly"
            Click(Ctl(form, "btnCollScheduleNext"))
            Click(Ctl(form, "btnSchSave"))
            Assert.Equal("D", Schedule("ADPTCM_Nightly").ScheduleType)
            Assert.Equal(1, Schedule("ADPTCM_Nightly").EveryDay)
            Assert.Equal(General.nameComm, Task("ADPTCM_Nightly").Definition.Actions(0).Path)

            ' Change: picking the name fills the screen from its record; weekly on Monday and Friday.
            Click(Ctl(form, "btnCollScheduleChange"))
            Dim names = CType(Ctl(form, "cboCollScheduleName"), ComboBox)
            ' Select is deferred, so each use of days looks the check boxes up again. ToList is
            ' needed on the next line to call ForEach.
            Dim days = {"ckbSunday", "ckbMonday", "ckbTuesday", "ckbWednesday", "ckbThursday", "ckbFriday", "ckbSaturday"}.Select(Function(d) CType(Ctl(form, d), CheckBox))
            ' Days ticked for an earlier schedule do not stay ticked for this one.
            days.ToList.ForEach(Sub(d) d.Checked = True)
            ' Setting the index raises the selection handlers that load the record. DoEvents lets
            ' the work they posted finish before the checks.
            names.SelectedIndex = names.Items.IndexOf("ADPTCM_Nightly")
            Application.DoEvents()
            Assert.True(CType(Ctl(form, "rdoEveryDay"), RadioButton).Checked And CType(Ctl(form, "rdoFrequencyDaily"), RadioButton).Checked)
            Assert.DoesNotContain(days, Function(d) d.Checked)
            Click(Ctl(form, "rdoFrequencyWeekly"))
            ' Monday and Friday are left untouched, and the assertions below expect exactly those
            ' two days in both the record and the trigger.
            For Each day In {"ckbSunday", "ckbTuesday", "ckbWednesday", "ckbThursday", "ckbSaturday"}
                CType(Ctl(form, day), CheckBox).Checked = False
            Next
            Click(Ctl(form, "btnSchSave"))
            Dim changed = Schedule("ADPTCM_Nightly")
            Assert.Equal("W", changed.ScheduleType)
            ' Mon 1, Fri 1 and Sun 0 are compared as one array, so any of the three being wrong
            ' fails the test.
            Assert.Equal({1, 1, 0}, {changed.DowM, changed.DowF, changed.DowSu})
            ' The cast fails if saving left the first trigger as anything other than a weekly
            ' trigger.
            Dim weekly = CType(Task("ADPTCM_Nightly").Definition.Triggers(0), Microsoft.Win32.TaskScheduler.WeeklyTrigger)
            Assert.Equal(Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Monday Or Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Friday, weekly.DaysOfWeek)
        End Using
        ' Delete asks first, then removes the task and the record. (A new window: Mono's combo box
        ' raises no TextChanged for a pick made after its list was refilled.)
        Using form = Shown()
            Menu(form, "Collection Schedule")
            Click(Ctl(form, "btnCollScheduleDelete"))
            Dim names = CType(Ctl(form, "cboCollScheduleName"), ComboBox)
            ' In delete mode, picking the name opens the confirmation box. The timer presses Yes,
            ' then dismisses the result box, and both texts come back in that order.
            Dim texts = Answering(Sub() names.SelectedIndex = names.Items.IndexOf("ADPTCM_Nightly"))
            Assert.Equal({"Are you sure you want to remove schedule ADPTCM_Nightly?", "Schedule ADPTCM_Nightly deleted."}, texts.ToArray)
            Assert.Null(Task("ADPTCM_Nightly"))
            Dim gone As New General.Schedule With {.ScheduleName = "ADPTCM_Nightly"}
            Assert.Equal(-1, General.GetScheduleDBRecordByName(gone, General.GetDBSource()))
        End Using
    End Sub

    <Fact>
    Public Sub HostSettings_AreSaved_AndWithTheClocksAndSchedulesBackedUpAndRestored()
        ' Settings.Default is shared by the whole process. The four values are kept here and put
        ' back in Finally, even when an assertion fails.
        Dim saved = {IXVINOR.Settings.Default.PRIRORIONamespace, IXVINOR.Settings.Default.PRIRORIOCookieDomain, IXVINOR.Settings.Default.PRIRORIOAuthWebService, IXVINOR.Settings.Default.PRIRORIOCustNo}
        Try
            Using form = Shown()
                ' Home's button opens Advanced Settings.
                Click(Ctl(form, "btnAdvanced"))
                Assert.True(Ctl(form, "pnlAdvancedSettings").Visible)

                ' btnAdvanced has already filled the submenu, so the button is found directly
                ' instead of through Menu.
                Click(Ctl(form, "pnlSubMenu").Controls.OfType(Of Button)().First(Function(b) b.Text = "Configure PRIRORIO Host"))
                Dim boxes = {"txtPRIRORIONamespace", "txtPRIRORIOCookieDomain", "txtPRIRORIOAuthWebService", "txtPRIRORIOConfigCustNo"}
                ' Box i gets "value" & i, so the namespace gets "value0" and the customer number
                ' gets "value3".
                For i = 0 To 3
                    Ctl(form, boxes(i)).Text = "value" & i
                Next
                Click(Ctl(form, "btnPRIRORIOConfigureOK"))
                Assert.Equal({"value0", "value1", "value2", "value3"},
                             {IXVINOR.Settings.Default.PRIRORIONamespace, IXVINOR.Settings.Default.PRIRORIOCookieDomain, IXVINOR.Settings.Default.PRIRORIOAuthWebService, IXVINOR.Settings.Default.PRIRORIOCustNo})

                Dim clk As New General.Clock
                General.defaultClockVal(clk)
                clk.ClockID = "BKP00001"
                clk.ClockName = "Dock"
                clk.CommType = "E"
                ' A clock and a schedule are created directly, so that each of the three backup
                ' sections has something to save and later restore.
                General.AddNewClockDBRecord(clk, True, False)
                Assert.Equal(1, General.AddNewScheduleDBRecord(New General.Schedule With {.ScheduleName = "ADPTCM_Backup", .ScheduleType = "D", .EveryDay = 1,
                                                                                         .ScheduleDate = Today.ToShortDateString, .ScheduleTime = "06:00"}))

                Menu(form, "Advanced Settings", "Backup Settings")
                ' Saving asks for a folder, which is answered with backupDir. The files then
                ' appear in its TCM_backup subfolder.
                Answering(Sub() Click(Ctl(form, "btnBackupRestoreSettingsOK")), backupDir)
                Dim saveDir = Path.Combine(backupDir, "TCM_backup")
                ' The first line of the backup file names the saved sections, each one followed by
                ' a comma.
                Assert.Equal("TimeclockSettings,CollectionSchedule,PRIRORIOHostConfig,", File.ReadAllLines(Path.Combine(saveDir, "backup_data.tcmbak"))(0))
                Assert.True(File.Exists(Path.Combine(saveDir, "IXVINOR.db3")) And File.Exists(Path.Combine(saveDir, "bkupSched.db3")))

                ' A restore visit with a partial backup first; the full one then restores all three.
                Dim partialDir = Directory.CreateDirectory(Path.Combine(backupDir, "partial")).FullName
                ' This backup file names TimeclockSettings only, and the restore visit below picks
                ' its folder before the full backup is used.
                File.WriteAllText(Path.Combine(partialDir, "backup_data.tcmbak"), "TimeclockSettings," & vbCrLf)
                Answering(Sub() Menu(form, "Advanced Settings", "Restore Settings"), partialDir)
                ' Lose all three, then restore them from the folder.
                General.DeleteDBRecord(clk)
                General.DeleteScheduleDBRecord(New General.Schedule With {.ScheduleName = "ADPTCM_Backup"})
                IXVINOR.Settings.Default.PRIRORIOCustNo = "lost"
                ' Opening Restore Settings asks for the folder at once. The panel must then be
                ' shown, and the restore happens only when OK is clicked.
                Answering(Sub() Menu(form, "Advanced Settings", "Restore Settings"), saveDir)
                Assert.True(Ctl(form, "PnlBackupRestoreSettings").Visible)
                Dim texts = Answering(Sub() Click(Ctl(form, "btnBackupRestoreSettingsOK")))
                Assert.Equal({"Settings restored from " & saveDir & "."}, texts.ToArray)
                ' GetClock returns 1 when a clock named "Dock" is found.
                Assert.Equal(1, General.GetClock("Dock", "Name", New General.Clock))
                Assert.Equal("D", Schedule("ADPTCM_Backup").ScheduleType)
                ' A task exists again after the restore, not only the schedule record.
                Assert.NotNull(Task("ADPTCM_Backup"))
                ' "value3" replacing "lost" shows the host settings came from the backup.
                Assert.Equal("value3", IXVINOR.Settings.Default.PRIRORIOCustNo)
            End Using
        Finally
            IXVINOR.Settings.Default.PRIRORIONamespace = saved(0)
            IXVINOR.Settings.Default.PRIRORIOCookieDomain = saved(1)
            IXVINOR.Settings.Default.PRIRORIOAuthWebService = saved(2)
            IXVINOR.Settings.Default.PRIRORIOCustNo = saved(3)
        End Try
    End Sub
End Class

''' <summary>
''' The GalveLor service under mono-service in a program folder of these tests (bin/'s programs
''' copied to a temporary folder, its Mono registry there too), on the service ports of the
''' program's config; the Ethernet engine listens on a port of these tests for the stand-in
''' clocks. The scripts the jobs send are put beside the program (the runner's folder).
''' </summary>
Public Class AdvancedStage
    Implements IDisposable

    ''' <summary>
    ''' This port is written into GalveLor.xml as the Ethernet engine's listen port, and each clock
    ''' process is given it to connect to.
    ''' </summary>
    Public Const ListenPort As Integer = 47925
    ''' <summary>
    ''' Bin is the parent of the test assembly's folder. The programs copied to Dir and
    ''' TimeClock.exe are taken from there.
    ''' </summary>
    Public Shared ReadOnly Bin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "IXVINOR.Tests.Advanced")
    Private ReadOnly service As Process
    Private ReadOnly clocks As New List(Of Process)
    Private ReadOnly output As New Text.StringBuilder

    ' The service ports are the program's own, so one run of these tests at a time on a machine.
    Private Shared ReadOnly lockFile As String = Path.Combine(Path.GetTempPath(), "IXVINOR.Tests.Advanced.lock")

    ''' <summary>
    ''' FileMode.CreateNew throws IOException when the lock file already exists, so only one caller
    ''' can create it. The creator writes its process id into the file.
    ''' </summary>
    Private Shared Function TakeLock() As Boolean
        Try
            Using f As New FileStream(lockFile, FileMode.CreateNew)
                Dim pid = Text.Encoding.ASCII.GetBytes(Process.GetCurrentProcess().Id.ToString)
                f.Write(pid, 0, pid.Length)
            End Using
            Return True
        Catch ex As IOException
            ' A lock whose run has ended is stale.
            Dim holder As Integer
            ' When the id written in the lock names no running process, the stale lock is deleted.
            ' The call still returns False, and the next poll of WaitFor takes the lock. Content
            ' that does not parse, such as a file still being written, is left alone.
            If Integer.TryParse(File.ReadAllText(lockFile), holder) AndAlso Not Process.GetProcesses().Any(Function(p) p.Id = holder) Then File.Delete(lockFile)
            Return False
        End Try
    End Function

    Public Sub New()
        ' Polls every half second for up to 1800 s while another run holds the lock.
        Assert.True(WaitFor(AddressOf TakeLock, 1800), "another run holds " & lockFile)
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Dim eng = Path.Combine(Dir, "eng")
        For Each engine In {"Ethernet", "Serial"}
            ' MONO_REGISTRY_PATH points Mono's registry at Dir/registry, where each key is a
            ' folder holding a values.xml. This key sets each engine's DataDirectory to
            ' eng/<engine>/Data.
            Dim values = Path.Combine(Dir, "registry", "LocalMachine", "software", "jalvadex", "ixnonor", engine.ToLower, "filestorage")
            Directory.CreateDirectory(values)
            Directory.CreateDirectory(Path.Combine(eng, engine, "Data"))
            File.WriteAllText(Path.Combine(values, "values.xml"), "<values><value name=""DataDirectory"" type=""string"">" & Path.Combine(eng, engine, "Data") & "</value></values>")
        Next
        ' Dir was deleted just above, so File.Copy without overwrite does not meet existing files.
        For Each f In Directory.GetFiles(Bin).Where(Function(n) n.EndsWith(".dll") Or n.EndsWith(".exe") Or n.EndsWith(".config"))
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        Dim cfg = Path.Combine(Dir, "GalveLor.exe.config")
        ' Plain text replacement turns RunServiceWatcher off. If that exact text is not found, the
        ' config stays unchanged.
        File.WriteAllText(cfg, File.ReadAllText(cfg).Replace("""RunServiceWatcher"" value=""true""", """RunServiceWatcher"" value=""false"""))
        ' Builds an engine's script, download and event paths under eng/<name>, and enables the
        ' engine.
        Dim paths = Function(name As String) "<ScriptPath>" & eng & "/" & name & "/Scripts</ScriptPath><DownloadPath>" & eng & "/" & name & "/Downloads</DownloadPath>" &
                                             "<EventPath>" & eng & "/" & name & "/Events</EventPath><EngineName>" & name & "</EngineName><EngineEnabled>true</EngineEnabled>"
        ' Sets a 2000 ms read timeout and the listen port for the Ethernet engine, and the modem
        ' and auto-answer paths for the serial engine.
        File.WriteAllText(Path.Combine(Dir, "GalveLor.xml"), "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<GalveLorConfig FormatVersion=""1""><EngineConfigurations>" &
            "<IxnoNorEnetConfig>" & paths("Ethernet") & "<EngineConfigType>Ethernet</EngineConfigType><DefaultReadTimeout>2000</DefaultReadTimeout>" &
            "<ListenPort>" & ListenPort & "</ListenPort><Discoverable>false</Discoverable></IxnoNorEnetConfig>" &
            "<IxnoNorSerialConfig>" & paths("Serial") & "<EngineConfigType>Serial</EngineConfigType><AutoAnsPath>" & eng & "/Serial/AutoAns</AutoAnsPath>" &
            "<ModemScriptPath>" & eng & "/Serial/ModemScripts</ModemScriptPath></IxnoNorSerialConfig></EngineConfigurations></GalveLorConfig>" & vbLf)

        DatabaseTests.Cleanup()
        Directory.CreateDirectory(General.appPath & General.strArchiveDB)
        ' Copies each file of Bin/Files into the program's files folder, overwriting files from an
        ' earlier run.
        For Each f In Directory.GetFiles(Path.Combine(Bin, "Files"))
            File.Copy(f, Path.Combine(General.filesDir, Path.GetFileName(f)), True)
        Next

        ' With --no-daemon, mono-service stays the started process, so its output is captured and
        ' Dispose can signal and wait for it. -l and -d put its lock file and working folder in
        ' Dir.
        service = Run("mono-service", "--no-daemon -l:" & Path.Combine(Dir, "svc.lock") & " -d:" & Dir & " GalveLor.exe")
        ' The -noservice switch of the program: ServiceController cannot see services here.
        General.CheckAEServiceRunning = False
        ' Polled for up to 90 s.
        If Not WaitFor(AddressOf EnginesRunning, 90) Then
            ' xunit disposes no fixture whose constructor failed: the lock would hold up the next one.
            Dispose()
            Assert.Fail("service not up:" & vbLf & Log)
        End If
    End Sub

    ''' <summary>
    ''' Whether the service runs both engines. Mono's net.tcp can leave a connection made while the
    ''' service opens unanswered for good, so a probe that hangs counts as no and the next one tries anew.
    ''' </summary>
    Public Shared Function EnginesRunning() As Boolean
        ' The two calls run on a pool thread. If the probe has not finished after 15 s, the answer
        ' is False and the hung task is left running. And evaluates both calls even when the first
        ' is False.
        Dim probe = Threading.Tasks.Task.Run(Function() General.IsIxnoNorRunning(General.strEthernetEngineName) And General.IsIxnoNorRunning(General.strSerialEngineName))
        Return probe.Wait(15000) AndAlso probe.Result
    End Function

    Public ReadOnly Property Log As String
        Get
            ' The lock is needed because output is appended from the process reader threads.
            SyncLock output
                Return output.ToString
            End SyncLock
        End Get
    End Property

    Private Function Run(file As String, args As String) As Process
        Dim psi As New ProcessStartInfo(file, args) With {.WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' MONO_IOMAP=all makes Mono treat file paths case-insensitively and accept backslashes.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
        Dim p = Process.Start(psi)
        ' One handler serves both streams. Nothing as Data marks the end of a stream and is
        ' skipped.
        Dim keep As DataReceivedEventHandler = Sub(s, e)
                                                   If e.Data IsNot Nothing Then SyncLock output : output.AppendLine(e.Data) : End SyncLock
                                               End Sub
        AddHandler p.OutputDataReceived, keep
        AddHandler p.ErrorDataReceived, keep
        ' The asynchronous reads must start at once, or a child that fills the pipe buffer would
        ' block on writing.
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    ''' <summary>A stand-in clock with this server id dials in; returns once the engine has it online.</summary>
    Public Sub Clock(name As String)
        ' Keep-alives further apart than the 5 s of quiet that ends a script's data input task.
        clocks.Add(Run("mono", """" & Path.Combine(Bin, "TimeClock.exe") & """ enet port=" & ListenPort & " name=" & name & " serial=SN-" & name &
                       " ""os=OS version V3.6Ct4"" product=6112R3 aux=PROX mac=00112233447A tz=UTC keepalive=10"))
        ' If(..., {}) treats a Nothing clock list as empty, so polling goes on for up to 60 s. The
        ' log is attached to the failure message.
        Assert.True(WaitFor(Function() If(General.GetEngineClockDetails(General.strEthernetEngineName), {}).Any(
                                Function(c) c.Name = name And c.ClockStatus = GalveLor.ClockStatus.Online), 60), "clock " & name & " not online:" & vbLf & Log)
    End Sub

    ''' <summary>
    ''' Checks every 500 ms until the deadline, then once more, so a condition that becomes true at
    ''' the end still counts. With 0 seconds the loop is skipped and the condition is checked once.
    ''' </summary>
    Public Shared Function WaitFor(cond As Func(Of Boolean), seconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < deadline
            If cond() Then Return True
            Threading.Thread.Sleep(500)
        End While
        Return cond()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only clocks still running are killed; Kill on a process that has exited would throw.
        For Each p In clocks.Where(Function(c) Not c.HasExited)
            p.Kill()
        Next
        ' SIGTERM lets mono-service stop the service (OnStop); kill it if it does not go.
        Process.Start("kill", "-TERM " & service.Id).WaitForExit()
        If Not service.WaitForExit(30000) Then service.Kill()
        Directory.Delete(Dir, True)
        DatabaseTests.Cleanup()
        ' The lock is removed last, so a waiting run starts only after this stage has cleaned up.
        File.Delete(lockFile)
    End Sub
End Class

''' <summary>
''' The Advanced Settings jobs that reach a clock through the engines: Timeclock Status, Update
''' Firmware and Manage Enrollments, with stand-in clocks.
''' </summary>
<Collection("Program folder")>
Public Class AdvancedEngineTests
    Implements IClassFixture(Of AdvancedStage)

    Private ReadOnly stage As AdvancedStage

    Public Sub New(stage As AdvancedStage)
        Me.stage = stage
    End Sub

    Private Shared Function AddClock(name As String, id As String, biometrics As Integer) As General.Clock
        ' The database is initialised before each clock is added.
        General.InitDB()
        Dim clk As New General.Clock
        General.defaultClockVal(clk)
        clk.ClockID = id
        clk.ClockName = name
        ' stage.Clock is given the id and dials in with serial "SN-" & id, so this record's
        ' ClockID and serial match the connecting clock.
        clk.ClockSerial = "SN-" & id
        clk.CommType = "E"
        clk.Biometrics = biometrics
        General.AddNewClockDBRecord(clk, True, False)
        Return clk
    End Function

    Private Shared Function Status(form As MainForm, clockName As String) As String
        Menu(form, "Advanced Settings", "Timeclock Status")
        Dim names = CType(Ctl(form, "cboASWorkClockName"), ComboBox)
        names.SelectedIndex = names.Items.IndexOf(clockName)
        ' No message box may appear. The status is read from the label after Next.
        Assert.Empty(Answering(Sub() Click(Ctl(form, "btnASWorkNext"))))
        Return Ctl(form, "lblTimeclockStatus").Text
    End Function

    <Fact>
    Public Sub TimeclockStatus_ShowsTheClockOnline_AndOfflineOnceDisconnected()
        AddClock("Gate", "ADVST01", 0)
        stage.Clock("ADVST01")
        Using form = Shown()
            Assert.Equal("Clock 'Gate' is Online.", Status(form, "Gate"))
            ' Disconnects the Ethernet engine's clocks, so the second status visit reports
            ' Offline.
            Assert.True(General.DisconnectIxnoNorClocks(General.strEthernetEngineName))
            Assert.Equal("Clock 'Gate' is Offline.", Status(form, "Gate"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateFirmware_SendsTheChosenFileToTheChosenClock()
        AddClock("Lobby", "ADVFW01", 0)
        stage.Clock("ADVFW01")
        ' The file is picked in the firmware folder beside the program, where the dialog opens.
        Directory.CreateDirectory(General.firmwareLoc)
        Dim firmware = Path.Combine(General.firmwareLoc, "firmware.dld")
        File.WriteAllLines(firmware, {"FW0001 first block", "FW0002 second block"})
        Try
            Using form = Shown()
                Menu(form, "Advanced Settings", "Update Firmware")
                Dim names = CType(Ctl(form, "cboASWorkClockName"), ComboBox)
                names.SelectedIndex = names.Items.IndexOf("Lobby")
                ' The job must end with exactly one message box, which reports success.
                Assert.Equal({"Update transmission successful"}, Answering(Sub() Click(Ctl(form, "btnASWorkNext")), firmware).ToArray)
            End Using
        Finally
            ' The firmware folder is removed even when the job or an assertion fails.
            Directory.Delete(General.firmwareLoc, True)
        End Try
        ' Each line of the file must reach the clock, and the clock process writes what it
        ' receives to the shared log.
        Assert.Contains("command FW0001 first block", stage.Log)
        Assert.Contains("command FW0002 second block", stage.Log)
    End Sub

    <Fact>
    Public Sub ManageEnrollments_DeleteAll_IsStored_AndUpdateSendsItToTheBiometricClocks()
        ' The enrollment database is rebuilt with two badges on clock ADVEN01.
        File.Delete(ManageEnrollments.enrollmentDBPath)
        Try
            Using con As New SQLiteConnection("Data Source=" & ManageEnrollments.enrollmentDBPath)
                con.Open()
                Using cmd = con.CreateCommand
                    cmd.CommandText = "CREATE TABLE Enrollments(BadgeID TEXT PRIMARY KEY, ClockID TEXT, AllowPINEntry TEXT, DeleteBadge TEXT, Pending INTEGER);" &
                        "INSERT INTO Enrollments VALUES ('000101', 'ADVEN01', 'True', 'False', 0), ('000102', 'ADVEN01', 'False', 'False', 0)"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' listNewClocks is shared state, so it is cleared before the clocks are added.
            ManageEnrollments.listNewClocks.Clear()
            ' two biometric clocks: each is sent the pending changes
            AddClock("Plant", "ADVEN01", 1)
            stage.Clock("ADVEN01")
            AddClock("Yard", "ADVEN02", 1)
            stage.Clock("ADVEN02")
            Using form = Shown()
                Menu(form, "Advanced Settings", "Manage Enrollments")
                Dim grid = CType(Ctl(form, "dgvManageEnroll"), DataGridView)
                Dim update = Ctl(form, "btnUpdateTCEnrollments")
                Assert.Equal(2, grid.Rows.Count)
                Assert.False(update.Enabled)
                ' Ticking Delete All sets the third cell of every row, which enables Update.
                Click(Ctl(form, "cboDeleteAll"))
                Assert.True(grid.Rows.Cast(Of DataGridViewRow).All(Function(r) CBool(r.Cells(2).Value)))
                Assert.True(update.Enabled)
                ' After the update, the grid is emptied.
                Assert.Equal({"Enrollment updates sent to the timeclocks."}, Answering(Sub() Click(update)).ToArray)
                Assert.Equal(0, grid.Rows.Count)
            End Using
            ' Each badge's command appears twice, once for each of the two biometric clocks.
            Assert.Equal(2, Regex.Matches(stage.Log, Regex.Escape("command L10C00|000101|1|1|0")).Count)
            Assert.Equal(2, Regex.Matches(stage.Log, Regex.Escape("command L10C00|000102|0|1|0")).Count)
            Using con As New SQLiteConnection("Data Source=" & ManageEnrollments.enrollmentDBPath)
                con.Open()
                Using cmd = con.CreateCommand
                    cmd.CommandText = "SELECT COUNT(*) FROM Enrollments"
                    ' The rows are removed from the database after they are sent.
                    Assert.Equal(0L, CLng(cmd.ExecuteScalar()))
                End Using
            End Using
        Finally
            File.Delete(ManageEnrollments.enrollmentDBPath)
        End Try
    End Sub
End Class

''' <summary>
''' Configure AEE / AES: the engine paths go to the settings and to the engines over WCF, and the
''' engines stop and start. A service of its own: an engine whose settings came through WCF has the
''' defaults of the settings WCF does not carry (a 15 s read timeout, slow for the stand-in clocks).
''' </summary>
<Collection("Program folder")>
Public Class EngineScreensTests
    Implements IClassFixture(Of AdvancedStage)

    Private ReadOnly stage As AdvancedStage

    Public Sub New(stage As AdvancedStage)
        Me.stage = stage
    End Sub

    Private Shared Sub WaitForState(engine As String, state As GalveLor.EngineStateType)
        ' Polls the engine state for up to 60 s, naming the engine and the state in the failure
        ' message.
        Assert.True(AdvancedStage.WaitFor(Function() General.GetIxnoNorEngineInfo(engine).State = state, 60), engine & " not " & state.ToString)
    End Sub

    <Fact>
    Public Sub EnginePaths_AreSavedToTheSettingsAndTheStoppedEngine_CancelRestoresThem_AndStartStopWork()
        Using form = Shown()
            Menu(form, "Advanced Settings", "Configure AEE")
            Dim events = Ctl(form, "txtAEEEventPath")
            Dim oldEvents = events.Text
            ' Configuration 0 is the Ethernet engine's and configuration 1 is the serial engine's,
            ' as the cast at 525 shows.
            Assert.Equal(General.GetIxnoNorConfiguration(0).EventPath, oldEvents)
            Dim stopAEE = Ctl(form, "btnStopAEE")
            Assert.Equal("Stop Engine", stopAEE.Text)

            ' A running engine keeps its paths.
            Dim newEvents = Path.Combine(stage.Dir, "eng", "Ethernet", "Events2")
            events.Text = newEvents
            ' The running engine refuses the change, and neither the engine nor the settings take
            ' the new path.
            Assert.Equal({"Unable to set the Ethernet engine configuration. Stop the engine and try again."},
                         Answering(Sub() Click(Ctl(form, "btnConfigureAEEOK"))).ToArray)
            Assert.Equal(oldEvents, General.GetIxnoNorConfiguration(0).EventPath)
            Assert.Equal(oldEvents, IXVINOR.Settings.Default.AEEEventPath)
            ' Cancel puts the screen's path back to the engine's path.
            Click(Ctl(form, "btnConfigureAEECancel"))
            Assert.Equal(oldEvents, events.Text)

            ' The same button stops the engine and then starts it again.
            Assert.Equal({"Ethernet Engine Stopped"}, Answering(Sub() Click(stopAEE)).ToArray)
            WaitForState(General.strEthernetEngineName, GalveLor.EngineStateType.STOPPED)
            events.Text = newEvents
            ' With the engine stopped, OK stores the path in both the settings and the engine
            ' without a message box.
            Click(Ctl(form, "btnConfigureAEEOK"))
            Assert.Equal(newEvents, IXVINOR.Settings.Default.AEEEventPath)
            Assert.Equal(newEvents, General.GetIxnoNorConfiguration(0).EventPath)
            Assert.Equal({"Ethernet Engine Started"}, Answering(Sub() Click(stopAEE)).ToArray)
            WaitForState(General.strEthernetEngineName, GalveLor.EngineStateType.RUNNING)

            Menu(form, "Advanced Settings", "Configure AES")
            Dim modem = Ctl(form, "txtAESModemScripts")
            ' The serial engine may outlast the service's wait for it to stop; Stop then finds it stopped.
            Dim stopped = Answering(Sub() Click(Ctl(form, "btnStopAES")))
            WaitForState(General.strSerialEngineName, GalveLor.EngineStateType.STOPPED)
            ' If the first click showed no box, the second click is the one that reports the
            ' engine stopped.
            If stopped.Count = 0 Then stopped = Answering(Sub() Click(Ctl(form, "btnStopAES")))
            Assert.Equal({"Serial Engine Stopped"}, stopped.ToArray)
            Dim newModem = Path.Combine(stage.Dir, "eng", "Serial", "Modem2")
            modem.Text = newModem
            Click(Ctl(form, "btnConfigureAESOK"))
            Assert.Equal(newModem, IXVINOR.Settings.Default.AESModemScripts)
            Assert.Equal(newModem, CType(General.GetIxnoNorConfiguration(1), GalveLor.IxnoNorSerialConfig).ModemScriptPath)
            ' The engine must report RUNNING again before the test ends, so the shared stage is
            ' left with both engines up for the next test.
            Assert.Equal({"Serial Engine Started"}, Answering(Sub() Click(Ctl(form, "btnStopAES"))).ToArray)
            WaitForState(General.strSerialEngineName, GalveLor.EngineStateType.RUNNING)
        End Using
    End Sub
End Class
