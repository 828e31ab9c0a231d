''' <summary>
''' Home's step pictures, the Timeclock Setup screens and Cloud Upgrade, through the real main
''' window (FormDriver drives it); no service is needed.
''' </summary>
<Collection("Program folder")>
Public Class TimeclockScreensTests
    Implements IDisposable

    Public Sub New()
        DatabaseTests.Cleanup()
        ' Cleanup removes more than the database, so the archive folder is made again; clock
        ' writes copy the database there before changing it.
        Directory.CreateDirectory(General.appPath & General.strArchiveDB)
        For Each f In Directory.GetFiles(Path.Combine(AdvancedStage.Bin, "Files"))
            ' Copied with overwrite, so a template rewritten by the Update Clock test (which edits
            ' the *.dld files in filesDir) is replaced by the build's own copy.
            File.Copy(f, Path.Combine(General.filesDir, Path.GetFileName(f)), True)
        Next
        ' InitDB runs after the templates are copied, giving each test an empty clock table.
        General.InitDB()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DatabaseTests.Cleanup()
    End Sub

    ''' <summary>
    ''' The serial is "SN-" plus the ID. For example, NewClock("Yard", "CU000002") gets SN-CU000002,
    ''' which the Cloud Upgrade test later reads from its label and the copied grid text.
    ''' </summary>
    Friend Shared Function NewClock(name As String, id As String) As General.Clock
        Dim clk As New General.Clock
        General.defaultClockVal(clk)
        clk.ClockID = id
        clk.ClockName = name
        clk.ClockSerial = "SN-" & id
        clk.CommType = "E"
        Return clk
    End Function

    ''' <summary>
    ''' The list is reloaded before each lookup so that changes written through the form are seen.
    ''' Exactly one match by name must exist.
    ''' </summary>
    Friend Shared Function Stored(name As String) As General.Clock
        Dim clk As New General.Clock
        General.GetClockDBList()
        Assert.Equal(1, General.GetClock(name, "Name", clk))
        Return clk
    End Function

    Private Shared Sub SubMenu(form As MainForm, entry As String)
        ' Sub-menu buttons have no fixed names here, so they are found by caption on pnlSubMenu.
        Click(Ctl(form, "pnlSubMenu").Controls.OfType(Of Button)().First(Function(b) b.Text = entry))
    End Sub

    Private Shared Function Checked(form As MainForm, name As String) As Boolean
        Return CType(Ctl(form, name), RadioButton).Checked
    End Function

    <Fact>
    Public Sub HomeStepPictures_OpenTheirScreens()
        Using form = Shown()
            ' Each Home picture is paired with the screen it should open. Home is reopened for
            ' every pair, because a picture click leaves Home hidden.
            For Each pair In {({"pbxStep1", "pnlTimeclockConnections"}), ({"pbxStep2", "pnlTimeclockSetup"}), ({"pbxStep3", "pnlCollSchedule"}), ({"pbxStep4", "pnlRegisterClock"})}
                Menu(form, "Home")
                Click(Ctl(form, pair(0)))
                Assert.True(Ctl(form, pair(1)).Visible, pair(0))
                Assert.False(Ctl(form, "pnlStartup").Visible, pair(0))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TimeclockSetup_SubScreensShowTheSelectedClock_AndStoreChanges()
        ' Plain keeps every default, so switching to it at the end shows that the screens reload
        ' rather than keep Kitchen's values.
        General.AddNewClockDBRecord(NewClock("Plain", "TS000001"), True, False)
        Dim kitchen = NewClock("Kitchen", "TS000002")
        kitchen.DateFormat = 1 : kitchen.TimeFormat = 1 : kitchen.TimeZone = "Europe/Paris" : kitchen.Password = "12345"
        ' The message is 60 characters in three 20-character lines. HELLO and WORLD are centred in
        ' the first two (7 spaces before, 8 after), and the third line is blank.
        kitchen.WelcomeMessage = Space(7) & "HELLO" & Space(15) & "WORLD" & Space(28)
        kitchen.LunchKey = 1 : kitchen.TransfersKey = 1 : kitchen.TransfersJob = 1 : kitchen.JobLength = 5
        kitchen.TipsAndGR = 1 : kitchen.TipsOnly = 1 : kitchen.CurrencySymbol = General.curEuro
        kitchen.LastPunch = 1 : kitchen.PinEntry = 0 : kitchen.RepunchInterval = 7
        General.AddNewClockDBRecord(kitchen, True, False)
        Using form = Shown()
            Menu(form, "Timeclock Setup")
            Dim clocks = CType(Ctl(form, "cboTSClockName"), ComboBox)
            ' Setting SelectedIndex raises the combo's selection events. DoEvents lets anything
            ' they queued run before the checks.
            clocks.SelectedIndex = clocks.Items.IndexOf("Kitchen")
            Application.DoEvents()

            ' Basic Setup opens with the clock.
            Assert.True(Ctl(form, "pnlBasicSetup").Visible, "basic")
            Assert.True(Checked(form, "rdoEuropeanFormat") And Checked(form, "rdoTimeFormat24"), "formats")
            Assert.Equal("Europe/Paris", Ctl(form, "cboTimeZone").Text)
            Assert.Equal("12345", Ctl(form, "txtNewPassword").Text)
            ' A radio click stores at once, with no OK. The US format is stored as 0, against
            ' Kitchen's 1.
            Click(Ctl(form, "rdoUSFormat"))
            Assert.Equal(0, Stored("Kitchen").DateFormat)

            SubMenu(form, "Welcome Message")
            ' Each box shows its line with the padding trimmed. The blank third line gives an
            ' empty box.
            Assert.Equal({"HELLO", "WORLD", ""}, {Ctl(form, "txtWelcomeMessage").Text, Ctl(form, "txtWelcomeMessage1").Text, Ctl(form, "txtWelcomeMessage2").Text})
            Ctl(form, "txtWelcomeMessage2").Text = "BYE"
            ' OK shows a message box, so the click goes through Answering.
            Answering(Sub() Click(Ctl(form, "btnWelcomeOK")))
            ' The stored text is padded back to 60 characters, and BYE is centred with the odd
            ' space on the right. 20 minus 3 leaves 17, split as 8 before and 9 after, so WORLD's
            ' line ends in 8 spaces and the third line starts with 8 more (16 in a row).
            Assert.Equal(Space(7) & "HELLO" & Space(15) & "WORLD" & Space(16) & "BYE" & Space(9), Stored("Kitchen").WelcomeMessage)

            SubMenu(form, "Lunch Key")
            Assert.True(Checked(form, "rdoLunchKeyEnable"))
            Click(Ctl(form, "rdoLunchKeyDisable"))
            ' The disable click alone rewrites the record.
            Assert.Equal(0, Stored("Kitchen").LunchKey)

            SubMenu(form, "Transfers")
            Assert.True(Checked(form, "rdoTransfersEnabled") And Checked(form, "rdoTransferJob"))
            ' Kitchen's JobLength of 5 appears as " 5", with a leading space.
            Assert.Equal(" 5", Ctl(form, "cboTransferJob").Text)
            Click(Ctl(form, "rdoTransfersDisabled"))
            ' Turning transfers off hides the transfer type choices and stores 0 for the key.
            Assert.False(Ctl(form, "pnlTransferType").Visible)
            Assert.Equal(0, Stored("Kitchen").TransfersKey)

            SubMenu(form, "Tips / Receipts")
            Assert.True(Checked(form, "rdoTandGREnable") And Checked(form, "rdoTips") And Checked(form, "rdoTandGREuro"))
            Click(Ctl(form, "rdoTandGRDisable"))
            ' The currency choices hide with tips off, as the transfer type did.
            Assert.False(Ctl(form, "pnlCurrencyType").Visible)
            Assert.Equal(0, Stored("Kitchen").TipsAndGR)

            SubMenu(form, "Punch Setup")
            Assert.True(Checked(form, "rdoLastPunchEnable") And Checked(form, "rdoDisablePinEntry"))
            Dim repunch = CType(Ctl(form, "nudRepunchInterval"), NumericUpDown)
            ' NumericUpDown.Value is a Decimal, hence 7D.
            Assert.Equal(7D, repunch.Value)
            ' Setting Value stores immediately; no OK is involved.
            repunch.Value = 12
            Assert.Equal(12, Stored("Kitchen").RepunchInterval)

            ' Another clock shows its own values.
            clocks.SelectedIndex = clocks.Items.IndexOf("Plain")
            ' The new selection refreshes the Basic Setup page: US format, 12-hour time and the
            ' default zone come from Plain's record.
            Application.DoEvents()
            Assert.True(Checked(form, "rdoUSFormat") And Checked(form, "rdoTimeFormat12"))
            Assert.Equal(General.defTimeZone, Ctl(form, "cboTimeZone").Text)
            SubMenu(form, "Lunch Key")
            ' The sub-pages reload too: Plain's lunch key shows as disabled.
            Assert.True(Checked(form, "rdoLunchKeyDisable"))
        End Using
    End Sub

    <Fact>
    Public Sub CloudUpgrade_ListsAndCopiesTheClocks_AndStoresTheRefusedRegistration()
        ' Two records give the grid a known order and give the clipboard text two rows.
        General.AddNewClockDBRecord(NewClock("Dock", "CU000001"), True, False)
        General.AddNewClockDBRecord(NewClock("Yard", "CU000002"), True, False)
        Const port As Integer = 47941
        Dim savedUrl = IXVINOR.Settings.Default.PRIRORIOCloudUpgradeURL
        ' The upgrade URL setting points at a local HTTP server run by the Python script below on
        ' this port. The old value comes back in Finally.
        IXVINOR.Settings.Default.PRIRORIOCloudUpgradeURL = "http://localhost:" & port & "/clockupgrade"
        ' Output streams are redirected so the server's console output does not mix with the test
        ' run's.
        Dim server = Process.Start(New ProcessStartInfo("python3", Path.Combine(AdvancedStage.Bin, "..", "stubs", "CloudUpgrade", "cloud_upgrade.py") & " " & port) With {
                                   .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Try
            Using form = Shown()
                Menu(form, "Cloud Upgrade", "View Timeclocks")
                Dim grid = CType(Ctl(form, "dgvClockList"), DataGridView)
                ' The grid's first column holds the clock names, Dock before Yard.
                Assert.Equal({"Dock", "Yard"}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)).ToArray)
                Click(Ctl(form, "btnClockCopyPasteButton"))
                ' The copy button puts a tab-separated table with a header row on the clipboard.
                Assert.Contains("Timeclock" & vbTab & "Serial Number" & vbTab & "Cloud ID", Clipboard.GetText())
                Assert.Contains("Dock" & vbTab & "SN-CU000001", Clipboard.GetText())
                Click(Ctl(form, "btnRegTcNext"))
                Assert.True(Ctl(form, "pnlRegisterClock").Visible)

                Dim register = Ctl(form, "BtnRegisterClock")
                Dim clocks = CType(Ctl(form, "cboCloudSelectedClock"), ComboBox)
                clocks.SelectedIndex = clocks.Items.IndexOf("Yard")
                ' Picking a clock shows its stored serial.
                Assert.Equal("SN-CU000002", Ctl(form, "LblClockSerialNumber").Text)
                ' Register is checked before each box is filled, so it must stay off until the
                ' cloud ID and both halves of the registration code all have text.
                For Each box In {({"TxtCloudID", "ACME42"}), ({"TxtRegistrationCodeA", "1234"}), ({"TxtRegistrationCodeB", "5678"})}
                    Assert.False(register.Enabled, box(0))
                    Ctl(form, box(0)).Text = box(1)
                Next
                Assert.True(register.Enabled)
                ' A cloud ID of one space switches Register off again, so whitespace alone does
                ' not count as an entry.
                Ctl(form, "TxtCloudID").Text = " "
                Assert.False(register.Enabled)
                Ctl(form, "TxtCloudID").Text = "ACME42"

                ' Polls until a TCP connect to the port succeeds, so Register is not clicked
                ' before the Python process listens.
                Assert.True(AdvancedStage.WaitFor(Function()
                                                      Try
                                                          Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                                                              Return True
                                                          End Using
                                                      Catch ex As Net.Sockets.SocketException
                                                          Return False
                                                      End Try
                                                  End Function, 20), "stand-in not up")
                ' The server's refusal text is shown in the status label and stored with the
                ' clock.
                Click(register)
                Dim refusal = "Registration refused: clock SN-CU000002 was not registered to cloud ID ACME42 (this registration server is a stand-in)."
                Assert.Equal(refusal, Ctl(form, "LblCloudRegStatus").Text)
                Dim clk = Stored("Yard")
                ' A refused registration leaves CloudMigrated at "N". The code halves are stored
                ' joined by a hyphen: 1234 and 5678 give "1234-5678".
                Assert.Equal({"N", refusal, "ACME42", "1234-5678"}, {clk.CloudMigrated, clk.CloudResponseMessage, clk.CloudID, clk.CloudRegCode})
            End Using
        Finally
            ' The server is stopped even when an assertion fails, and WaitForExit lets it end
            ' before the setting is restored.
            server.Kill()
            server.WaitForExit()
            IXVINOR.Settings.Default.PRIRORIOCloudUpgradeURL = savedUrl
        End Try
    End Sub

    <Fact>
    Public Sub SendDownload_WithAnUnreadableAuxiliaryScript_SendsNothingAndFails()
        ' The direct connection script folder setting points at a fresh temporary folder with a
        ' Problem subfolder. The auxiliary script named below is never created.
        Dim saved = IXVINOR.Settings.Default.AESDirConScripts
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "DirScripts_" & Guid.NewGuid.ToString("N"))).FullName
        Directory.CreateDirectory(Path.Combine(dir, "Problem"))
        IXVINOR.Settings.Default.AESDirConScripts = dir
        Try
            Dim clk = NewClock("Serial", "TS000009")
            ' "D" is the type the direct connection stores, as the Back clock shows in the
            ' connection test.
            clk.CommType = "D"
            Dim args As New General.ClockTaskArgs With {.clock = clk, .downloadFile = Path.Combine(dir, "setup.dld"), .auxFile = Path.Combine(dir, "missing.script")}
            File.WriteAllText(args.downloadFile, "")
            ' The send runs on a task, so a hang fails the test after 10 seconds instead of
            ' blocking it.
            Dim send = Task.Run(Function() General.SendDownloadBkGnd(args))
            ' The result must be -1, and no .sld file may appear in the folder, so nothing was
            ' handed on.
            Assert.True(send.Wait(10000) AndAlso send.Result = -1)
            Assert.Empty(Directory.GetFiles(dir, "*.sld"))
        Finally
            IXVINOR.Settings.Default.AESDirConScripts = saved
            ' The folder and its empty download file are removed even on failure.
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class

