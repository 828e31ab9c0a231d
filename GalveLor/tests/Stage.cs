/*
 * Prepares and runs a private copy of GalveLor for one test fixture. The constructors build the
 * run folder, copy bin/, rewrite the config's ports and settings, and write GalveLor.xml.
 * StartSmtp and StartService launch processes whose stdout and stderr collect in one buffer.
 * Client and Duplex open WCF channels on the addresses in the rewritten config. StopService and
 * Dispose end the processes and delete the run folder and the engines' folders.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Xunit;

namespace GalveLor.Tests
{
    /// <summary>
    /// A run folder for GalveLor.exe: bin/'s exe, libraries and config copied to a temp folder, the
    /// config's endpoints and SMTP port moved to this test's ports, and a GalveLor.xml of its own.
    /// </summary>
    public sealed class Stage : IDisposable
    {
        /// <summary>
        /// The parent of the folder that holds the test assembly.
        /// </summary>
        public static readonly string Bin = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(Stage).Assembly.Location), ".."));
        public readonly string Dir, ConfigFile, MailDir;
        readonly int basePort;
        public Process Proc, Smtp;
        readonly StringBuilder output = new StringBuilder();

        // Ports: port, port+1, port+2 for the three endpoints, port+4 for SMTP.
        public Stage(string name, int port)
        {
            basePort = port;
            Dir = Path.Combine(Path.GetTempPath(), "galvelor-test-" + name);
            // A folder left from an earlier run is removed first, since File.Copy below throws
            // when the target already exists.
            if (Directory.Exists(Dir)) Directory.Delete(Dir, true);
            Directory.CreateDirectory(Dir);
            ConfigFile = Path.Combine(Dir, "GalveLor.exe.config");
            MailDir = Path.Combine(Dir, "mail");
        }

        public Stage(string name, int port, bool notifications, params string[] engines) : this(name, port)
        {
            // Copies every .dll and .dll.config, plus every file whose name starts with GalveLor;
            // GalveLor.exe.config must be among them for the load below.
            foreach (string f in Directory.GetFiles(Bin).Where(f => f.EndsWith(".dll") || f.EndsWith(".dll.config") || Path.GetFileName(f).StartsWith("GalveLor")))
                File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)));
            XDocument cfg = XDocument.Load(ConfigFile);
            int n = 0;
            foreach (XElement ep in cfg.Descendants("endpoint"))
                ep.SetAttributeValue("address", ep.Attribute("address").Value.Replace(":" + (8731 + n), ":" + (port + n++)));
            // Single throws unless the config has exactly one network element.
            cfg.Descendants("network").Single().SetAttributeValue("port", port + 4);
            foreach (XElement add in cfg.Descendants("appSettings").Elements("add"))
            {
                string key = add.Attribute("key").Value;
                // Only keys already in the config are changed; none are added.
                if (key == "RunServiceWatcher") add.SetAttributeValue("value", "false");
                if (key == "Notifications") add.SetAttributeValue("value", notifications.ToString());
                if (key == "NotifyClockOffline") add.SetAttributeValue("value", "2");
                if (key == "Recipients") add.SetAttributeValue("value", "ops@example.com");
            }
            cfg.Save(ConfigFile);
            // Written after the copy, so it replaces any GalveLor.xml that came from bin/.
            WriteEngines(Path.Combine(Dir, "GalveLor.xml"), engines);
        }

        public void WriteEngines(string file, params string[] engines)
        {
            // {DIR} in each entry becomes the run folder, and engines keep the order given.
            File.WriteAllText(file, "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n<GalveLorConfig FormatVersion=\"1\">\n<EngineConfigurations>\n" +
                string.Concat(engines).Replace("{DIR}", Dir) + "</EngineConfigurations>\n</GalveLorConfig>\n");
        }

        /// <summary>One engine's entry of GalveLor.xml, its folders under the run folder
        /// (or, for a failing engine, under a path that cannot be created).</summary>
        public static string Engine(string type, string name, bool enabled, int listenPort, string root)
        {
            // Any type other than "Enet" is written as a Serial engine.
            string cfgType = type == "Enet" ? "Ethernet" : "Serial";
            return "<IxnoNor" + type + "Config>" +
                "<ScriptPath>" + root + "/" + name + "/Scripts</ScriptPath><DownloadPath>" + root + "/" + name + "/Downloads</DownloadPath>" +
                "<EventPath>" + root + "/" + name + "/Events</EventPath><EngineName>" + name + "</EngineName>" +
                "<EngineConfigType>" + cfgType + "</EngineConfigType><EngineEnabled>" + enabled.ToString().ToLower() + "</EngineEnabled>" +
                (type == "Enet" ? "<ListenPort>" + listenPort + "</ListenPort><Discoverable>false</Discoverable>" : "") +
                "</IxnoNor" + type + "Config>\n";
        }

        /// <summary>
        /// The output handlers run on other threads, so reads and appends share a lock.
        /// </summary>
        public string Output { get { lock (output) return output.ToString(); } }

        public Process Run(string file, string args, bool stdin = false)
        {
            var psi = new ProcessStartInfo(file, args)
            {
                WorkingDirectory = Dir, UseShellExecute = false, RedirectStandardOutput = true,
                RedirectStandardError = true, RedirectStandardInput = stdin
            };
            // Lets Mono resolve Windows-style paths, with backslashes and any letter case, in the
            // child process.
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            Process p = Process.Start(psi);
            p.OutputDataReceived += (s, e) => { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
            p.ErrorDataReceived += (s, e) => { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
            // Both streams go to the same buffer in the order their lines arrive.
            p.BeginOutputReadLine();
            p.BeginErrorReadLine();
            return p;
        }

        /// <summary>The service under mono-service (its lock file in the run folder), up once its
        /// endpoints answer.</summary>
        public void StartService()
        {
            // -l puts mono-service's lock file and -d its working directory in the run folder, so
            // Dispose removes both.
            Proc = Run("mono-service", "--debug -l:" + Path.Combine(Dir, "svc.lock") + " -d:" + Dir + " GalveLor.exe");
            // "Up" means only that the first endpoint port accepts TCP.
            Assert.True(WaitFor(() => Listening(Port(0)), 60), "service endpoints not up:\n" + Output);
        }

        /// <summary>SIGTERM, as the service's stop; true when the process has ended.</summary>
        public bool StopService()
        {
            // Waits for kill itself to finish, then up to 90 s for the service to end.
            Process.Start("kill", "-TERM " + Proc.Id).WaitForExit();
            return Proc.WaitForExit(90000);
        }

        /// <summary>Debian's aiosmtpd on the config's SMTP port, keeping each mail in MailDir/new.</summary>
        public void StartSmtp()
        {
            // The Mailbox handler keeps MailDir as a maildir, so delivered mails land in
            // MailDir/new.
            Smtp = Run("aiosmtpd", "-n -l 127.0.0.1:" + Port(4) + " -c aiosmtpd.handlers.Mailbox " + MailDir);
            Assert.True(WaitFor(() => Listening(Port(4)), 30), "SMTP stand-in not up:\n" + Output);
        }

        public string[] Mails
        {
            get
            {
                string d = Path.Combine(MailDir, "new");
                // Before the first mail arrives, "new" does not exist, and the result is empty.
                return Directory.Exists(d) ? Directory.GetFiles(d).Select(File.ReadAllText).ToArray() : new string[0];
            }
        }

        public int Port(int n) { return basePort + n; }

        /// <summary>The address the config gives the contract GalveLor.&lt;contract&gt;.</summary>
        public string Address(string contract)
        {
            // Single requires exactly one endpoint for the contract.
            return XDocument.Load(ConfigFile).Descendants("endpoint")
                .Single(e => e.Attribute("contract").Value == "GalveLor." + contract).Attribute("address").Value;
        }

        // The config's binding: binary messages over TCP.
        static Binding Tcp()
        {
            // Every call on these channels fails after 30 s without a reply.
            return new CustomBinding(new BinaryMessageEncodingBindingElement(), new TcpTransportBindingElement()) { SendTimeout = TimeSpan.FromSeconds(30) };
        }

        public T Client<T>(string contract)
        {
            return new ChannelFactory<T>(Tcp(), Address(contract)).CreateChannel();
        }

        public T Duplex<T>(object callback, string contract)
        {
            // The callback object is wrapped so the service's callbacks call its methods.
            return new DuplexChannelFactory<T>(new InstanceContext(callback), Tcp(), Address(contract)).CreateChannel();
        }

        public static bool Listening(int port)
        {
            // Connects and closes at once. A SocketException, such as a refused connection, counts
            // as not listening.
            try { using (var c = new TcpClient("127.0.0.1", port)) return true; }
            catch (SocketException) { return false; }
        }

        public static bool WaitFor(Func<bool> cond, int seconds)
        {
            // Polls every 250 ms until the deadline.
            for (DateTime end = DateTime.Now.AddSeconds(seconds); DateTime.Now < end; Thread.Sleep(250))
                if (cond()) return true;
            // One last check after the loop. A condition that turns true at the deadline still
            // passes, and zero or negative seconds still check once.
            return cond();
        }

        public void Dispose()
        {
            // After a clean StopService, Proc has exited and is skipped.
            foreach (Process p in new[] { Proc, Smtp })
                if (p != null && !p.HasExited) { p.Kill(); p.WaitForExit(10000); }
            // the engines' own folders (IxnoNor.ATSAEAppDir of the service process)
            string app = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "JalvaDex", "IxnoNor");
            // Only engine folders named GLT_* are removed.
            if (Directory.Exists(app))
                foreach (string d in Directory.GetDirectories(app, "GLT_*"))
                    Directory.Delete(d, true);
            // The run folder is removed last, after the processes are gone.
            Directory.Delete(Dir, true);
        }
    }
}
