using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.ServiceModel;
using System.Text;
using System.Xml.Linq;
using GALVEFEN.AEClocks;
using GALVEFEN.AEEngine;
using Xunit;

namespace GalveLor.Tests
{
    /// <summary>The duplex client's callback: every event it receives, in order.</summary>
    public class EventSink : IIxnoNorEventCallBack
    {
        /// <summary>
        /// Unbounded queue that is filled on WCF callback threads and drained by the test thread in
        /// Next; events are taken in the order they arrived.
        /// </summary>
        readonly BlockingCollection<IxnoNorEventArg> events = new BlockingCollection<IxnoNorEventArg>();
        public void OnEngineEvent(IxnoNorEventArg arg) { events.Add(arg); }
        public void OnEngineClockEvent(IxnoNorClockEventArg arg) { events.Add(arg); }
        /// <summary>
        /// Service events and clock data are not queued, so Next can never see them.
        /// </summary>
        public void OnEngineServiceEvent(EngineServiceEvent e, EngineInfo info) { }
        public void OnClockDataEvent(ClockDataEventArgs arg) { }

        /// <summary>
        /// Returns the first queued event that is a T and passes match. Every event taken before
        /// it, whether it matched or not, is discarded.
        /// </summary>
        public T Next<T>(Func<T, bool> match) where T : IxnoNorEventArg
        {
            IxnoNorEventArg a;
            // Each take waits up to 30 s. The overall wait only ends with a timeout after 30 s
            // pass with no event at all, so a steady stream of events that don't match keeps it
            // looping.
            while (events.TryTake(out a, 30000))
                if (a is T && match((T)a)) return (T)a;
            throw new TimeoutException("expected event not received");
        }
    }

    /// <summary>GalveLor under mono-service with an Ethernet engine that starts, a serial engine
    /// that cannot (its folders cannot be created), notifications on and the SMTP stand-in.</summary>
    public class ServiceFixture : IDisposable
    {
        /// <summary>
        /// With base port 47311 the three endpoints use 47311–47313 and SMTP uses 47315. Enet
        /// listens on 47316, and its {DIR}/eng root becomes the run folder. Serial's folders would
        /// go under /dev/null, which is a file, so they cannot be made.
        /// </summary>
        public readonly Stage S = new Stage("svc", 47311, true,
            Stage.Engine("Enet", "GLT_Enet", true, 47316, "{DIR}/eng"),
            Stage.Engine("Serial", "GLT_Serial", true, 0, "/dev/null"));
        /// <summary>
        /// Set by the field initializer, before the constructor starts anything, so the mail test's
        /// 100 s budget includes service startup.
        /// </summary>
        public readonly DateTime Started = DateTime.Now;

        public ServiceFixture()
        {
            // SMTP starts before the service so the mail about the serial engine's failed start
            // has a listener.
            S.StartSmtp();
            S.StartService();
            // StartService only waits for the first endpoint to answer. This waits up to 60 s more
            // for the Ethernet engine itself, and on failure reports the service's captured
            // output.
            Assert.True(Stage.WaitFor(() => Call(g => g.GetEngines()).Any(e => e.Name == "GLT_Enet" && e.State == EngineStateType.RUNNING), 60), S.Output);
        }

        /// <summary>
        /// Each read makes a new factory and channel, and the caller must close or abort it.
        /// </summary>
        public IGalveLor G { get { return S.Client<IGalveLor>("IGalveLor"); } }
        public IIxnoNor X { get { return S.Client<IIxnoNor>("IIxnoNor"); } }
        /// <summary>
        /// Single throws when no engine, or more than one, has that name.
        /// </summary>
        public string Id(string name) { return Call(g => g.GetEngines()).Single(e => e.Name == name).EngineID; }

        // One call on its own channel, closed after it: the service takes only so many open sessions.
        public R Call<R>(Func<IGalveLor, R> call)
        {
            IGalveLor g = G;
            // Abort in finally frees the session even when the call faulted the channel, where
            // Close would throw.
            try { return call(g); }
            finally { ((IClientChannel)g).Abort(); }
        }

