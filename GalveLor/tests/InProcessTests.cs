/*
 * Runs GalveLor's service class inside the test process instead of under mono-service. A shared
 * fixture starts the service once with one enabled Ethernet engine and one disabled serial engine,
 * and waits until the Ethernet engine is RUNNING before any test starts. The tests then drive
 * power events and the notification worker directly, and read the mail the SMTP server received.
 * LoadTests uses its own temporary directory and removes the engines it adds from the static
 * IxnoNor.Engines list.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using GALVEFEN.AEClocks;
using GALVEFEN.AEEngine;
using Microsoft.Win32;
using Xunit;
using Service = global::GalveLor.GalveLor;

namespace GalveLor.Tests
{
    /// <summary>The service class with its SCM entry points callable, as mono-service calls them.</summary>
    public class TestGalveLor : Service
    {
        /// <summary>
        /// OnStart, OnStop and OnPowerEvent are protected, so this subclass exposes them to the
        /// tests.
        /// </summary>
        public void Begin() { OnStart(null); }
        public void End() { OnStop(); }
        public bool Power(PowerBroadcastStatus s) { return OnPowerEvent(s); }
    }

    /// <summary>GalveLor's classes in the test process (settings from this project's App.config):
    /// an enabled Ethernet engine, a disabled serial engine, the SMTP stand-in.</summary>
    public class InProcessFixture : IDisposable
    {
        public readonly Stage S = new Stage("inproc", 47321);
        public readonly TestGalveLor Svc;

        public InProcessFixture()
        {
            // The application directory is set under the Stage's directory before the service
            // object is built and before its engine file is written.
            IxnoNor.ATSAEAppDir = Directory.CreateDirectory(Path.Combine(S.Dir, "app")).FullName;
            S.StartSmtp();
            Svc = new TestGalveLor();
            // Only the Ethernet engine is enabled, and its port 47336 is the one the TimeClock.exe
            // run in the offline test connects to.
            S.WriteEngines(Svc.ConfigFilePath, Stage.Engine("Enet", "GLT_PwrEnet", true, 47336, "{DIR}/eng"),
                                               Stage.Engine("Serial", "GLT_PwrSerial", false, 0, "{DIR}/eng"));
            Svc.Begin();
            Assert.True(Stage.WaitFor(() => Engine("GLT_PwrEnet").EngineState == EngineStateType.RUNNING, 30));
        }

        public static IxnoNor Engine(string name) { return IxnoNor.FindEngineName(name); }

        public void Dispose()
        {
            Svc.End();
            File.Delete(Svc.ConfigFilePath);
            S.Dispose();
        }
    }

    public class InProcessTests : IClassFixture<InProcessFixture>
    {
        readonly InProcessFixture F;
        public InProcessTests(InProcessFixture f) { F = f; }

        [Fact]
        public void PowerEventsRestartTheEnabledEngines()
        {
            IxnoNor enet = InProcessFixture.Engine("GLT_PwrEnet"), serial = InProcessFixture.Engine("GLT_PwrSerial");
            Assert.True(F.Svc.Power(PowerBroadcastStatus.Suspend));
            Assert.True(Stage.WaitFor(() => enet.EngineState == EngineStateType.STOPPED, 10));
            // Resuming before the engine's thread has ended would meet an engine that is still
            // running, so the test waits for IsRunning to turn false first.
            Assert.True(Stage.WaitFor(() => !enet.IsRunning(), 10));   // the resume comes once the engine's thread has ended
            Assert.True(F.Svc.Power(PowerBroadcastStatus.ResumeSuspend));
            Assert.True(Stage.WaitFor(() => enet.EngineState == EngineStateType.RUNNING, 30));
            // The serial engine is disabled, so a resume must not start it.
            Assert.Equal(EngineStateType.STOPPED, serial.EngineState);

            // the -Debug run's form does the same on the system's power mode changes
            using (var form = new SystemEventsForm())
            {
                form.PowerModeChangedEventHandler(null, new PowerModeChangedEventArgs(PowerModes.Suspend));
                Assert.True(Stage.WaitFor(() => enet.EngineState == EngineStateType.STOPPED, 10));
                Assert.True(Stage.WaitFor(() => !enet.IsRunning(), 10));
                form.PowerModeChangedEventHandler(null, new PowerModeChangedEventArgs(PowerModes.Resume));
                Assert.True(Stage.WaitFor(() => enet.EngineState == EngineStateType.RUNNING, 30));
                Assert.Equal(EngineStateType.STOPPED, serial.EngineState);
            }
        }

        [Fact]
        public void ClockOfflinePastTheDelayIsMailedAndBackOnlineToo()
        {
            NotificationMgr nm = F.Svc.NotifyMgr;
            IxnoNor enet = InProcessFixture.Engine("GLT_PwrEnet");
            // The Ethernet engine is registered with the notification manager before the clock is
            // added and disconnected, so the manager tracks the clock's status change.
            nm.AddEngine(enet);
            Assert.True(enet.AddUserClock(new ClockDetails { Name = "GLTCLK9" }));
            AEClock clock = enet.FindClockByName("GLTCLK9");
            Assert.Equal(0, enet.DoCommand("DisconnectClock", new object[] { clock.ClockID.ToString() }));

            Pass(nm);
            // The first pass queues the offline notice but sends nothing, because the delay has
            // not run out yet.
            Assert.DoesNotContain(F.S.Mails, m => m.Contains("GLTCLK9 is Offline"));
            // NotifyClockOffline (2) minutes pass
            foreach (object n in (IEnumerable)typeof(NotificationMgr).GetField("m_notifyList", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(nm))
            {
                FieldInfo due = n.GetType().GetField("SendNotifyTime");
                // Each queued entry's due time moves two minutes into the past, through reflection
                // on private fields, so the next pass treats it as due without a real wait.
                due.SetValue(n, ((DateTime)due.GetValue(n)).AddMinutes(-2));
            }
            Pass(nm);
            Assert.True(Stage.WaitFor(() => F.S.Mails.Any(m => m.Contains("IxnoNor Clock GLTCLK9 is Offline.")), 20));

            // the clock (the stand-in) connects to the engine again
            F.S.Run("mono", Path.Combine(Stage.Bin, "TimeClock.exe") + " enet host=127.0.0.1 port=47336 name=GLTCLK9 serial=SN-GLT9" +
                     " \"os=OS version V3.6Ct4\" product=6112R3 aux=PROX mac=001122334499 tz=America/Chicago stay=40");
            // TimeClock.exe connects as GLTCLK9 on the engine's port, which brings the existing
            // clock object Online.
            Assert.True(Stage.WaitFor(() => clock.Status == ClockStatus.Online, 30), F.S.Output);
            Pass(nm);
            Assert.True(Stage.WaitFor(() => F.S.Mails.Any(m => m.Contains("IxnoNor Clock GLTCLK9 is Online.")), 20));
            // Exactly one offline mail shows that the extra passes after the clock came back did
            // not resend it.
            Assert.Single(F.S.Mails, m => m.Contains("GLTCLK9 is Offline"));
        }

        /// <summary>A pass of the notification worker now, rather than in 60 s.</summary>
        static void Pass(NotificationMgr nm)
        {
            // The sleep before the restart lets pending status changes settle; the sleep after
            // gives the restarted worker time to finish its pass.
            Thread.Sleep(1000);
            nm.Stop();
            nm.Start();
            Thread.Sleep(1000);
        }
    }

    public class LoadTests
    {
        [Fact]
        public void LoadCreatesTheDefaultEnginesWhenTheFileIsMissing()
        {
            IxnoNor.ATSAEAppDir = Path.Combine(Path.GetTempPath(), "galvelor-test-load");
            var svc = new Service();
            File.Delete(svc.ConfigFilePath);
            int before = IxnoNor.Engines.Count;
            try
            {
                // With the engine file deleted, Load creates the two default engines, Ethernet
                // then serial, adds them to the static list, and writes them to the file.
                Assert.Equal(before + 2, svc.Load());
                Assert.Equal(new[] { typeof(IxnoNorEnet), typeof(IxnoNorSerial) }, IxnoNor.Engines.Skip(before).Select(e => e.GetType()));
                GalveLorConfig cfg = GalveLorConfig.ReadConfiguration(svc.ConfigFilePath);
                Assert.Equal(new[] { "Ethernet", "Serial" }, cfg.EngineConfigurations.Cast<IxnoNorConfig>().Select(c => c.EngineName));
            }
            finally
            {
                // The static engine list outlives this test, so the engines it added are removed.
                // ToArray copies them first because the loop removes from the list it reads.
                foreach (IxnoNor e in IxnoNor.Engines.Skip(before).ToArray())
                    IxnoNor.Engines.Remove(e);
                File.Delete(svc.ConfigFilePath);
                if (Directory.Exists(IxnoNor.ATSAEAppDir)) Directory.Delete(IxnoNor.ATSAEAppDir, true);
            }
        }
    }
}
