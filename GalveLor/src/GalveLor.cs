using System;
using System.Reflection;
using System.IO;
using System.ServiceProcess;
using System.Diagnostics;
using NLog;
using System.Windows.Forms;
using GALVEFEN.AEEngine;
using System.Configuration;

namespace GalveLor
{
    public class GalveLor : ServiceBase
    {

        #region Member Variables

        public static Logger GLogger = LogManager.GetLogger("GalveLor");

        // kills the SystemEvents Winform that monitors power state
        // changes.
        protected delegate void CloseFormDelegate();

        // The form that is run to notify the application of
        // power state changes
        protected Form m_SystemEventsForm = null;
        private const string ServiceCfgFile = "GalveLor.xml";
        protected Process m_ServiceWatcherProcess = null;
        public NotificationMgr NotifyMgr;
        private System.ComponentModel.IContainer components;

        #endregion

        #region Constructor/Destructors
        public GalveLor()
        {
            InitializeComponent();

            // This must follow InitializeComponent, which sets ServiceName to "Service1";
            // reversing the order would leave the wrong name.
            ServiceName = "IxnoNor";
            this.AutoLog = true;
            this.CanPauseAndContinue = false;
            this.CanShutdown = true;
            this.CanStop = true;
            this.CanHandlePowerEvent = true;
            EventLog.WriteEntry("GalveLor Created");
            System.Diagnostics.Trace.AutoFlush = true;
            NotifyMgr = new NotificationMgr();
            // When notifications are disabled, NotifyMgr stays null for the life of the service,
            // so every use below is guarded by a null check.
            if (!NotifyMgr.GetSettings().Enabled)
            {
                NotifyMgr = null;
            }
        }
        #endregion
        
        /// <summary>
        /// If the system is going down, or if the 
        /// OS is coming back up from a suspended state, 
        /// shutdown or restart the IxnoNor instances.
        /// </summary>
        /// <param name="powerStatus"></param>
        /// <returns></returns>
        protected override bool OnPowerEvent(PowerBroadcastStatus powerStatus)
        {
            // handle system going into AND returning from standby
            try
            {
                if (powerStatus == PowerBroadcastStatus.Suspend)
                {
                    if (NotifyMgr != null)
                    {
                        NotifyMgr.Stop();
                        NotifyMgr.RemoveAll();
                    }
                    WriteLog(LogLevel.Debug, "GalveLor power status: " + powerStatus.ToString());
                    WriteLog(LogLevel.Info, "GalveLor suspending at " + System.DateTime.Now.ToString());
                    // walk the engines and shut down gracefully
                    foreach (IxnoNor engine in IxnoNor.Engines)
                    {
                        WriteLog(LogLevel.Trace, "Stopping engine " + engine.EngineName);
                        // A failed shutdown is only logged at Trace level. The loop still moves on
                        // to the next engine.
                        if (engine.Shutdown())
                        {
                            WriteLog(LogLevel.Trace, "Engine " + engine.EngineName + " successfully stopped");
                        }
                        else
                        {
                            WriteLog(LogLevel.Trace, "Unable to stop engine " + engine.EngineName);
                        }
                    }
                }
                if (powerStatus == PowerBroadcastStatus.ResumeAutomatic ||
                    powerStatus == PowerBroadcastStatus.ResumeCritical ||
                    powerStatus == PowerBroadcastStatus.ResumeSuspend)
                {
                    WriteLog(LogLevel.Debug, "GalveLor power status: " + powerStatus.ToString());
                    WriteLog(LogLevel.Info, "GalveLor resuming at " + System.DateTime.Now.ToString());
                    if (NotifyMgr != null)
                    {
                        NotifyMgr.Start();
                    }
                    // walk the enabled engines and restart them
                    foreach (IxnoNor engine in IxnoNor.Engines)
                    {
                        // On resume, only enabled engines in the Tuning state are restarted.
                        // Engines in any other state are left as they are.
                        if (engine.Configuration.EngineEnabled &&
                            engine.EngineState == EngineStateType.Tuning)
                        {
                            WriteLog(LogLevel.Trace, "Starting engine " + engine.EngineName);
                            if (engine.Start())
                            {
                                WriteLog(LogLevel.Trace, "Engine " + engine.EngineName + " started");
                            }
                            else
                            {
                                string msg = "Engine " + engine.EngineName + " failed to start";
                                if (NotifyMgr != null)
                                {
                                    NotifyMgr.SendNotification(msg);
                                }
                                WriteLog(LogLevel.Trace, "Engine " + engine.EngineName + " failed to start");
                            }
                            if (NotifyMgr != null)
                            {
                                // The engine is registered with NotifyMgr whether or not it
                                // started, because suspend removed every engine with RemoveAll.
                                NotifyMgr.AddEngine(engine);
                            }
                        }
                    }
                }
                // Any exception is swallowed, so the power event always reports true.
                return true;
            }
            catch (Exception)
            {
                return true;
            }
        }