        public void Dispose()
        {
            // StopService's result is ignored. Stage.Dispose kills the process if it is still
            // running after the 90 s wait.
            S.StopService();
            S.Dispose();
        }
    }

    public class ServiceTests : IClassFixture<ServiceFixture>
    {
        readonly ServiceFixture F;
        public ServiceTests(ServiceFixture f) { F = f; }

        [Fact]
        public void StartedServiceServesVersionAndEngines()
        {
            // The service must report the same assembly version that this test process loaded for
            // GalveLorImpl.
            Assert.Equal(typeof(GalveLorImpl).Assembly.GetName().Version.ToString(), F.Call(g => g.GetVersion()));
            EngineInfo[] engines = F.Call(g => g.GetEngines());
            // Engines come back in the order Stage wrote them into GalveLor.xml, so engines[0]
            // below is GLT_Enet.
            Assert.Equal(new[] { "GLT_Enet", "GLT_Serial" }, engines.Select(e => e.Name));
            IIxnoNor x = F.X;
            EngineInfo enet = x.GetEngineInfo(engines[0].EngineID);
            Assert.Equal(EngineConfigType.Ethernet, enet.ConfigTypeName);
            Assert.Equal(EngineStateType.RUNNING, enet.State);
            // The engine's own listener on its ListenPort, separate from the service's endpoints.
            Assert.True(Stage.Listening(47316));
            // by name as well as by id; the engine that failed to start stays stopped
            Assert.Equal(EngineStateType.STOPPED, x.GetEngineInfo("GLT_Serial").State);
            // An unknown name gives null rather than a fault.
            Assert.Null(x.GetEngineInfo("nosuchengine"));
            ((IClientChannel)x).Close();
        }

        [Fact]
        public void EngineConfigurationIsRefusedWhileRunningAndSavedWhenStopped()
        {
            IIxnoNor x = F.X;
            string enet = F.Id("GLT_Enet"), serial = F.Id("GLT_Serial");
            var ecfg = (IxnoNorEnetConfig)x.GetEngineConfiguration(enet);
            Assert.Equal(47316, ecfg.ListenPort);
            // The Ethernet engine is running, so the change is refused with -1. The reason is then
            // read with GetLastErrorMessage.
            Assert.Equal(-1, x.SetEngineConfiguration(enet, ecfg));
            Assert.Equal("Engine must be stopped to modify configuration", x.GetLastErrorMessage());

            var scfg = (IxnoNorSerialConfig)x.GetEngineConfiguration(serial);
            scfg.EngineDescription = "set over WCF";
            // The serial engine stays stopped after its failed start, so the save succeeds. The
            // check below shows it is written through to the run folder's GalveLor.xml.
            Assert.Equal(0, x.SetEngineConfiguration(serial, scfg));
            Assert.Contains("<EngineDescription>set over WCF</EngineDescription>", File.ReadAllText(Path.Combine(F.S.Dir, "GalveLor.xml")));

            // the interface-typed storage configuration crosses as the file storage
            IAEClockDataStorage stg = x.GetEngineStorageConfiguration(enet);
            // Exact type, not just something that implements the interface.
            Assert.IsType<IxnoNorClockFileStorage>(stg);
            Assert.Equal(-1, x.SetEngineStorageConfiguration(enet, stg));
            // The storage read from Enet is written to the serial engine. The stopped-engine rule
            // decides both results.
            Assert.Equal(0, x.SetEngineStorageConfiguration(serial, stg));
            ((IClientChannel)x).Close();
        }

