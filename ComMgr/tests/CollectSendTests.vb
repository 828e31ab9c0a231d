' Runs the program's collect and send inside the test runner's folder, against the shared payroll
' stage. ProgramFolder empties and rebuilds that folder (clock database, Files tree, log, flag
' file) and adds clock records. It also drives the UI by reflection, invoking OnClick and reading
' controls by property name. Answering runs an action while a timer closes each message box it
' opens, keeping the box's text, and fills in the clock-selection form. Each test is built the
' same way: the constructor resets the folder before adding the two clocks; the test sends punches
' through the stage, runs a send and looks up the upload by its confirmation number; Dispose
' clears the engine's data files and the shared selection.
Imports System.Reflection

''' <summary>
''' The test runner's folder as the program folder of IXVINOR (Application.StartupPath): its clock
''' database, Files tree (made by the installer on Windows) and log.
''' </summary>
Public Module ProgramFolder
    Public Sub Clean()
        File.Delete(General.GetDBSource())
        File.Delete(ManageEnrollments.enrollmentDBPath)
        File.Delete(General.logFile)
        File.Delete(General.schedCommErrNotifyFlagFile)
        ' File.Delete ignores a missing file, but Directory.Delete throws on a missing folder,
        ' hence the Exists check.
        For Each d In {General.appPath & General.strFiles, General.languagePath}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
    End Sub

    Public Sub Reset()
        Clean()
        For Each d In {General.strRawPunch, "\Files\ToADP\", General.strArchiveRawPunch, General.strArchiveToPRIRORIO, General.strArchiveDB}
            Directory.CreateDirectory(General.appPath & d)
        Next
        For Each ico In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files"), "*.ico")
            File.Copy(ico, Path.Combine(General.filesDir, Path.GetFileName(ico)))
        Next
        ' Runs last, so the database is created in the freshly emptied folder; the test requires a
        ' result of 0.
        Assert.Equal(0, General.InitDB())
    End Sub

    Public Sub AddClock(id As String, name As String, deptLength As Integer, jobLength As Integer, proximityCardFile As String)
        Dim clk As New General.Clock
        General.defaultClockVal(clk)
        clk.ClockID = id
        clk.ClockName = name
        ' The serial matches the serial=SN-<name> that the stage's clocks report.
        clk.ClockSerial = "SN-" & id
        clk.CommType = "E"
        clk.DeptLength = deptLength
        clk.JobLength = jobLength
        clk.ProximityCardFile = proximityCardFile
        Assert.Equal(1, General.AddNewClockDBRecord(clk, True, False))
    End Sub

    ''' <summary>
    ''' Runs action while answering the dialogs it opens: each message box's text is kept and the
    ''' box closed; a frmSelectClocks gets pick applied, then OK.
    ''' </summary>
    Public Function Answering(action As Action, Optional pick As Action(Of frmSelectClocks) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        ' The timer ticks on the test thread, so its handler runs only while the action pumps
        ' messages, as Click's DoEvents and every modal box do; Using stops the timer once the
        ' action returns.
        Using t As New Timer With {.Interval = 250}
            AddHandler t.Tick, Sub()
                                   ' Copied to a list because closing a box removes it from
                                   ' OpenForms during the loop.
                                   For Each f In Application.OpenForms.Cast(Of Form).ToList
                                       If f.GetType.Name = "MessageBoxForm" Then
                                           ' The box's type is not public, so it is matched by
                                           ' type name and its text is read from a non-public
                                           ' field.
                                           texts.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                           f.Close()
                                       ElseIf TypeOf f Is frmSelectClocks AndAlso pick IsNot Nothing Then
                                           Dim sel = DirectCast(f, frmSelectClocks)
                                           pick(sel)
                                           ' Cleared so that later ticks, while the form is still
                                           ' open, neither apply the pick again nor queue a second
                                           ' OK.
                                           pick = Nothing
                                           ' OK runs the send, which opens its own message box: after this tick.
                                           Dim ok = DirectCast(sel.Controls("btnSelectClocksOK"), Button)
                                           sel.BeginInvoke(New Action(AddressOf ok.PerformClick))
                                       End If
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
        Return texts
    End Function

    Public Function Ctl(form As MainForm, name As String) As Control
        ' Finds a MainForm control by property name, public or not.
        Return CType(GetType(MainForm).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(form), Control)
    End Function

    Public Sub Click(c As Control)
        ' Calls the protected OnClick so that any control, a LinkLabel included, raises Click;
        ' DoEvents then runs what the click queued.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
        Application.DoEvents()
    End Sub
End Module

''' <summary>
''' Collect/Send run by IXVINOR itself, against the stage's service, clocks and payroll host.
''' </summary>
<Collection("Payroll stage")>
Public Class CollectSendTests
    Implements IDisposable

    Private ReadOnly stage As PayrollStage
    ''' <summary>
    ''' ASCII record separator, the field delimiter in the clock data file this file writes by hand.
    ''' </summary>
    Private Shared ReadOnly RS As String = ChrW(&H1E)

    Public Sub New(s As PayrollStage)
        stage = s
        ' The folder is rebuilt for every test; the two clocks differ in department and job
        ' lengths, and only Gate has a proximity card file.
        ProgramFolder.Reset()
        ProgramFolder.AddClock("DOCK2", "Dock", 4, 3, "")
        ProgramFolder.AddClock("GATE2", "Gate", 6, 5, "prox.txt")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Empties the engine's data folder so files from this test, picked or not, are not
        ' collected by the next test.
        For Each f In Directory.GetFiles(stage.DataDir)
            File.Delete(f)
        Next
        ProgramFolder.Clean()
        ' selectedClocks is shared state, so resetting it keeps one test's pick from reaching the
        ' next.
        General.selectedClocks = New List(Of String)
    End Sub

    <Fact>
    Public Sub CollectSend_FromTheMainWindow_SendsTheClocksPickedInSelectClocks()
        stage.Clock("DOCK2", "PN00 240305083000|IN   K0123456789|**SC**")
        ' Gate's punches are not picked and stay with the engine.
        Dim gateFile = Path.Combine(stage.DataDir, "GATE2_05Mar24.dat")
        ' Written straight into the engine's data folder in its record format, with RS between
        ' fields.
        File.WriteAllText(gateFile, "\A!" & ChrW(&H1D) & "PN00 240305090000" & RS & "IN   K0987654321" & RS & "**SC**" & RS & vbCrLf)
        ' A comm-error flag that the successful send below is expected to delete.
        File.WriteAllText(General.schedCommErrNotifyFlagFile, "")
        Dim listed As String() = Nothing

        ' frmSelectClocks goes on in MainForm's default instance, the program's startup form.
        Dim forms = GetType(MainForm).Assembly.GetType("IXVINOR.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Using form = CType(forms.GetType.GetProperty("MainForm").GetValue(forms), MainForm)
            form.Show()
            Application.DoEvents()
            ' With the payroll host down the send fails and the comm-problem icon blinks.
            stage.StopHost()
            Try
                Assert.Equal({"Error with Clock Communications or Punch Transmit; check log."},
                             Answering(Sub() Click(Ctl(form, "btnCollectSend")), Sub(sel) DirectCast(sel.Controls("pnlClockList").Controls("Dock"), CheckBox).Checked = True))
            Finally
                ' Restarts the host even when the assertion fails, so later tests in the
                ' collection still have it.
                stage.StartHost()
            End Try
            Assert.True(form.NotifyIconCommProblem.Visible)
            Assert.True(CType(GetType(MainForm).GetProperty("NotifyIconTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Timer).Enabled)

            ' The retry records the listed clock names and again picks only Dock.
            Dim texts = Answering(Sub() Click(Ctl(form, "btnCollectSend")),
                                  Sub(sel)
                                      Dim boxes = sel.Controls("pnlClockList").Controls.OfType(Of CheckBox)
                                      listed = boxes.Select(Function(c) c.Text).ToArray
                                      boxes.Single(Function(c) c.Name = "Dock").Checked = True
                                  End Sub)

            Assert.Equal({"Dock", "Gate"}, listed)
            Dim shown = Assert.Single(texts)
            Assert.StartsWith("Punch transmit successful. Confirmation number = ", shown)
            ' The confirmation number is the text after '=' in the success box, and Received is
            ' keyed by it.
            Dim sent = stage.Received(shown.Split("="c)(1).Trim)
            ' Worked example: punch time 240305083000 becomes 03/05/2024 08:30:00, and badge
            ' K0123456789 becomes 123456789.
            Assert.Contains("03/05/2024 08:30:00,DOCK2,123456789,SC,,,", sent)
            Assert.DoesNotContain("GATE2", sent)
            Assert.True(File.Exists(gateFile))
            ' Success removes the flag and hides the comm-problem icon left by the failed send.
            Assert.False(File.Exists(General.schedCommErrNotifyFlagFile))
            Assert.False(form.NotifyIconCommProblem.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub PunchLines_BecomePayrollLines_InEachForm_AsTheClocksSettingsSay()
        ' Dock: no proximity card file (G and W badges keep their last 5 digits), dept 4, job 3;
        ' Gate: a proximity card file, dept 6, job 5. Tips and receipts carry a business date and
        ' an amount; receipts take the badge of the last tips line.
        Dim punches = {"PN00 240305083000|IN   K0123456789|**SC**",
                       "PN00 240305120000|LUNCHG0123456789|**LP**",
                       "PN00 240305130000|TR   W0123456789|**TR4**|**DEPT**       004217|**JOB**       00755",
                       "PN00 240305170000|TIPS K0123456789|**TIPS**|**DATE**         030524|**AMT**       0001250",
                       "PN00 240305170100|GR   K0123456789|**GRRCPTS**|**DATE**         030524|**AMT**       000098765"}
        stage.Clock("DOCK2", punches)
        stage.Clock("GATE2", punches)
        General.InitMySettings()
        ' With no selection, the send covers every clock, as the expected lines for both Dock and
        ' Gate show.
        General.selectedClocks = Nothing
        Dim sentBefore = stage.Received.Count

        Dim punchesSent As Boolean, result As Integer
        ' No message box may open during this send.
        Assert.Empty(Answering(Sub() result = General.SendADP(punchesSent)))

        ' If the result is not 0, the log becomes the failure message.
        Assert.True(result = 0, File.ReadAllText(General.logFile))
        Assert.True(punchesSent)
        Assert.Equal(sentBefore + 1, stage.Received.Count)
        ' Each clock's file is sorted on its own: business dates (MMDDYY) before punch times.
        Dim sent = stage.Received(General.myConf)
        Assert.StartsWith("PUNCHTIME,DCTADDRESS,BADGE,TIMEPUNCHCODE,DEFINEDFIELD11,DEFINEDFIELD16,DEFINEDFIELD17" & Environment.NewLine, sent)
        ' Worked example for Dock: DEPT 004217 cut to 4 characters is 0042, and JOB 00755 cut to 3
        ' is 007. The G and W badges 0123456789 become 000056789. TIPS date 030524 gives
        ' 03/05/2024 00:00:00, with 0001250 in the fifth column.
        Assert.Contains(String.Join(Environment.NewLine, {"03/05/2024 00:00:00,DOCK2,123456789,TIPS,0001250,,",
                                             "03/05/2024 00:00:00,DOCK2,123456789,GRRCPTS,000098765,,",
                                             "03/05/2024 08:30:00,DOCK2,123456789,SC,,,",
                                             "03/05/2024 12:00:00,DOCK2,000056789,LP,,,",
                                             "03/05/2024 13:00:00,DOCK2,000056789,TR4,,0042,007"}) & Environment.NewLine, sent)
        Assert.Contains(String.Join(Environment.NewLine, {"03/05/2024 00:00:00,GATE2,123456789,TIPS,0001250,,",
                                             "03/05/2024 00:00:00,GATE2,123456789,GRRCPTS,000098765,,",
                                             "03/05/2024 08:30:00,GATE2,123456789,SC,,,",
                                             "03/05/2024 12:00:00,GATE2,123456789,LP,,,",
                                             "03/05/2024 13:00:00,GATE2,123456789,TR4,,004217,00755"}) & Environment.NewLine, sent)
        ' One header plus five lines for each clock gives 11.
        Assert.Equal(11, sent.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub ThisPC_IsRegisteredAndUnregisteredWithThePayrollHost_FromAdvancedSettings()
        ' The host keeps registered machine names one per line in registered.txt.
        Dim registered = Function() File.Exists(Path.Combine(stage.HostDir, "registered.txt")) AndAlso
                             File.ReadAllLines(Path.Combine(stage.HostDir, "registered.txt")).Contains(Environment.MachineName)
        Using form As New MainForm
            form.Show()
            Application.DoEvents()
            ' Opens the Advanced Settings submenu and then the host page.
            Click(form.Controls.OfType(Of LinkLabel)().First(Function(l) l.Text = "Advanced Settings"))
            Click(Ctl(form, "pnlSubMenu").Controls.OfType(Of Button)().First(Function(b) b.Text = "Configure PRIRORIO Host"))

            Assert.Equal({"Register with PRIRORIO successful"}, Answering(Sub() Click(Ctl(form, "btnRegisterPRIRORIOHost"))))
            Assert.True(registered())
            Assert.Equal({"UnRegister with PRIRORIO successful"}, Answering(Sub() Click(Ctl(form, "btnUnregisterPRIRORIOHost"))))
            Assert.False(registered())
            ' The host knows this PC no more and refuses.
            Assert.Equal({"UnRegister failed."}, Answering(Sub() Click(Ctl(form, "btnUnregisterPRIRORIOHost"))))
        End Using
    End Sub
End Class