        #region Winform Controls
        
        /// <summary>
        /// Executes the SystemEvents form
        /// </summary>
        public void RunSystemEventsForm()
        {
            if (m_SystemEventsForm == null)
            {
                m_SystemEventsForm = new SystemEventsForm();
                // Application.Run blocks this thread until the form closes. The null check means a
                // second call made while the form exists returns at once instead of starting
                // another loop.
                Application.Run(m_SystemEventsForm);
            }
        }

        /// <summary>
        /// Destroys the winform running to keep the service alive
        /// </summary>
        protected void DoCloseSystemEventsForm()
        {
            if (m_SystemEventsForm != null)
            {
                m_SystemEventsForm.Close();
                m_SystemEventsForm = null;
            }
        }

        /// <summary>
        /// Kills the winform
        /// </summary>
        public void StopSystemEventsForm()
        {
            // Close the Winform.  
            if (m_SystemEventsForm != null)
            {
                // BeginInvoke runs the close on the thread that owns the form, the one blocked in
                // Application.Run. Calling Close directly from another thread would be a
                // cross-thread call.
                m_SystemEventsForm.BeginInvoke(new CloseFormDelegate(DoCloseSystemEventsForm));
            }
        }
        #endregion

        #region Service methods

        /// <summary>
        /// Override the ServiceMainCallBack.
        /// </summary>
        /// <param name="argCount"></param>
        /// <param name="argPointer"></param>
        public new void ServiceMainCallback(int argCount, IntPtr argPointer)
        {
            // This hides ServiceBase.ServiceMainCallback rather than overriding it, so it is
            // reached only through a reference typed as GalveLor.
            base.ServiceMainCallback(argCount, argPointer);
        }

        // Configuration Management
        #region Configuration Management

        public GalveLorConfig ServiceConfiguration
        {
            get
            {
                // Every get reads the file from disk again, and the setter ignores null. Each
                // access to this property is a separate read or write.
                return GalveLorConfig.ReadConfiguration(this.ConfigFilePath);
            }
            set
            {
                if (value != null)
                {
                    GalveLorConfig.WriteConfiguration(this.ConfigFilePath, value);
                }
            }
        }

        /// <summary>
        /// Save the engine configurations to the service configuration file
        /// </summary>
        /// <returns>true if the save was successful</returns>
        /// <remarks>This method will only update the service configuration file
        /// if one or more engine configurations have changed</remarks>
        public bool SaveEngineConfigurations()
        {
            bool needsToBeWritten = false;
            IxnoNorConfig config;
            GalveLorConfig serviceConfig = new GalveLorConfig();
            // Walk the engines and create the configuration file
            foreach (IxnoNor engine in IxnoNor.Engines)
            {
                config = engine.Configuration;
                if (config != null)
                {
                    serviceConfig.EngineConfigurations.Add(config);
                    // The file is rewritten only if at least one engine configuration is modified.
                    // When it is rewritten, every non-null configuration is written, not just the
                    // changed ones. Engines with a null Configuration are left out of the file.
                    if (config.IsModified)
                    {
                        needsToBeWritten = true;
                    }
                }
            }
            if (needsToBeWritten)
                return GalveLorConfig.WriteConfiguration(this.ConfigFilePath, serviceConfig);
            // Nothing changed, so there is nothing to write, and that counts as success.
            return true;
        }
        #endregion 
        #endregion

        #region Service methods
        /// <summary>
        /// Write to the service log
        /// </summary>
        /// <param name="msg"></param>
        public static void WriteLog(LogLevel level, string msg, Exception ex = null)
        {
            if (ex == null)
            {
                GLogger.Log(level, msg);
            }
            else
            {
                // Passing the exception separately lets NLog record its type and stack trace along
                // with the message.
                GLogger.Log(level, ex, msg);
            }
        }