        [Fact]
        public void ClocksAreAddedDetailedAndRemoved()
        {
            IIxnoNor x = F.X;
            string enet = F.Id("GLT_Enet");
            // Added as GLTClk1 and found below as GLTCLK1, so the name comes back upper-cased.
            Assert.True(x.AddEngineClock(enet, new ClockDetails { Name = "GLTClk1", SerialNumber = "SN-GLT1" }));
            // A null filter lists every clock, and an array of ids narrows the list to those
            // clocks.
            ClockInfo info = x.GetEngineClocksInfo(enet, null).Single(c => c.Name == "GLTCLK1");
            Assert.Equal(info.ClockID, x.GetEngineClocksInfo(enet, new[] { info.ClockID }).Single().ClockID);

            // Details are filtered by name, not by id.
            ClockDetails d = x.GetEngineClockDetails(enet, new[] { "GLTCLK1" }).Single();
            Assert.Equal("SN-GLT1", d.SerialNumber);
            d.Location = "Dock 4";
            Assert.True(x.SetEngineClockDetails(enet, d));
            Assert.Equal("Dock 4", x.GetEngineClockDetails(enet, null).Single(c => c.Name == "GLTCLK1").Location);

            Assert.True(x.RemoveEngineClock(enet, "GLTCLK1"));
            // The list may come back null once no clocks are left, hence the empty-array fallback.
            Assert.DoesNotContain(x.GetEngineClocksInfo(enet, null) ?? new ClockInfo[0], c => c.Name == "GLTCLK1");
            ((IClientChannel)x).Close();
        }

        [Fact]
        public void CommandsReachTheEngineAndItsEventsReachTheDuplexClient()
        {
            var sink = new EventSink();
            IIxnoNorEvents events = F.S.Duplex<IIxnoNorEvents>(sink, "IIxnoNorEvents");
            IIxnoNor x = F.X;
            string enet = F.Id("GLT_Enet");
            // The duplex channel must connect to the service and then to the engine before that
            // engine's events are pushed to the sink.
            Assert.True(events.ConnectService());
            Assert.True(events.ConnectEngine(enet));

            // Next skips any other events, such as intermediate state changes, until the STOPPED
            // change arrives.
            Assert.Equal(0, x.SendEngineCommand(enet, "Stop", null));
            sink.Next<IxnoNorEventArg>(a => a.EngineEvent == EngineEventType.StateChange && a.EngineState == EngineStateType.STOPPED);
            Assert.Equal(EngineStateType.STOPPED, x.GetEngineInfo(enet).State);
            // Restarting matters because the shared fixture's other tests expect GLT_Enet to be
            // running.
            Assert.Equal(0, x.SendEngineCommand(enet, "Start", null));
            sink.Next<IxnoNorEventArg>(a => a.EngineEvent == EngineEventType.StateChange && a.EngineState == EngineStateType.RUNNING);

            Assert.True(x.AddEngineClock(enet, new ClockDetails { Name = "GLTCLK2" }));
            string clockId = x.GetEngineClocksInfo(enet, null).Single(c => c.Name == "GLTCLK2").ClockID;
            // Disconnecting the new clock must produce a clock event marking it Offline.
            Assert.Equal(0, x.SendEngineCommand(enet, "DisconnectClock", clockId));
            sink.Next<IxnoNorClockEventArg>(a => a.ClockStatusInfo != null && a.ClockStatusInfo.ClockName == "GLTCLK2"
                                                 && a.ClockStatusInfo.ClockStatus == ClockStatus.Offline);
            Assert.True(x.RemoveEngineClock(enet, "GLTCLK2"));
            // An unknown command name gives -1.
            Assert.Equal(-1, x.SendEngineCommand(enet, "NoSuchCommand", null));
            ((IClientChannel)x).Close();
            ((IClientChannel)events).Abort();   // Mono's duplex channel does not close cleanly
        }

