/*
 * Runs Ethernet and serial engines end to end against the TimeClock program as a separate process.
 * Each test builds one or more engines with unique names and listen ports and drives a clock. It
 * then polls with WaitFor until data files, database rows, clock status or the clock's stderr log
 * show the expected result. The constructor points all engines at a fresh temporary application
 * folder. Dispose shuts the engines down, runs the cleanup actions that kill the clock processes,
 * and deletes the folder. Covered are registry settings, clock identification and refusal, punch
 * storage and acknowledgement, scripts and commands, clock records, replay of connect files, zero
 * config publishing and the SQL writer.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using GALVEFEN.AEClocks;
using GALVEFEN.AEEngine;
using Microsoft.Win32;
using Xunit;

// The engines as the service runs them, with the stand-in clock of stubs/TimeClock: over TCP
// on loopback, or on a pty that socat links to a /dev/ttyS* name. Each test's engines work under a
// temporary IxnoNor folder and lose their registry keys at the end.
public class EngineTests : IDisposable
{
    /// <summary>
    /// xUnit makes a new instance for each test, so the counter is static, and each engine takes
    /// the next port so that no two engines in a run bind the same one.
    /// </summary>
    static int s_port = 27460;                    // listen ports of these tests' engines: 27460..
    /// <summary>
    /// The GUID suffix keeps the folders of separate test instances and repeated runs apart.
    /// </summary>
    readonly string m_appDir = Path.Combine(Path.GetTempPath(), "EngineTests-" + Guid.NewGuid().ToString("N"));
    readonly List<IxnoNor> m_engines = new List<IxnoNor>();
    /// <summary>
    /// Run inserts each process kill at the front, so the newest clock is killed first, and later
    /// Add calls run after all the kills.
    /// </summary>
    readonly List<Action> m_cleanup = new List<Action>();

    static EngineTests()
    {
        // The host (GalveLor) configures NLog; each engine adds its own log file to that configuration.
        NLog.LogManager.Configuration = new NLog.Config.LoggingConfiguration();
    }

    public EngineTests()
    {
        // ATSAEAppDir is static, so it is set here before any engine of this test is built.
        IxnoNor.ATSAEAppDir = m_appDir;
    }

    public void Dispose()
    {
        foreach (IxnoNor e in m_engines)
        {
            // A serial engine's shutdown can outlast Shutdown while a port scan finishes.
            for (int i = 0; !e.Shutdown() && i < 6 && e.EngineState != EngineStateType.STOPPED; i++) Thread.Sleep(5000);
            // Passing false means a missing key does not throw, for example when an engine never
            // wrote its settings.
            Registry.LocalMachine.DeleteSubKeyTree(IxnoNor.ATSAERegKey + "\\" + e.EngineName, false);
        }
        foreach (Action a in m_cleanup) a();
        // This runs last, after the cleanup actions have stopped the clock processes.
        Directory.Delete(m_appDir, true);
    }

    /// <summary>
    /// The name is the prefix followed by six upper-case hex characters from a new GUID.
    /// </summary>
    static string NewName(string prefix) { return prefix + Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper(); }

    IxnoNorEnet StartEnet(Action<IxnoNorEnetConfig> setup = null, string name = null)
    {
        // Discoverable is off, so only the zero config test tries publishing.
        var cfg = new IxnoNorEnetConfig(name ?? NewName("ET")) { ListenPort = s_port++, Discoverable = false, DefaultReadTimeout = 1000 };
        // setup runs before the engine is built, so its changes become part of the engine's
        // configuration.
        if (setup != null) setup(cfg);
        var e = new IxnoNorEnet(cfg);
        m_engines.Add(e);
        // LastErrorMessage is the assert message, so a failed start shows the engine's reason.
        Assert.True(e.Start(), e.LastErrorMessage);
        return e;
    }

    // The stand-in clock program; its log (stderr) is collected.
    class Clock
    {
        public Process Proc;
        readonly StringBuilder m_log = new StringBuilder();
        /// <summary>
        /// The output events arrive on other threads, so the log is read and appended under the
        /// same lock.
        /// </summary>
        public string Log { get { lock (m_log) return m_log.ToString(); } }
        public void Add(string line) { if (line != null) lock (m_log) m_log.AppendLine(line); }
    }

    Clock Run(string file, string args)
    {
        var c = new Clock();
        // Standard error is collected for the log, and standard output is redirected as well.
        var psi = new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
        c.Proc = Process.Start(psi);
        c.Proc.ErrorDataReceived += (s, a) => c.Add(a.Data);
        // Standard output is read and discarded so that a full pipe cannot block the child
        // process.
        c.Proc.OutputDataReceived += (s, a) => { };
        c.Proc.BeginErrorReadLine();
        c.Proc.BeginOutputReadLine();
        // The catch covers a process whose state can no longer be queried, so a failed kill does
        // not stop the remaining cleanup.
        m_cleanup.Insert(0, () => { try { if (!c.Proc.HasExited) c.Proc.Kill(); c.Proc.WaitForExit(5000); } catch (InvalidOperationException) { } });
        return c;
    }

    /// <summary>
    /// TimeClock.exe is expected in the folder above the test binaries.
    /// </summary>
    static readonly string TimeClockExe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "TimeClock.exe");

    /// <summary>
    /// This is the last MAC byte, starting at 0x10, so the first clock gets mac=001122334410 and
    /// the next 001122334411.
    /// </summary>
    static int s_mac = 0x10;
    static int Port(IxnoNor e) { return ((IxnoNorEnetConfig)e.Configuration).ListenPort; }

    Clock EnetClock(IxnoNorEnet e, string name, params string[] opts)
    {
        // Each extra option is quoted, so values with spaces, such as punch records, reach the
        // clock as one argument.
        return Run("mono", "\"" + TimeClockExe + "\" enet port=" + Port(e) + " name=" + name + " serial=SN-" + name +
            " \"os=OS version V3.6Ct4\" product=6112R3 aux=PROX mac=0011223344" + (s_mac++).ToString("X2") +
            " tz=America/Chicago " + string.Join(" ", opts.Select(o => "\"" + o + "\"")));
    }

    static void WaitFor(Func<bool> done, int ms, string what)
    {
        // done is checked every 200 ms, and the assert fails with the description once the
        // deadline has passed without success.
        for (DateTime end = DateTime.Now.AddMilliseconds(ms); !done(); Thread.Sleep(200))
            Assert.True(DateTime.Now < end, "timed out waiting for " + what);
    }

    static AEClock WaitForClock(IxnoNor e, string name)
    {
        // This allows 30 s for the connecting clock to appear in the engine.
        WaitFor(() => e.FindClockByName(name) != null, 30000, "clock " + name);
        return e.FindClockByName(name);
    }

    static string DataFile(IxnoNor e, string clock)
    {
        // The file name is the clock name plus "_" and a suffix; only the first match is read, and
        // "" is returned when there is none, so Contains checks keep polling.
        string[] f = Directory.GetFiles(e.GetEngineClockStorage().DataDirectory, clock + "_*.dat");
        return f.Length == 0 ? "" : Read(f[0]);
    }

    // The storage may hold the file open for writing.
    static string Read(string path)
    {
        if (!File.Exists(path)) return "";
        // FileShare.ReadWrite lets the file be opened while the storage still has it open for
        // writing.
        using (var r = new StreamReader(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))) return r.ReadToEnd();
    }

    object Sql(string db, string sql)
    {
        // ExecuteScalar returns the first column of the first row; SQLite hands back COUNT(*) as a
        // long, hence the 0L and (long) comparisons.
        using (var conn = new SQLiteConnection("Data Source=" + db))
        {
            conn.Open();
            return new SQLiteCommand(sql, conn).ExecuteScalar();
        }
    }

    /// <summary>
    /// The engines in this folder share this clock database.
    /// </summary>
    string AppDb { get { return Path.Combine(m_appDir, "IxnoNor.db3"); } }

    const string Punch1 = "PN001240305083000|IN   K12345", Punch2 = "PN001240305170000|OUT  K12345";
    /// <summary>
    /// Rec("AB|CD") gives "\A!", GS, "AB", RS, "CD", RS: the test text uses '|' where the record
    /// has RS.
    /// </summary>
    static string Rec(string p) { return "\\A!\x1D" + p.Replace('|', '\x1E') + "\x1E"; }

    [Fact]
    public void EthernetEngineStartsFromItsRegistryConfigurationListensAndShutsDown()
    {
        string name = NewName("ET");
        var saved = new IxnoNorEnetConfig(name) { ListenPort = s_port++, Discoverable = false };
        // The settings are written to the registry and read back into a fresh config object, and
        // both calls return 1 here.
        Assert.Equal(1, saved.WriteSettings());
        var cfg = new IxnoNorEnetConfig(name);
        Assert.Equal(1, cfg.ReadSettings());                 // HKLM through Mono's registry
        Assert.Equal(saved.ListenPort, cfg.ListenPort);
        var e = new IxnoNorEnet(cfg);
        m_engines.Add(e);

        Assert.True(e.Start(), e.LastErrorMessage);
        Assert.Equal(EngineStateType.RUNNING, e.EngineState);
        // Start creates the Scripts\Problem folder under the engine's named folder and the shared
        // database.
        Assert.True(Directory.Exists(Path.Combine(m_appDir, name, "Scripts", "Problem")));
        Assert.True(File.Exists(AppDb));
        // A successful TCP connect shows the engine is listening on its port.
        using (var tcp = new TcpClient("127.0.0.1", cfg.ListenPort)) Assert.True(tcp.Connected);

        Assert.True(e.Shutdown());
        // The engine's thread signals its end just before it sets STOPPED.
        WaitFor(() => e.EngineState == EngineStateType.STOPPED, 5000, "STOPPED");
        // After STOPPED, the port refuses connections, and TcpClient throws.
        Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", cfg.ListenPort));
    }

    [Fact]
    public void ConnectingClockIsIdentifiedAndStoredInTheClockDatabase()
    {
        IxnoNorEnet e = StartEnet();
        EnetClock(e, "FRONT1");
        AEClock clk = WaitForClock(e, "FRONT1");
        // IDLE is an alias of Online in ClockStatus.
        WaitFor(() => clk.Status == ClockStatus.IDLE, 30000, "idle clock");

        ClockDetails d = e.GetEngineClockDetails("FRONT1");
        Assert.Equal("SN-FRONT1", d.SerialNumber);
        // The os option "OS version V3.6Ct4" is stored as "3.6Ct4".
        Assert.Equal("3.6Ct4", d.OSVersion);
        Assert.Equal("6112R3", d.ProductID);
        Assert.Equal(ClockModelType.OPTIMUS, d.ClockModel);
        Assert.Equal("PROX", d.AuxDevice);
        Assert.Equal("America/Chicago", d.TimeZone);
        // The MAC is given without separators and comes back with colons and upper-case hex
        // digits.
        Assert.Matches("^00:11:22:33:44:[0-9A-F]{2}$", d.MAC);
        Assert.Equal("SN-FRONT1|" + d.MAC + "|" + e.EngineName,
            Sql(AppDb, "SELECT SerialNumber||'|'||MAC||'|'||EngineName FROM Clocks WHERE ClockID='" + d.ClockID + "'"));
    }

    [Fact]
    public void ClocksOverMaxTerminalsOrNotAllowedAreRefused()
    {
        // MaxTerminals 1 lets only the first clock in.
        IxnoNorEnet e = StartEnet(c => c.MaxTerminals = 1);
        EnetClock(e, "ONE");
        WaitForClock(e, "ONE");
        Clock second = EnetClock(e, "TWO");
        // The refused clock's process exits, and the engine keeps only one clock.
        WaitFor(() => second.Proc.HasExited, 20000, "refused clock to be dropped");
        Assert.Contains("connection closed by engine", second.Log);
        Assert.Equal(1, e.ClockCount);

        // KnownMAC: only a MAC already in the clock database gets in.
        IxnoNorEnet known = StartEnet(c => c.AllowedConnections = EngineAllowedConnections.KnownMAC);
        // This MAC ends in 55; the clock started next sends one ending in 66.
        Assert.True(known.AddUserClock(new ClockDetails { Name = "DESK", MAC = "00:11:22:33:44:55" }));
        Clock stranger = Run("mono", "\"" + TimeClockExe + "\" enet port=" + Port(known) + " name=DESK mac=001122334466 serial=X os=1");
        WaitFor(() => stranger.Proc.HasExited, 20000, "unknown clock to be dropped");
        Assert.DoesNotContain("GALVEFEN TWY", stranger.Log);
        // The known clock, never heard from, is marked offline first; it still takes its new connection.
        WaitFor(() => known.FindClockByName("DESK").Status == ClockStatus.Offline, 20000, "offline mark");
        // This clock sends the MAC that was added for DESK.
        Run("mono", "\"" + TimeClockExe + "\" enet port=" + Port(known) + " name=DESK mac=001122334455 serial=X os=1 aux=A");
        WaitFor(() => known.FindClockByName("DESK").Status == ClockStatus.IDLE, 20000, "known clock");
        // The serial number from this connection replaces the empty one the record was added with.
        Assert.Equal("X", known.GetEngineClockDetails("DESK").SerialNumber);
    }

    [Fact]
    public void PunchesLandInTheDataFileAndAreAcknowledged()
    {
        IxnoNorEnet e = StartEnet();
        // One punch is passed as punch= and the other as live=; the comment below says how the
        // stored one arrives.
        Clock c = EnetClock(e, "DOCK", "punch=" + Punch1, "live=" + Punch2);
        WaitForClock(e, "DOCK");
        WaitFor(() => DataFile(e, "DOCK").Contains(Rec(Punch2)), 20000, "live punch in the data file");
        // Each record is followed by CRLF, with Punch1 first.
        Assert.Equal(Rec(Punch1) + "\r\n" + Rec(Punch2) + "\r\n", DataFile(e, "DOCK"));
        WaitFor(() => c.Log.Contains("punch acknowledged: " + Punch2), 20000, "ACK of the live punch");
        Assert.Contains("punch acknowledged: " + Punch1, c.Log);
        // The stored punch came in the TWA answer through a Connect_ file, which is gone once replayed.
        Assert.Empty(Directory.GetFiles(e.GetEngineClockStorage().DataDirectory, "Connect_*"));
    }

    [Fact]
    public void ScriptsAndCommandsReachTheClock()
    {
        IxnoNorEnet e = StartEnet();
        Clock c = EnetClock(e, "GATE", "live=" + Punch2, "delay=3000");
        AEClock clk = WaitForClock(e, "GATE");
        // The download file has two lines, and the clock logs each line it receives as a command.
        File.WriteAllText(Path.Combine(e.Configuration.DownloadPath, "setup.dld"), "PRG01 LINE ONE\r\nPRG02 LINE TWO\r\n");
        // The letters map to AEClockScriptCommands: l loads an APL message, t sends and waits, d
        // sends data, w waits for data. Here "-t 1 2" makes the clock log a time two hours ahead,
        // as asserted below.
        File.WriteAllText(Path.Combine(e.Configuration.ScriptPath, "GATE-1.sld"), "-l gate_script.dat\r\n-t 1 2\r\n-d setup.dld\r\n-w 2\r\n-w 0\r\n");

        WaitFor(() => c.Log.Contains("command PRG02 LINE TWO"), 20000, "script run");
        Assert.Contains("command PRG01 LINE ONE", c.Log);
        Assert.Contains("time set " + DateTime.Now.AddHours(2).ToString("yyyy-MM-dd HH"), c.Log);
        string log = Path.Combine(e.GetEngineClockStorage().DataDirectory, "gate_script.dat");
        WaitFor(() => Read(log).Contains(Rec(Punch2)), 20000, "punch in the script's data log");
        // The punch went into the script's data log, so the clock's own data file stays empty.
        Assert.Equal("", DataFile(e, "GATE"));
        // A completed script file leaves the Scripts folder, and nothing is moved to Problem.
        WaitFor(() => Directory.GetFiles(e.Configuration.ScriptPath).Length == 0, 20000, "script to complete");
        Assert.Empty(Directory.GetFiles(e.Configuration.ProblemPath));

        // The same through DoCommand, as the service's WCF calls come in.
        WaitFor(() => !clk.IsRunning, 30000, "clock idle");
        // TerminalCommand returns 0, and "-t 1 -5" makes the clock log a time five hours back.
        Assert.Equal(0, e.DoCommand("TerminalCommand", clk.ClockID.ToString(), "-t 1 -5"));
        WaitFor(() => c.Log.Contains("time set " + DateTime.Now.AddHours(-5).ToString("yyyy-MM-dd HH")), 30000, "terminal command");
        WaitFor(() => !clk.IsRunning, 30000, "clock idle");
        // RunScript returns 1 here; the download now reaches the clock a second time, so its line
        // is logged twice.
        Assert.Equal(1, e.DoCommand("RunScript", "setup.dld", new[] { clk.ClockID.ToString() }));
        WaitFor(() => Regex(c.Log, "command PRG02 LINE TWO") == 2, 30000, "download by RunScript");
        // RunScript with an unknown script and TerminalCommand with an unknown clock ID both
        // return -1.
        Assert.Equal(-1, e.DoCommand("RunScript", "missing.sld"));
        Assert.Equal(-1, e.DoCommand("TerminalCommand", Guid.NewGuid().ToString(), "-t 1"));
    }

    /// <summary>
    /// This counts matches of the pattern, which here is plain text.
    /// </summary>
    static int Regex(string s, string what) { return System.Text.RegularExpressions.Regex.Matches(s, what).Count; }

    [Fact]
    public void BadScriptGoesToProblemAndUnknownClocksScriptWaits()
    {
        IxnoNorEnet e = StartEnet();
        EnetClock(e, "BACK");
        WaitForClock(e, "BACK");
        // "-x" is not a script command letter; the script for an unknown clock is left waiting.
        File.WriteAllText(Path.Combine(e.Configuration.ScriptPath, "BACK.sld"), "-x nothing\r\n");
        File.WriteAllText(Path.Combine(e.Configuration.ScriptPath, "NOSUCH.sld"), "-w 10\r\n");
        // The failed script is moved to Problem under its name plus "_" and a suffix.
        WaitFor(() => Directory.GetFiles(e.Configuration.ProblemPath, "BACK_*.sld").Length == 1, 30000, "script in Problem");
        // A download whose file is missing fails before the clock answers anything.
        File.WriteAllText(Path.Combine(e.Configuration.ScriptPath, "BACK-2.sld"), "-d absent.dld 1\r\n");
        WaitFor(() => Directory.GetFiles(e.Configuration.ProblemPath, "BACK-2_*.sld").Length == 1, 30000, "failed download in Problem");
        Assert.True(File.Exists(Path.Combine(e.Configuration.ScriptPath, "NOSUCH.sld")));
    }

    [Fact]
    public void ClockRecordsAreAddedChangedReadBackAndRemoved()
    {
        IxnoNorEnet e = StartEnet();
        // The name is given in lower case and is found and stored in upper case, as the lookups
        // below show.
        Assert.True(e.AddUserClock(new ClockDetails { Name = "lobby", SerialNumber = "S1", MAC = "00:11:22:33:44:77", TimeZone = "UTC", TerminalAddress = 33, TerminalCtrlAddrress = 33, TerminalAppID = 65 }));
        ClockDetails d = e.GetEngineClockDetails("LOBBY");
        Assert.Equal("S1", d.SerialNumber);
        d.Location = "Main hall";
        Assert.True(e.SetEngineClockDetails(d));
        Assert.Equal("Main hall", e.GetEngineClockDetails(d.ClockID).Location);
        Assert.Equal("LOBBY|Main hall", Sql(AppDb, "SELECT Name||'|'||Location FROM Clocks WHERE ClockID='" + d.ClockID + "'"));
        // Without its ID the clock is found by its name.
        string id = d.ClockID;
        // With the ID empty, the update finds the clock by its name.
        d.ClockID = "";
        d.Location = "Annex";
        Assert.True(e.SetEngineClockDetails(d));
        Assert.Equal("Annex", e.GetEngineClockDetails(id).Location);
        d.ClockID = id;

        // RemoveClock returns 0 the first time and -1 for a clock that is already gone.
        Assert.Equal(0, e.DoCommand("RemoveClock", d.ClockID));
        Assert.Null(e.GetEngineClockDetails(d.ClockID));
        Assert.Equal(-1, e.DoCommand("RemoveClock", d.ClockID));
        // Added again by name, it comes back from the database as it was.
        Assert.True(e.AddUserClock(new ClockDetails { Name = "Lobby", Location = "Main hall" }));
        // The re-added clock gets the same ClockID, so RemoveClock left its database row in place.
        Assert.Equal(d.ClockID, e.GetEngineClockDetails("LOBBY").ClockID);
        Assert.True(e.RemoveUserClock("LOBBY"));
        // RemoveUserClock leaves no rows behind.
        Assert.Equal(0L, Sql(AppDb, "SELECT COUNT(*) FROM Clocks"));
    }

    class ReplayEngine : IxnoNorEnet
    {
        public ReplayEngine(IxnoNorEnetConfig cfg) : base(cfg) { }
        /// <summary>
        /// This exposes the protected ProcessConnectData so the test can call it directly.
        /// </summary>
        public int Replay(AEClock clock, string file) { return ProcessConnectData(clock, file); }
    }

    [Fact]
    public void RecordedConnectDataIsReplayedIntoStorage()
    {
        // The engine is never started; AddUserClock and the storage work without Start.
        var e = new ReplayEngine(new IxnoNorEnetConfig(NewName("ER")));
        m_engines.Add(e);
        Assert.True(e.AddUserClock(new ClockDetails { Name = "R1" }));
        string dir = e.GetEngineClockStorage().DataDirectory;
        // Both Connect_ files belong to R1, and only the later one is passed to Replay.
        File.WriteAllText(Path.Combine(dir, "Connect_R1_Mar2405_083000.dat"), Rec(Punch1));
        string last = Path.Combine(dir, "Connect_R1_Mar2405_170000.dat");
        File.WriteAllText(last, Rec(Punch2) + "\\A!\x1D GALVEFEN NAK\x1E");

        // Both punches still land in order and both files are removed, so the replay also takes
        // the clock's earlier Connect_ file. The NAK record does not reach the data file.
        Assert.True(e.Replay(e.FindClockByName("R1"), last) >= 0);
        Assert.Equal(Rec(Punch1) + "\r\n" + Rec(Punch2) + "\r\n", DataFile(e, "R1"));
        Assert.Empty(Directory.GetFiles(dir, "Connect_*"));
    }

    [Fact]
    public void DiscoverableEngineCallsZeroConfigPublishAndCarriesOn()
    {
        IxnoNorEnet e = StartEnet(c => c.Discoverable = true);
        // Single also asserts that the engine wrote exactly one event log.
        string log = Directory.GetFiles(e.Configuration.EventPath, e.EngineName + "_*.log").Single();
        // Mono has no service controller to find the Bonjour service, so Publish reports it not running.
        WaitFor(() => File.ReadAllText(log).Contains("Unable to register with zero config service: Error publishing IxnoNor_"), 30000, "publish result");
        Assert.Contains("Zero config (Bonjour) service not running.", File.ReadAllText(log));
        // The engine still accepts clocks after the publish fails.
        EnetClock(e, "ZC1");
        WaitForClock(e, "ZC1");
    }

    [DllImport("__Internal")]
    static extern void mono_dllmap_insert(IntPtr assembly, string dll, string func, string tdll, string tfunc);

    [Fact]
    public void SerialEngineFindsAndPollsAClockOnAPty()
    {
        // Mono's SerialPort sets DTR/RTS with TIOCMGET/TIOCMSET, which a pty refuses: the pty gets
        // a harmless stand-in for that one native call (set_signal), as a dllmap would give it.
        mono_dllmap_insert(IntPtr.Zero, "MonoPosixHelper", "set_signal", "libMonoPosixHelper.so", "is_baud_rate_legal");
        // The device name comes from the process ID: for PID 12345 it is 27460 + 345, which gives
        // /dev/ttyS27805.
        string dev = "/dev/ttyS" + (27460 + Process.GetCurrentProcess().Id % 1000);
        string opts = Path.Combine(m_appDir, "clock.txt");
        Directory.CreateDirectory(m_appDir);
        // The clock reads these options from the file named after '@'.
        File.WriteAllLines(opts, new[] { "serial=SN-S1", "os=OS version V4.1", "product=6112R3", "aux=NONE", "mac=0011223344AB", "tz=UTC",
            "punch=" + Punch1, "punch=" + Punch2 });
        // socat opens a raw pty without echo, links it to dev, and runs the clock on its other
        // end.
        Clock c = Run("socat", "PTY,link=" + dev + ",raw,echo=0 \"EXEC:mono " + TimeClockExe + " serial @" + opts + "\"");
        // This runs after the kill that Run inserted at the front, so the link is removed once
        // socat has been stopped.
        m_cleanup.Add(() => File.Delete(dev));
        WaitFor(() => File.Exists(dev), 20000, "pty");

        var e = new IxnoNorSerial(new IxnoNorSerialConfig(NewName("ES")));
        m_engines.Add(e);
        Assert.True(e.Start(), e.LastErrorMessage);
        // The serial engine finds the clock by scanning the ports, which can take up to 90 s here;
        // the name it gives ends with the MAC's last three bytes, 33 44 AB.
        WaitFor(() => e.FindClockByName("GALVEFEN3344AB") != null, 90000, "serial clock");
        ClockDetails d = e.GetEngineClockDetails("GALVEFEN3344AB");
        // ConnectionInfo holds the device path the clock was found on.
        Assert.Equal("SN-S1|4.1|00:11:22:33:44:AB|" + dev, d.SerialNumber + "|" + d.OSVersion + "|" + d.MAC + "|" + d.ConnectionInfo);
        Assert.Equal("SN-S1", Sql(AppDb, "SELECT SerialNumber FROM Clocks WHERE ClockID='" + d.ClockID + "'"));

        // "-p" is CMD_POLLDATA.
        File.WriteAllText(Path.Combine(e.Configuration.ScriptPath, "GALVEFEN3344AB.sld"), "-p 1\r\n");
        WaitFor(() => DataFile(e, "GALVEFEN3344AB").Contains(Rec(Punch2)), 30000, "polled punches");
        Assert.Equal(Rec(Punch1) + "\r\n" + Rec(Punch2) + "\r\n", DataFile(e, "GALVEFEN3344AB"));
        Assert.Contains("acknowledged " + Punch2, c.Log);
    }

    [Fact]
    public void WithASqlWriterConfigPunchesAndClockStatusGoToTheSqlTables()
    {
        string name = NewName("EQ");
        Directory.CreateDirectory(Path.Combine(m_appDir, name));
        string db = Path.Combine(m_appDir, "SqlWriter.db");
        AppDomain.CurrentDomain.SetData("DataDirectory", m_appDir);   // |DataDirectory| of the example config
        // The writer config is named after the engine and placed in the engine's folder before
        // Start so that the engine uses it.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Example_SqlWriter.config"), Path.Combine(m_appDir, name, name + "_SqlWriter.config"));
        // The tables exist beforehand, and the stale 'OLD' status row shows the clearing at start.
        Sql(db, "CREATE TABLE Punches (ID INTEGER PRIMARY KEY AUTOINCREMENT, ClockID TEXT, PunchTime DATETIME, Prompt TEXT, Media TEXT, BadgeID TEXT, RecordData TEXT);" +
            "CREATE TABLE ClockStatus (ClockID TEXT PRIMARY KEY, Status TEXT, EngineName TEXT, LastCommTime DATETIME);" +
            "INSERT INTO ClockStatus (ClockID, Status) VALUES ('OLD', 'Connected')");

        IxnoNorEnet e = StartEnet(null, name);
        Assert.Equal(0L, Sql(db, "SELECT COUNT(*) FROM ClockStatus"));           // cleared at start
        EnetClock(e, "SQL1", "live=" + Punch2);
        WaitFor(() => (long)Sql(db, "SELECT COUNT(*) FROM Punches") == 1, 20000, "punch row");
        // Punch2 is split into time 2024-03-05 17:00:00, prompt "OUT  ", media K and badge 12345,
        // and ClockID holds the clock name SQL1.
        Assert.Equal("SQL1|2024-03-05 17:00:00|OUT  |K|12345", Sql(db, "SELECT ClockID||'|'||PunchTime||'|'||Prompt||'|'||Media||'|'||BadgeID FROM Punches"));
        WaitFor(() => (long)Sql(db, "SELECT COUNT(*) FROM ClockStatus") == 1, 20000, "status row");
        // The status row names the clock, the Connected status and the engine.
        Assert.Equal("SQL1|Connected|" + name, Sql(db, "SELECT ClockID||'|'||Status||'|'||EngineName FROM ClockStatus"));
    }
}