        /// <summary>
        /// Builds the path to the engine service configuration file.
        /// </summary>
        /// <remarks>
        /// The location of the file is assumed to be the same as the executing assembly.
        /// </remarks>
        public string ConfigFilePath
        {
            get
            {
                try
                {
                    Assembly asm = Assembly.GetExecutingAssembly();
                    // The path is resolved next to the assembly rather than the working directory,
                    // since a service's working directory is not its install folder.
                    return Path.Combine(Path.GetDirectoryName(asm.Location), ServiceCfgFile);
                }
                catch (Exception ex)
                {
                    WriteLog(LogLevel.Error, "GalveLor Error in ConfigFilePath().", ex);
                    // The fallback is a bare file name, which resolves against the current
                    // directory.
                    return ServiceCfgFile;
                }
            }
        }

        /// <summary>
        /// Create the engines described by the service configuration file
        /// </summary>
        /// <returns>the number of engines, or -1 on error</returns>
        public int Load()
        {
            try
            {
                WriteLog(LogLevel.Debug, "GalveLor entering Load() Function");

                // Load the configuration file
                GalveLorConfig config = this.ServiceConfiguration;
                // A missing file and a file with zero engines are treated the same way: two
                // default engines, Ethernet and Serial, are created and saved back immediately.
                if (config == null || config.EngineConfigurations.Count < 1)
                {
                    WriteLog(LogLevel.Debug, "GalveLor unable to load service configuration. Creating default engines");
                    //this is first run or an error occurred, so lets create a basic
                    //configuration and pass it back so a caller can display it
                    //later
                    config = new GalveLorConfig();
                    IxnoNorEnetConfig ecfg = new IxnoNorEnetConfig("Ethernet");
                    config.EngineConfigurations.Add(ecfg);
                    IxnoNorSerialConfig scfg = new IxnoNorSerialConfig("Serial");
                    config.EngineConfigurations.Add(scfg);
                    this.ServiceConfiguration = config;
                }
                //lets walk the configuration and create the engines

                foreach (IxnoNorConfig engCfg in config.EngineConfigurations)
                {
                    Type t = engCfg.GetType();
                    WriteLog(LogLevel.Debug, string.Format("GalveLor creating {0} engine configuration",engCfg.ToString()));
                    // The exact type is compared, so a configuration of any other type, including
                    // a subclass of these two, creates no engine and is skipped without a log
                    // entry.
                    if (t == typeof(IxnoNorEnetConfig))
                    {
                        IxnoNorEnetConfig cfg = (IxnoNorEnetConfig)engCfg;
                        IxnoNorEnet eng = new IxnoNorEnet(cfg);
                        // Engines go into the static IxnoNor.Engines list. Calling Load again
                        // adds a second set of engines, because the list is never cleared here.
                        IxnoNor.Engines.Add(eng);
                    }
                    else if (t == typeof(IxnoNorSerialConfig))
                    {
                        IxnoNorSerialConfig scfg = (IxnoNorSerialConfig)engCfg;
                        IxnoNorSerial seng = new IxnoNorSerial(scfg);
                        IxnoNor.Engines.Add(seng);
                    }
                }
                // This counts every engine in the static list, not only the ones created by this
                // call.
                return IxnoNor.Engines.Count;
            }
            catch (Exception ex)
            {
                WriteLog(LogLevel.Error, "GalveLor Error in Load().", ex);
            }
            return -1;
        }

        public void StartServiceWatcher()
        {
            try
            {

                Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                AppSettingsSection appSettings = config.AppSettings;
                KeyValueConfigurationElement runWatcherValue = appSettings.Settings["RunServiceWatcher"];
                if (runWatcherValue != null)
                {
                    bool runWatcher = false;
                    // Only a value that parses as false disables the watcher. A missing key, an
                    // unparseable value or "true" all let it start.
                    if (Boolean.TryParse(runWatcherValue.Value, out runWatcher) && !runWatcher)
                        return;
                }

                Process[] watchers = Process.GetProcessesByName("GalveLorWatcher");
                // The watcher is started only if no process by that name exists. If one is already
                // running, m_ServiceWatcherProcess stays null.
                if (watchers == null || watchers.Length == 0)
                {
                    var location = Assembly.GetExecutingAssembly().Location;
                    var assemblyDir = Path.GetDirectoryName(location);
                    m_ServiceWatcherProcess = Process.Start(Path.Combine(assemblyDir, "GalveLorWatcher.exe"));
                }
            }
            catch (Exception ex)
            {
                m_ServiceWatcherProcess = null;
                Console.WriteLine(ex.Message);
            }
        }