        [Fact]
        public void FilesAreDownloadedInChunksUploadedAndListed()
        {
            IIxnoNor x = F.X;
            string enet = F.Id("GLT_Enet");
            // Each call writes 4 bytes at the given offset, 0 and then 4, and returns the count
            // written, building an 8-byte file.
            Assert.Equal(4, x.DownloadEngineFileData(enet, "glt.dld", 0, 4, Encoding.ASCII.GetBytes("HEAD"), null));
            Assert.Equal(4, x.DownloadEngineFileData(enet, "glt.dld", 4, 4, Encoding.ASCII.GetBytes("TAIL"), null));
            byte[] data = null;
            // data goes in as null and comes back filled. The return value is the number of bytes
            // read.
            Assert.Equal(8, x.UploadEngineFileData(enet, "glt.dld", 0, 8, ref data, null));
            Assert.Equal("HEADTAIL", Encoding.ASCII.GetString(data));
            Assert.Equal(-1, x.UploadEngineFileData(enet, "missing.dld", 0, 8, ref data, null));

            // Matches the engine's ScriptPath ({DIR}/eng/GLT_Enet/Scripts) from Stage.Engine.
            string lib = Path.Combine(F.S.Dir, "eng/GLT_Enet/Scripts/Library");
            Directory.CreateDirectory(lib);
            File.WriteAllText(Path.Combine(lib, "glt.sld"), "script");
            string[] files;
            // Returns the count and the names: the script library file first, then the downloaded
            // file.
            Assert.Equal(2, x.GetUserEngineFiles(enet, out files));
            Assert.Equal(new[] { "glt.sld", "glt.dld" }, files);
            ((IClientChannel)x).Close();
        }

        [Fact]
        public void NotificationSettingsRoundTripThroughTheConfigAndTestMailIsSent()
        {
            IGalveLor g = F.G;
            IxnoNorNotificationSettings s = g.GetNotificationSettings();
            // These starting values come from the appSettings that Stage rewrote: Notifications,
            // NotifyClockOffline and Recipients.
            Assert.True(s.Enabled);
            Assert.Equal(2, s.ClockOffLineTime);
            Assert.Equal(new[] { "ops@example.com" }, s.Recipients);

            s.UserName = "mailer"; s.Password = "s3cret"; s.DomainName = "corp"; s.ClockOffLineTime = 5;
            s.Recipients = new[] { "ops@example.com", "boss@example.com" };
            // Saving writes the settings into the run folder's GalveLor.exe.config, which is read
            // back below.
            Assert.True(g.SetNotificationSettings(s));

            // the password is kept as Base64 of AES with the code's all-zero key and IV
            XElement net = XDocument.Load(F.S.ConfigFile).Descendants("network").Single();
            using (var aes = new AesManaged { Key = new byte[32], IV = new byte[16] })
            {
                byte[] plain = Encoding.UTF8.GetBytes("s3cret");
                Assert.Equal(Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)), net.Attribute("password").Value);
            }
            IxnoNorNotificationSettings r = g.GetNotificationSettings();
            // EmailServer is not set by the test, so it keeps the config's value.
            Assert.Equal(new object[] { "mailer", "s3cret", "corp", 5, "localhost" }, new object[] { r.UserName, r.Password, r.DomainName, r.ClockOffLineTime, r.EmailServer });
            Assert.Equal(s.Recipients, r.Recipients);

            Assert.True(g.TestNotificationSettings(r));
            // aiosmtpd saves each mail as a file under MailDir/new. Single fails if the test mail
            // was sent more than once.
            string mail = F.S.Mails.Single(m => m.Contains("IxnoNor test notification message"));
            Assert.Contains("To: ops@example.com, boss@example.com", mail);
            Assert.Contains("Subject: IxnoNor Event Notification", mail);
            ((IClientChannel)g).Close();
        }

        /// <summary>
        /// Only passes once the notification worker has mailed the serial engine's start failure.
        /// </summary>
        [Fact]
        public void EngineThatFailsToStartIsMailed()
        {
            // OnStart queues the failure; the notification worker sends it on its next pass (60 s)
            Assert.True(Stage.WaitFor(() => F.S.Mails.Any(m => m.Contains("Engine GLT_Serial failed to start")),
                                      (int)(100 - (DateTime.Now - F.Started).TotalSeconds)), F.S.Output);
        }
    }
}