''' <summary>
''' AdvancedStage (the service in a program folder of these tests) with a stand-in clock on the
''' Ethernet engine and one on a pty that socat links to a /dev/ttyS* name, where the serial engine
''' finds it. Mono's SerialPort sets RTS with an ioctl that a pty refuses, so the service runs with
''' a Mono config whose dllmap gives that one native call (set_signal) a harmless stand-in.
''' </summary>
Public Class TimeclockStage
    Inherits AdvancedStage
    Implements IDisposable

    ''' <summary>
    ''' The device name is 28460 plus the process ID modulo 1000. For example, ID 4321 gives 321 and
    ''' /dev/ttyS28781, so runs whose IDs differ modulo 1000 don't share a link.
    ''' </summary>
    Public Shared ReadOnly SerialDevice As String = "/dev/ttyS" & (28460 + Process.GetCurrentProcess().Id Mod 1000)
    Private serialClock As Process

    ''' <summary>
    ''' This runs once, before the first instance. Its body runs before the base constructor, so
    ''' everything that constructor starts inherits MONO_CONFIG.
    ''' </summary>
    Shared Sub New()
        Dim config = Path.Combine(Path.GetTempPath(), "IXVINOR.Tests.mono.config")
        ' The copy of the system config gains a dllmap that sends MonoPosixHelper's set_signal to
        ' is_baud_rate_legal.
        File.WriteAllText(config, File.ReadAllText("/etc/mono/config").Replace("</configuration>",
            "<dllmap dll=""MonoPosixHelper""><dllentry dll=""libMonoPosixHelper.so"" name=""set_signal"" target=""is_baud_rate_legal""/></dllmap></configuration>"))
        Environment.SetEnvironmentVariable("MONO_CONFIG", config)
    End Sub

    Public Sub New()
        ' Cleared once the base constructor has run, so the clock process below, and anything
        ' started later, use the normal config.
        Environment.SetEnvironmentVariable("MONO_CONFIG", Nothing)
        Try
            ' The serial clock reads its identity from this file. The connection test expects its
            ' serial, SN-S1.
            Dim opts = Path.Combine(Dir, "serialclock.txt")
            File.WriteAllLines(opts, {"serial=SN-S1", "os=OS version V4.1", "product=6112R3", "aux=NONE", "mac=0011223344AB", "tz=UTC"})
            ' socat makes a pty, links it at SerialDevice, and runs TimeClock.exe in serial mode
            ' on the other end. raw and echo=0 pass bytes through unchanged.
            serialClock = Process.Start(New ProcessStartInfo("socat", "PTY,link=" & SerialDevice & ",raw,echo=0 ""EXEC:mono " & Path.Combine(Bin, "TimeClock.exe") & " serial @" & opts & """") With {
                                        .UseShellExecute = False, .RedirectStandardError = True})
            ' Redirected stderr is read asynchronously, so the child can't stall on a full pipe.
            serialClock.BeginErrorReadLine()
            ' The tests below expect an Ethernet clock with ID TC1 and serial SN-TC1 on the
            ' engine.
            Clock("TC1")
        Catch
            ' xunit disposes no fixture whose constructor failed.
            Dispose()
            ' The exception is rethrown after the processes are stopped, so the failure is still
            ' reported.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Overloads hides the base Dispose. The base is called last, after the serial clock is gone.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If serialClock IsNot Nothing AndAlso Not serialClock.HasExited Then
            ' socat ends its child clock when it is stopped.
            Process.Start("kill", "-TERM " & serialClock.Id).WaitForExit()
            serialClock.WaitForExit(10000)
        End If
        ' Removes the link name, in case socat left it behind.
        File.Delete(SerialDevice)
        MyBase.Dispose()
    End Sub
End Class

''' <summary>
''' Timeclock Connections and Update Clock with the engines of the service and stand-in clocks.
''' </summary>
<Collection("Program folder")>
Public Class TimeclockEngineTests
    Implements IClassFixture(Of TimeclockStage)

    ''' <summary>
    ''' One TimeclockStage is shared by all tests of this class, while the constructor runs again
    ''' for each test.
    ''' </summary>
    Private ReadOnly stage As TimeclockStage

    Public Sub New(stage As TimeclockStage)
        Me.stage = stage
        ' Each test gets a new empty database, but the same service and clocks.
        File.Delete(General.GetDBSource())
        General.InitDB()
    End Sub

    ''' <summary>Add mode with a name, then Next, its connection and serial number.</summary>
    Private Shared Sub Fill(form As MainForm, name As String, connection As String, serial As String, Optional port As String = "")
        ' Add is clicked only when Next is hidden. With no clocks, the screen already opens in add
        ' mode.
        If Not Ctl(form, "btnTCNext").Visible Then Click(Ctl(form, "btnTCAdd"))
        Ctl(form, "cboTCClockName").Text = name
        Click(Ctl(form, "btnTCNext"))
        Click(Ctl(form, connection))
        ' The serial box depends on the connection: Ethernet and direct each have their own.
        Ctl(form, If(connection = "rdoTCEthernet", "cbTCEthSerNum", "cbTCSerialSerNum")).Text = serial
        ' The port is set every time; for Ethernet it stays empty.
        Ctl(form, "txtTCPortNo").Text = port
    End Sub

    ''' <summary>Fill, then OK; returns the messages.</summary>
    Private Shared Function Add(form As MainForm, name As String, connection As String, serial As String, Optional port As String = "") As List(Of String)
        Fill(form, name, connection, serial, port)
        ' Returns the messages shown on save, so callers can compare the whole sequence.
        Return Answering(Sub() Click(Ctl(form, "btnTCSave")))
    End Function

    <Fact>
    Public Sub TimeclockConnections_AddsEthernetAndDirectClocks_ChangesAndDeletesThem_RefusingEmptyAndDuplicateNames()
        Using form = Shown()
            ' No clocks yet: the screen opens in add mode; Next comes with a name, then the
            ' connection, with the serial numbers the engine sees.
            Menu(form, "Timeclock Connections")
            ' With no clocks, the screen opens in add mode, so typing a name is enough to show
            ' Next.
            Ctl(form, "cboTCClockName").Text = "Front"
            Assert.True(Ctl(form, "btnTCNext").Visible)
            Click(Ctl(form, "btnTCNext"))
            Click(Ctl(form, "rdoTCEthernet"))
            ' The serial list offers what the Ethernet engine sees, including the clock the stage
            ' started.
            Assert.Contains("SN-TC1", CType(Ctl(form, "cbTCEthSerNum"), ComboBox).Items.Cast(Of String))
            Dim added = "Clock successfully added." & vbCrLf & "Please run Timeclock Setup to set up the clock."
            Assert.Equal({added}, Add(form, "Front", "rdoTCEthernet", "SN-TC1").ToArray)
            Dim front = TimeclockScreensTests.Stored("Front")
            ' The stored ID is the engine's TC1, found from the chosen serial.
            Assert.Equal({"TC1", "E", "SN-TC1"}, {front.ClockID, front.CommType, front.ClockSerial})

            ' The duplicate check ignores case: FRONT is refused because Front exists.
            Assert.Equal({"Duplicate Clock Name, Please re-enter"}, Add(form, "FRONT", "rdoTCEthernet", "SN-TC1").ToArray)
            Assert.Equal({"Clock Name cannot be blank"}, Answering(Sub() Click(Ctl(form, "btnTCSave"))).ToArray)
            ' Add shows the name prompt, which is no name: Next waits for one.
            Click(Ctl(form, "btnTCAdd"))
            Assert.Equal("<Enter Clock Name>", Ctl(form, "cboTCClockName").Text)
            ' Next stays disabled while the box holds the prompt text.
            Assert.False(Ctl(form, "btnTCNext").Enabled)

            ' A name emptied after Next gets the prompt back as the box is left; that is still no name.
            Fill(form, "Back", "rdoTCDirect", "SN-S1", TimeclockStage.SerialDevice)
            ' Back goes direct, on the pty link, with the serial clock's SN-S1.
            Dim nameBox = Ctl(form, "cboTCClockName")
            nameBox.Focus()
            nameBox.Text = ""
            Ctl(form, "btnTCSave").Focus()
            ' Leaving the emptied box puts the prompt back, and saving then counts it as no name.
            Assert.Equal("<Enter Clock Name>", nameBox.Text)
            Assert.Equal({"Clock Name cannot be blank"}, Answering(Sub() Click(Ctl(form, "btnTCSave"))).ToArray)
            General.GetClockDBList()
            ' The refused save stored nothing; only Front exists.
            Assert.Equal({"Front"}, General.ClockDBName.ToArray)
            nameBox.Text = "Back"
            Assert.Equal({added}, Answering(Sub() Click(Ctl(form, "btnTCSave"))).ToArray)
            Dim back = TimeclockScreensTests.Stored("Back")
            ' A direct clock stores "D" and the device path as its port.
            Assert.Equal({"D", "SN-S1", TimeclockStage.SerialDevice}, {back.CommType, back.ClockSerial, back.PortNo})

            ' Change: picking the clock shows its connection; OK stores the new name.
            Click(Ctl(form, "btnTCChange"))
            Dim names = CType(Ctl(form, "cboTCClockName"), ComboBox)
            ' In change mode, picking a clock fills the connection fields from its record.
            names.SelectedIndex = names.Items.IndexOf("Front")
            Assert.True(CType(Ctl(form, "rdoTCEthernet"), RadioButton).Checked)
            Assert.Equal("SN-TC1", Ctl(form, "cbTCEthSerNum").Text)
            names.Text = "Front Desk"
            ' A rename saves with no message, and the ID stays TC1.
            Assert.Empty(Answering(Sub() Click(Ctl(form, "btnTCSave"))))
            Assert.Equal("TC1", TimeclockScreensTests.Stored("Front Desk").ClockID)

            ' Delete asks first.
            Click(Ctl(form, "btnTCDelete"))
            ' In delete mode, the selection itself starts the delete: a question first, then the
            ' confirmation.
            Assert.Equal({"Are you sure you want to delete clock Back?", "Clock Back deleted."},
                         Answering(Sub() names.SelectedIndex = names.Items.IndexOf("Back")).ToArray)
            General.GetClockDBList()
            Assert.Equal({"Front Desk"}, General.ClockDBName.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurePorts_OnAFreshMachine_ListsThePortsUnticked_AndStoresAPortsSettings()
        Dim serialKey = Microsoft.Win32.Registry.LocalMachine
        ' Removing the serial port key tree (with no error if it is absent) gives the
        ' fresh-machine state. The form must then show every port unticked.
        serialKey.DeleteSubKeyTree(General.regKeyPrefixSer, False)
        Using form = Shown()
            Menu(form, "Timeclock Connections")
            Click(Ctl(form, "btnTCPortConfig"))
            Dim boxes = Ctl(form, "pnlPorts").Controls.OfType(Of CheckBox).ToList
            ' One checkbox per name from SerialPort.GetPortNames, named by the port, so the pty
            ' link must appear among them.
            Assert.Equal(IO.Ports.SerialPort.GetPortNames.OrderBy(Function(n) n), boxes.Select(Function(c) c.Name).OrderBy(Function(n) n))
            Assert.DoesNotContain(boxes, Function(c) c.Checked)
            ' Ticking a port opens frmCommPortSettings for it.
            Click(boxes.Single(Function(c) c.Name = TimeclockStage.SerialDevice))
            Dim settings = Application.OpenForms.OfType(Of frmCommPortSettings).Single
            For Each name In {"rdoBitRate9600", "rdoParityEven", "rdoStopBits1"}
                CType(settings.Controls.Find(name, True).Single, RadioButton).Checked = True
            Next
            Click(settings.Controls.Find("btnComPortOK", True).Single)
        End Using
        ' The settings are stored as bit rate, parity letter and stop bits: 9600, even and 1 give
        ' "9600,e,1".
        Assert.Equal("9600,e,1", serialKey.OpenSubKey(General.regKeyPrefixSer & "\" & TimeclockStage.SerialDevice).GetValue("Settings"))
        ' A port key that lacks one of its values is not read as a port's settings.
        serialKey.OpenSubKey(General.regKeyPrefixSer & "\" & TimeclockStage.SerialDevice, True).DeleteValue("Settings")
        ' With the Settings value gone, the key is not read as that port's settings, and the call
        ' gives -1.
        Assert.Equal(-1, General.getComReg(TimeclockStage.SerialDevice))
    End Sub

    <Fact>
    Public Sub UpdateClock_SendsTheStoredSetupToTheClockThroughTheEngine()
        ' The ID matches the clock the stage started, so the update goes to it through the
        ' Ethernet engine.
        Dim lobby = TimeclockScreensTests.NewClock("Lobby", "TC1")
        ' 7 spaces, HELLO and 8 spaces make one 20-character line.
        lobby.WelcomeMessage = Space(7) & "HELLO" & Space(8)
        General.AddNewClockDBRecord(lobby, True, False)
        ' A template whose repunch interval, 1, also appears in the record's other fields.
        Dim enc = Text.Encoding.GetEncoding(General.WindowsWesternEuropeEncoding)
        For Each f In Directory.GetFiles(General.filesDir, "*.dld")
            ' The template's repunch field becomes 1, a digit also found in 0100A. The L08C04 line
            ' in the log then shows the clock's value in that field alone, with the 1s of 0100A
            ' left as they are.
            File.WriteAllText(f, File.ReadAllText(f, enc).Replace("L08C04 0100A" & ChrW(&H1E) & "60", "L08C04 0100A" & ChrW(&H1E) & "1"), enc)
        Next
        Using form = Shown()
            Menu(form, "Timeclock Setup")
            Dim names = CType(Ctl(form, "cboTSClockName"), ComboBox)
            ' Selecting Lobby loads its record into the setup screens before Update Clock is
            ' pressed.
            names.SelectedIndex = names.Items.IndexOf("Lobby")
            Application.DoEvents()
            ' Exactly one message is expected: the post succeeded and the clock restarts.
            Assert.Equal({"Update successfully posted to clock Lobby" & vbCrLf & "Clock is restarting."},
                         Answering(Sub() Click(Ctl(form, "btnUpdateClock"))).ToArray)
            ' The progress dialog is gone and the main window takes clicks again.
            Assert.True(form.Enabled)
        End Using
        ' The setup download from the template, with the clock's settings, then the TCM parameters;
        ' the host search was unknown (-1), so it is switched off and the clock reset.
        Assert.Contains("[clock] command L02C00 0100A|I|       HELLO        $DATE     $TIME     " & Space(40) & "|", stage.Log)
        ' The template's 1 in the repunch field went out as 60.
        Assert.Contains("[clock] command L08C04 0100A|60|0100A", stage.Log)
        Assert.Contains("[clock] command L03C00 6000B|US/Eastern ", stage.Log)
        Assert.Contains("[clock] command ZZDONE", stage.Log)
        ' NETCAT0 may arrive after the dialog has closed, so the log is polled with a limit of 30.
        Assert.True(AdvancedStage.WaitFor(Function() stage.Log.Contains("[clock] command NETCAT0"), 30), stage.Log)
        ' The record was rewritten with host search off.
        Assert.Equal(0, TimeclockScreensTests.Stored("Lobby").HostSearchEnabled)
    End Sub
End Class
