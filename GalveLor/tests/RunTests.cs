/*
 * Starts the built GalveLor.exe as a separate process in its two run modes and checks the results
 * from outside the process. Each test makes a Stage with its own directory, ports and engine
 * definitions. The tests check the listening ports, WCF calls through IGalveLor, console output
 * and the log file, and clean up by disposing the Stage.
 */
using System.Diagnostics;
using System.IO;
using System.Linq;
using GALVEFEN.AEEngine;
using Xunit;

namespace GalveLor.Tests
{
    /// <summary>The two ways GalveLor.exe runs: as a service under mono-service, and -Debug in a terminal.</summary>
    public class RunTests
    {
        [Fact]
        public void ServiceStartStartsEnabledEnginesAndStopShutsThemDown()
        {
            using (var s = new Stage("startstop", 47351, false,
                Stage.Engine("Enet", "GLT_SSEnet", true, 47356, "{DIR}/eng"),
                Stage.Engine("Serial", "GLT_SSSerial", false, 0, "{DIR}/eng")))
            {
                // The engine file is read before the start so the test can compare it after the
                // stop.
                string xml = File.ReadAllText(Path.Combine(s.Dir, "GalveLor.xml"));
                s.StartService();
                // A listener on the enabled engine's port shows that the service started that
                // engine.
                Assert.True(Stage.WaitFor(() => Stage.Listening(47356), 60), s.Output);
                Assert.Equal(EngineStateType.STOPPED, s.Client<IGalveLor>("IGalveLor").GetEngines().Single(e => e.Name == "GLT_SSSerial").State);

                Assert.True(s.StopService(), s.Output);
                // After a successful stop, nothing listens on the engine's port any more.
                Assert.False(Stage.Listening(47356));
                Assert.Contains("GLT_SSEnet engine task stopped", s.Output);
                string log = File.ReadAllText(Directory.GetFiles(Path.Combine(s.Dir, "Logs"), "GalveLor_*").Single());
                Assert.Contains("GalveLor starting Engine GLT_SSEnet.", log);
                Assert.Contains("GalveLor stopping.", log);
                // no configuration changed, so none is written back
                Assert.Equal(xml, File.ReadAllText(Path.Combine(s.Dir, "GalveLor.xml")));
            }
        }

        [Fact]
        public void DebugRunStartsEnginesAndEndsOnAKey()
        {
            using (var s = new Stage("debug", 47341, true, Stage.Engine("Enet", "GLT_DbgEnet", true, 47346, "{DIR}/eng")))
            {
                // Console.ReadKey needs a terminal: script gives the run one
                Process p = s.Proc = s.Run("script", "-qec \"mono GalveLor.exe -Debug\" /dev/null", true);
                Assert.True(Stage.WaitFor(() => s.Output.Contains("Press any key to end."), 60), s.Output);
                Assert.Contains("Notifications enabled", s.Output);
                Assert.Contains("Terminal engine GLT_DbgEnet started", s.Output);
                Assert.Equal(EngineStateType.RUNNING, s.Client<IGalveLor>("IGalveLor").GetEngines().Single().State);

                // A single key on standard input satisfies the -Debug run's wait, which should
                // then shut down and exit with code 0.
                p.StandardInput.Write("x");
                p.StandardInput.Flush();
                Assert.True(p.WaitForExit(60000), s.Output);
                Assert.Equal(0, p.ExitCode);
                Assert.False(Stage.Listening(47346));
                // Port(0), the Stage's first port, is also closed once the process exits.
                Assert.False(Stage.Listening(s.Port(0)));
            }
        }
    }
}