        protected override void OnStart(string[] args)
        {
            WriteLog(LogLevel.Info, "GalveLor starting.");
            // Load the service configuration and build the engines
            Load();

            if (NotifyMgr != null)
            {
                NotifyMgr.Start();
            }

            // Start the enabled engines
            foreach (IxnoNor engine in IxnoNor.Engines)
            {
                if (engine.Configuration.EngineEnabled)
                {
                    WriteLog(LogLevel.Info, string.Format("GalveLor starting Engine {0}.", engine.EngineName));
                    if (NotifyMgr != null)
                    {
                        // The engine is registered before Start, so NotifyMgr already tracks an
                        // engine that then fails to start.
                        NotifyMgr.AddEngine(engine);
                    }
                    if (!engine.Start())
                    {
                        String error = string.Format("GalveLor Engine {0} failed to start. {1}", engine.EngineName, engine.LastErrorMessage);
                        WriteLog(LogLevel.Error, error);
                        if (NotifyMgr != null)
                        {
                            NotifyMgr.SendNotification(error);
                        }
                    }
                }
            }

            // The watcher is launched last, after every enabled engine has been given a start
            // attempt.
            this.StartServiceWatcher();
        }

        /// <summary>
        /// Called just before the service responds to a shutdown
        /// </summary>
        /// <remarks>
        /// The service is gracefully shutdown by shutting down
        /// each engine cleanly and saving the engine configurations.
        /// </remarks>
        protected override void OnShutdown()
        {
            WriteLog(LogLevel.Debug, "GalveLor shutting down.");

            if (NotifyMgr != null)
            {
                NotifyMgr.Stop();
                NotifyMgr.RemoveAll();
            }

            foreach (IxnoNor engine in IxnoNor.Engines)
            {
                try
                {
                    // Each engine has its own try block, so one engine that throws does not stop
                    // the others from being shut down.
                    if (engine.IsRunning())
                    {
                        engine.Shutdown();
                    }
                }
                catch (Exception ex)
                {
                    WriteLog(LogLevel.Error, "GalveLor Error in OnShutdown().", ex);
                }
            }
        	try
        	{
                // Configurations are saved only after all engines have been shut down.
                this.SaveEngineConfigurations();
                base.OnShutdown();
        	}
        	catch (Exception ex)
        	{
                WriteLog(LogLevel.Error, "GalveLor Error in OnShutdown().", ex);
        	}
        }

        /// <summary>
        /// Called just before the service responds to a stop
        /// </summary>
        /// <remarks>
        /// The service is gracefully stopped by shutting down
        /// each engine cleanly and saving the engine configurations.
        /// </remarks>
        protected override void OnStop()
        {
            WriteLog(LogLevel.Info, "GalveLor stopping.");
            // Close the services contact with the engine devices
            if (NotifyMgr != null)
            {
                NotifyMgr.Stop();
                NotifyMgr.RemoveAll();
            }

            if (m_ServiceWatcherProcess != null)
            {
                // Close only releases this object's handle on the watcher; it does not end the
                // watcher process, which keeps running after the service stops.
                m_ServiceWatcherProcess.Close();
                m_ServiceWatcherProcess = null;
            }

            foreach (IxnoNor engine in IxnoNor.Engines)
            {
                try
                {
                    if (engine.IsRunning())
                    {
                        engine.Shutdown();
                    }
                }
                catch (Exception ex)
                {
                    WriteLog(LogLevel.Error, "GalveLor Error in OnStop().", ex);
                }
            }
            try
            {
                this.SaveEngineConfigurations();
                base.OnStop();
                // ExitCode is set to 0 only if saving and base.OnStop both complete without
                // throwing.
                ExitCode = 0;
            }
            catch (Exception ex)
            {
                WriteLog(LogLevel.Error, "GalveLor Error in OnStop().", ex);
            }
        }
        #endregion Service methods

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ServiceName = "Service1";
        }
    }
}
