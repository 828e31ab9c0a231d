/*
 * Provides the abstract base for clock engines: a process-wide list of engines, each owning its
 * clocks in a concurrent dictionary keyed by clock ID string, with a worker thread that derived
 * classes supply through EngineExec. Start prepares configuration, logging, clock storage and an
 * optional SQL writer factory, reloads clocks, launches the thread and waits for it to set the run
 * event; Shutdown clears that event, stops clock work and releases writers. A static timer
 * restarts engines whose run event is still set but whose state fell to STOPPED. DoCommand turns
 * text commands into clock task sequences, file transfers and script runs.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using NLog;
using NLog.Config;
using NLog.Layouts;
using NLog.Targets;
using GALVEFEN.AEClocks;
using GALVEFEN.AEComm;
using System.Data;
using System.Reflection;
using System.Linq.Expressions;
using System.Diagnostics;
using System.Collections.Concurrent;

namespace GALVEFEN.AEEngine
{
    public abstract class IxnoNor : IAEEngine, IAELogger
    {
        /// <summary>
        /// Resolves to a folder under the machine-wide common application data directory, so every
        /// user account on the host sees the same engine data location.
        /// </summary>
        public static string ATSAEAppDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"JalvaDex\IxnoNor");
        public static string ATSAERegRoot = @"HKEY_LOCAL_MACHINE";
        public static string ATSAERegKey = @"Software\JalvaDex\IxnoNor";
        /// <summary>
        /// Process-wide registry of engines, read by FindEngineName, FindEngineID, IsUnique and the
        /// watchdog timer; each engine's finalizer removes it from this list.
        /// </summary>
        public static SimpleConcurrentList<IxnoNor> Engines = new SimpleConcurrentList<IxnoNor>();
        /// <summary>
        /// One static timer serves all engines: its first tick comes 60 seconds after the type is
        /// initialized and then every 60 seconds, running EngineWatcher on a thread-pool thread
        /// rather than on any engine thread.
        /// </summary>
        protected static Timer EngineWatchTimer = new Timer(EngineWatcher, null, 60000, 60000);
        /// <summary>
        /// Shared fallback logger used before an engine's own NLog target exists or when writing to
        /// that target fails.
        /// </summary>
        private static Logger GLogger = LogManager.GetLogger("IxnoNor");

        /// <summary>
        /// Three extensions drive file routing: script files, the pending name a script takes while
        /// a clock processes it, and download files; RunInteractiveFile and WriteEngineFileData
        /// choose directories by comparing against these case-insensitively.
        /// </summary>
        public const string ScriptFileExtension = ".sld";
        public const string ScriptFilePendingExtension = ".stmp";
        public const string DownloadFileExtension = ".dld";

        /// <summary>
        /// Seconds between time-sync checks; Initialize may replace it from the application's
        /// config file, and because it is static the last engine initialized decides the value for
        /// all engines.
        /// </summary>
        public static int TimeSyncCheckInterval = 60;  //default every 60 seconds

        #region Event Handling 
        // subscribe to this event to receive status of the engine 
        // set error messages 
        // etc. 
        event EventHandler<IxnoNorEventArg> _IxnoNorEvent;
        /// <summary>
        /// Engine-level notifications such as StateChange; handlers run on whichever thread changes
        /// the state, which for EngineState is inside the status lock.
        /// </summary>
        public event EventHandler<IxnoNorEventArg> IxnoNorEvent
        {
            add { _IxnoNorEvent += value; }
            remove { _IxnoNorEvent -= value; }
        }

        event EventHandler<IxnoNorClockEventArg> _IxnoNorClockEvent;
        /// <summary>
        /// Carries per-clock notifications: clock added or removed, and every clock status event
        /// relayed through OnClockEvent.
        /// </summary>
        public event EventHandler<IxnoNorClockEventArg> IxnoNorClockEvent
        {
            add { _IxnoNorClockEvent += value; }
            remove { _IxnoNorClockEvent -= value; }
        }
        #endregion

        // engine worker thread implemented by the derived engine
        protected abstract void EngineExec();

        public abstract bool AddUserClock(ClockDetails details);

        // process to watch over all the engines 
        // - restart terminated engines 
        private static void EngineWatcher(object o)
        {
            // Watchdog pass: an engine whose run event is still set (it was meant to be running)
            // but whose state reads STOPPED is treated as having died, and gets a full Shutdown
            // followed by Start on this timer thread.
            foreach (IxnoNor e in IxnoNor.Engines)
            {
                if (e.RunEnabled == true)
                {
                    if (e.EngineState == EngineStateType.STOPPED)
                    {
                        // clean up the current engine 
                        Console.WriteLine("Abnormal engine termination detected. Attempting to restart engine:" + e.EngineName);
                        e.WriteLog(AELogLevel.ERROR, "Abnormal engine termination detected. Attempting to restart engine");
                        // Shutdown returns false when another shutdown is already under way or
                        // when the worker did not signal its end within the wait, and in that case
                        // no restart is tried.
                        if (e.Shutdown())
                        {
                            // Restart a new thread 
                            e.Start();
                        }
                        else
                        {
                            Console.WriteLine("Unable to perform engine shutdown. Engine " + e.EngineName + " not restarted." + e.EngineName);
                            e.WriteLog(AELogLevel.ERROR, "Unable to perform engine shutdown. Engine not restarted");
                            // Clearing the run event makes RunEnabled false, so later watchdog
                            // ticks stop retrying this engine until something sets the event
                            // again.
                            e.m_hRunEvent.Reset();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Raises IxnoNorEvent synchronously on the calling thread; with no subscribers nothing is
        /// allocated.
        /// </summary>
        protected void FireEngineUpdate(EngineEventType e)
        {
            if (_IxnoNorEvent != null)
            {
                _IxnoNorEvent(this, new IxnoNorEventArg(e, this));
            }
        }
        
        protected void FireEngineClockUpdate(EngineEventType e, AEClock clock)
        {
            if (_IxnoNorEvent != null)
            {
                IxnoNorClockEventArg newEventArgs = new IxnoNorClockEventArg(this, e, clock);
                // The clock delegate is read into a local before the null-conditional call, so an
                // unsubscribe on another thread between the read and the call cannot leave a null
                // delegate being invoked.
                EventHandler<IxnoNorClockEventArg> eventHandler = this._IxnoNorClockEvent;
                eventHandler?.Invoke(this, newEventArgs);
            }
        }

        /// <summary>
        /// Used by OnClockEvent to forward every clock status change; the argument is passed
        /// through unchanged to each IxnoNorClockEvent handler.
        /// </summary>
        protected void FireEngineClockEvent(IxnoNorClockEventArg args)
        {
            if (_IxnoNorClockEvent != null)
            {
                _IxnoNorClockEvent(this, args);
            }
        }

        public static IxnoNor FindEngineName(string engineName)
        {
            try
            {
                if (String.IsNullOrEmpty(engineName))
                {
                    return null;
                }

                // First throws when no engine has the name, and the catch turns that into null;
                // names are compared case-sensitively here, unlike clock names.
                return Engines.First(x => x.EngineName == engineName);
            }
            catch (Exception e)
            {
                return null;
            }
        }

        public static IxnoNor FindEngineID(string engineID)
        {
            try
            {
                if (String.IsNullOrEmpty(engineID))
                {
                    return null;
                }

                Guid id;
                // A string that is not a valid GUID returns null at once; a valid GUID with no
                // matching engine makes First throw, which the catch also maps to null.
                if (Guid.TryParse(engineID, out id))
                {
                    return Engines.First(x => x.EngineID.Equals(id));
                }
                return null;
            }
            catch (Exception e)
            {
                return null;
            }
        }

        /// <summary>
        /// Case-sensitive comparison; a null name is unique only while no registered engine has a
        /// null name. The EngineName setter relies on this to drop duplicate names.
        /// </summary>
        public static bool IsUnique(string eName)
        {
            foreach (IxnoNor e in Engines)
            {
                if (eName == e.EngineName)
                    return false;
            }
            return true;
        }

        // return true if a shutdown was requested 
        public static bool IsCanceled(WaitHandle hCancel)
        {
            if (hCancel == null)
            {
                return false;
            }
            // WaitOne with a zero timeout only tests the handle and never blocks; a null handle
            // means no cancel was ever requested.
            return hCancel.WaitOne(0);
        }
        
        public AEClock[] Clocks
        {
            get
            {
                try
                {
                    // Callers get null, not an empty array, both when the dictionary is gone and
                    // when it holds no clocks, so any loop over Clocks must test for null first.
                    if (m_clocks == null)
                    {
                        return null;
                    }

                    if (m_clocks.Count < 1)
                    {
                        return null;
                    }

                    // build a new array 
                    List<AEClock> newList = new List<AEClock>();
                    // Copies the current values into a new array, so callers can iterate while
                    // clocks are added or removed on other threads without touching the live
                    // dictionary.
                    foreach (KeyValuePair<string, EngineClockInfo> kpair in m_clocks)
                    {
                        newList.Add(kpair.Value.Clock);
                    }
                    return newList.ToArray();
                }
                catch (Exception e)
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Reads the concurrent dictionary's count directly; the value may already be stale by the
        /// time the caller uses it.
        /// </summary>
        public int ClockCount
        {
            get
            {
                // no locking because count is not incremental - it is snapshot
                return m_clocks.Count;
            }
        }

        public IxnoNorConfig Configuration
        {
            get
            {
                bool bLocked = false;
                try
                {
                    // Configuration access is guarded by m_syncLock, the same lock used for the
                    // shutdown flag, pause flag and thread reference; the lock is reentrant, so
                    // code already holding it can read Configuration.
                    Monitor.Enter(GetSyncObject(), ref bLocked);
                    return m_engineConfig;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(GetSyncObject());
                    }
                }
            }
            set
            {
                bool bLocked = false;
                try
                {
                    Monitor.Enter(GetSyncObject(), ref bLocked);
                    m_engineConfig = value;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(GetSyncObject());
                    }
                }
            }
        }

        /// <summary>
        /// Returns the same configuration object as Configuration but without taking the lock,
        /// typed through the interface.
        /// </summary>
        public IAEEngineConfig GetIEngineConfig
        {
            get
            {
               return m_engineConfig;
            }
        }

        /// <summary>
        /// Two separate locks: m_syncLock for configuration, run and pause control,
        /// m_syncStatusLock for state and start time. Pause and Resume take m_syncLock and then set
        /// EngineState, which takes the status lock, so code that nests them should keep that
        /// order.
        /// </summary>
        protected object GetSyncObject()
        {
            return m_syncLock;
        }

        protected object GetStatusSyncObject()
        {
            return m_syncStatusLock;
        }
        #region Protected members 
        protected IxnoNorConfig m_engineConfig = null;     // init engine with a file 
        protected bool m_bPaused = false;                      // signal the engine is paused 
        protected string m_engineName = null;
        protected Guid m_engineID;

        /// <summary>
        /// All three events are manual-reset: once set they stay set until Reset, so WaitOne(0)
        /// checks such as RunEnabled read a level rather than consuming a pulse.
        /// </summary>
        protected EventWaitHandle m_hRunEvent = null;        // running indicator, set when running, cleared when asked kill itself 
        protected EventWaitHandle m_hPauseEvent = null;      // set when engine is paused 
        /// <summary>
        /// Shutdown waits up to 10 seconds on this handle; this class only resets it, so the worker
        /// thread is what must set it when it ends.
        /// </summary>
        protected EventWaitHandle m_hEndEvent = null;        // set when engine thread dies? 
        protected Thread m_engineThread = null;
        /// <summary>
        /// Stays true for the length of Shutdown; AddClock and Start refuse to act while it is set.
        /// </summary>
        private bool m_bShuttingDown = false;
        private object m_syncLock = null;
        private object m_syncStatusLock = null;

        // Clock private members 
        internal IxnoNorClockWatcher m_clockWatcher = null;
        private IAEClockDataStorage m_IEngineClockStorage = null;
        /// <summary>
        /// Created in Start only when an engine-specific SQL writer config file exists, and
        /// released and cleared in Shutdown; IsReady consults it only when non-null.
        /// </summary>
        protected IAEClockDataWriterFactory m_ISQLDataWriterFactory = null;           // factory class to write clock events to database

        // status information 
        protected EngineStateType m_engineState = EngineStateType.STOPPED;
        protected DateTime m_engineStartTime;
        protected string m_lastErrorMesssage = null;
        protected Logger m_logger = null;
        protected NLog.Targets.FileTarget m_logTarget = null;

        // keep a hash table of the clocks managed by the engine 
        protected class EngineClockInfo
        {
            /// <summary>
            /// Pairs a clock with an optional per-clock storage; a null storage means
            /// GetClockStorage falls back to the engine-wide storage.
            /// </summary>
            public EngineClockInfo(AEClock clk, IAEClockDataStorage stg = null)
            {
                m_Clock = clk;
                m_IClockStorage = stg;
            }
            /// <summary>
            /// When finalized, releases the clock's slot in its storage by clock name, so a storage
            /// assigned here is tied to this object's lifetime unless swapped out first with
            /// SetClockStorage.
            /// </summary>
            ~EngineClockInfo()
            {
                if (m_IClockStorage != null)
                {
                    m_IClockStorage.Release(m_Clock.ClockName);
                    m_IClockStorage = null;
                }
            }

            /// <summary>
            /// Swaps in a new storage and hands back the previous one without releasing it; the
            /// caller becomes responsible for the returned storage.
            /// </summary>
            public IAEClockDataStorage SetClockStorage(IAEClockDataStorage iStg)
            {
                IAEClockDataStorage current = m_IClockStorage;
                m_IClockStorage = iStg;
                return current;
            }

            public IAEClockDataStorage ClockStorage
            {
                get
                {
                    return m_IClockStorage;
                }
            }

            public AEClock Clock
            {
                get
                {
                    return m_Clock;
                }
            }
            private AEClock m_Clock = null;
            private IAEClockDataStorage m_IClockStorage = null;
        }

        /// <summary>
        /// Keyed by ClockID.ToString(), so lookups by name or serial number have to scan every
        /// value, while removal goes straight to the key.
        /// </summary>
        private ConcurrentDictionary<string, EngineClockInfo> m_clocks = null;              // internal rep. of clocks we have 

        /// <summary>
        /// Tracks one clock's script file through its life: loaded into a sequence, renamed to the
        /// pending extension while running, then deleted on success or moved to the problem
        /// directory on failure, driven by OnClockEvent.
        /// </summary>
        protected class EngineScriptHelper 
        {

            public EngineScriptHelper(AEClock clk, string errDir)
            {
                m_targetClock = clk;
                m_scriptErrDir = errDir;
            }
            ~EngineScriptHelper()
            {
            }

            public static string[] GetClockPendingScripts(string scriptDir, string clockName)
            {
                if (String.IsNullOrEmpty(clockName))
                {
                    return null;
                }

                if (!Directory.Exists(scriptDir))
                {
                    return null;
                }

                // Matches files whose names begin with the clock name and end with the pending
                // extension; for a clock named Gate this also picks up files of a clock named
                // Gate2, since the wildcard follows the name directly.
                return Directory.GetFiles(scriptDir, clockName + "*" + ScriptFilePendingExtension);
            }

            public static void DeleteClockPendingScripts(string scriptDir, string clockName)
            {
                // Deletes every pending file matched by GetClockPendingScripts; a delete that
                // throws stops the loop and passes the exception to the caller.
                string[] pendingScripts = GetClockPendingScripts(scriptDir, clockName);

                if (pendingScripts != null)
                {
                    foreach (string sCript in pendingScripts)
                    {
                        // Note:  we don't check to see if file is locked because we assume
                        // the terminal is disconnected currently
                        File.Delete(sCript);
                    }
                }
            }

            // script file helpers
            // return script file task sequence 
            public ClockTaskSequence LoadTargetScript(string scriptPath)
            {
                int err_line = 0;
                // The script is parsed by the clock itself; a null result means parsing failed,
                // and err_line then holds the failing line but is not returned.
                this.m_clockSequence = this.m_targetClock.LoadScriptFile(scriptPath, ref err_line, false);
                if (m_clockSequence != null)
                {
                    m_scriptFile = scriptPath;
                    // A fresh sequence ID is stamped on the loaded sequence; OnClockEvent compares
                    // status events against it, so only this load's completion moves or deletes
                    // files.
                    m_scriptSequenceID = Guid.NewGuid();
                    m_clockSequence.SequenceID = m_scriptSequenceID;

                }
                return m_clockSequence;
            }

            public string GetScriptPendingFileName(string srcScript)
            {
                if (String.IsNullOrEmpty(srcScript))
                {
                    srcScript = this.m_scriptFile;
                }

                if (String.IsNullOrEmpty(srcScript))
                {
                    return null;
                }

                // Keeps the directory and base name and swaps the extension: a script at
                // dir\Gate.sld maps to dir\Gate.stmp. A null or empty argument falls back to the
                // file recorded by LoadTargetScript.
                string fileName = Path.GetFileNameWithoutExtension(srcScript);
                string dirName = Path.GetDirectoryName(srcScript);

                string pendingFileName = fileName + ScriptFilePendingExtension;
                return Path.Combine(dirName, pendingFileName);

            }

            public bool IsScriptPending(string srcScript)
            {
                try
                {
                    // Any failure in building the name or probing the file is reported as not
                    // pending.
                    return File.Exists(GetScriptPendingFileName(srcScript));
                }
                catch (Exception e)
                {
                    return false;
                }
            }

            /// <summary>
            /// Renames the script to its pending name so it is not picked up again while the clock
            /// runs it; returns false when there is no file name, the source is missing, a pending
            /// file already exists, or the move throws.
            /// </summary>
            public bool MoveScripttoPending(string srcScript = null)
            {
                try
                {
                    if (String.IsNullOrEmpty(srcScript))
                    {
                        srcScript = this.m_scriptFile;
                    }

                    if (String.IsNullOrEmpty(srcScript))
                    {
                        return false;
                    }

                    // ensure it exists 
                    if (!File.Exists(srcScript))
                    {
                        return false;
                    }

                    // create a temp file name 
                    string pendingFilePath = GetScriptPendingFileName(srcScript);

                    // An existing pending file blocks the move instead of being overwritten, so a
                    // script already in progress for the same base name is left alone.
                    if (File.Exists(pendingFilePath))
                    {
                        return false;
                    }
                    else
                    {
                        File.Move(srcScript, pendingFilePath);
                        return true;
                    }
                }
                catch (Exception e)
                {
                    return false;
                }
            }

            public bool MoveScriptToProblemDir(string srcPath, bool bAppendDate = true)
            {
                try
                {
                    if (String.IsNullOrEmpty(srcPath))
                    {
                        return false;
                    }

                    // add the time 
                    string errScript;
                    string shortDate = "";
                    // The base name drops the extension, so a pending file is moved back under the
                    // script extension: dir\Gate.stmp becomes <errDir>\Gate_ followed by a
                    // yyyy_MM_dd_HH_mm_ss local timestamp and .sld, or just Gate.sld when
                    // bAppendDate is false.
                    string baseName = Path.GetFileNameWithoutExtension(srcPath);

                    StringBuilder sb = new StringBuilder(baseName);
                    if (bAppendDate == true)
                    {
                        // ifwe one alreaddy exists.... then overwrite it 
                        DateTime curTime = DateTime.Now;
                        shortDate = curTime.ToString("yyyy_MM_dd_HH_mm_ss");
                        sb.AppendFormat("_{0}{1}", shortDate, ScriptFileExtension);
                    }
                    else
                    {
                        sb.AppendFormat("{0}", ScriptFileExtension);
                    }
                    // move the previous one
                    errScript = Path.Combine(m_scriptErrDir, sb.ToString());

                    // Removing an existing file of the same name first keeps File.Move from
                    // failing on a collision; without the timestamp this replaces the earlier
                    // problem copy.
                    if (File.Exists(errScript))
                    {
                        File.Delete(errScript);
                    }

                    // move the file to the problem directory
                    File.Move(srcPath, errScript);

                    return true;
                }
                catch 
                {
                    return false;
                }
            }

            /// <summary>
            /// Expected to be subscribed to the target clock's status event; it reacts only to
            /// SEQUENCE_STATUS events for its own sequence whose task status is COMPLETED, and
            /// ignores everything else.
            /// </summary>
            public void OnClockEvent(object src, ClockStatusEventArgs args)
            {
                // ignore the event check to make sure if is a event source or in relation
                // if it is successful/error etc

                if (args == null)
                {
                    return;
                }
                if (args.ClockEventType == ClockStatusEventType.SEQUENCE_STATUS)
                {

                    // only identified if the sequences match the file processing
                    if (this.m_scriptSequenceID != args.sequenceID)
                    {
                        return;
                    }

                    if (args.TaskStatus != ClockTaskCtrlStatus.COMPLETED)
                    {
                        return;
                    }

                    string pendingFilePath;
                    IAEEngine parentEngine = this.m_targetClock.GetClockEngine();
                    // Unsubscribes before acting, so the file handling below happens at most once
                    // per subscription even if the clock raises further events for this sequence.
                    this.m_targetClock.ClockStatusEvent -= OnClockEvent;
                    // COMPLETED and STOPPED both count as a clean finish: the pending copy is
                    // deleted and an information entry logged; any other sequence status sends the
                    // pending file to the problem directory and logs an error.
                    if (args.SequenceStatus == ClockSequencesStatus.COMPLETED ||
                        args.SequenceStatus == ClockSequencesStatus.STOPPED)
                    {
                        // we should not have any exceptions, so script completed, delete the selected script file 
                        // get file source.. 
                        if (this.m_clockSequence.SequenceType == ClockTaskSequeceType.SCRIPT)
                        {
                            try
                            {
                                string srcfile = null;
                                if (String.IsNullOrEmpty(this.m_scriptFile))
                                {
                                    srcfile = this.m_clockSequence.SourceUrl;
                                }

                                // reconstruct file name
                                pendingFilePath = GetScriptPendingFileName(this.m_scriptFile);

                                // delete pending file incompleted
                                if (File.Exists(pendingFilePath) == true)
                                {
                                    // Only the pending copy is deleted; the file path is rebuilt
                                    // from m_scriptFile through GetScriptPendingFileName.
                                    File.Delete(pendingFilePath);
                                }

                                if (parentEngine != null)
                                {
                                    parentEngine.WriteLog(AELogLevel.INFORMATION, String.Format("Terminal {0} completed processing script {1}", m_targetClock.ClockName, this.m_scriptFile));
                                }

                            }
                            catch (Exception e)
                            {
                                // just eat it??? well.... 
                            }
                        }
                    }
                    else
                    {
                        // we need to move the script to the problem file
                        try
                        {
                            // File moves apply only to SCRIPT sequences, but the error log below
                            // is written for any sequence type that reaches this branch.
                            if (this.m_clockSequence.SequenceType == ClockTaskSequeceType.SCRIPT)
                            {
                                pendingFilePath = GetScriptPendingFileName(this.m_scriptFile);

                                // move the script to the error directory
                                this.MoveScriptToProblemDir(pendingFilePath);
                            }

                            if (parentEngine != null)
                            {
                                parentEngine.WriteLog(AELogLevel.ERROR, String.Format("Terminal {0} failed processing script {1}. Move to problem directory.", m_targetClock.ClockName, this.m_scriptFile));
                            }
                        }
                        catch (Exception /*e*/)
                        {
                            // just eat it??? well.... 
                        }
                    }
                }
            }

            /// <summary>
            /// Public fields set by the constructor and LoadTargetScript; the event handler reads
            /// them from the clock's event thread.
            /// </summary>
            public AEClock m_targetClock = null;
            public ClockTaskSequence m_clockSequence = null;
            public string m_scriptErrDir;
            public string m_scriptFile;
            public Guid m_scriptSequenceID;
        }
        #endregion

        #region Constructors/Destructor/Initialize 
        /// <summary>
        /// Builds an engine with no configuration; Start later refuses to run until Configuration
        /// is assigned.
        /// </summary>
        protected IxnoNor()
        {
            m_engineConfig = null;
            Initialize();
        }

        protected IxnoNor(IxnoNorConfig eCfg)
        {
            m_engineConfig = eCfg;
            Initialize();
            // The name goes through the EngineName setter, so a name already used by a registered
            // engine is dropped and m_engineName stays null.
            this.EngineName = m_engineConfig.EngineName;
        }

        /// <summary>
        /// Finalizer cleanup: stops watching clocks, releases each clock's own storage by its ID
        /// key, releases everything in the engine storage, and unregisters the engine from the
        /// static list.
        /// </summary>
        ~IxnoNor()
        {
            m_clockWatcher.Stop();

            foreach (KeyValuePair<string, EngineClockInfo> clk in m_clocks)
            {
                if (clk.Value.ClockStorage != null)
                {
                    clk.Value.ClockStorage.Release(clk.Key);
                }
            }

            m_clocks.Clear();
            m_clocks = null;

            if (m_IEngineClockStorage != null)
            {
                m_IEngineClockStorage.ReleaseAll();
                m_IEngineClockStorage = null;
            }

            IxnoNor.Engines.Remove(this);
        }
            
        // init all the members. 
        protected bool Initialize()
        {
            // Both lock objects are created here, so no locked property can be used before
            // Initialize runs; the constructors call it first.
            m_syncLock = new Object();
            m_syncStatusLock = new Object();
            m_bShuttingDown = false;

            // create the events 
            m_hRunEvent = new EventWaitHandle(false, EventResetMode.ManualReset);
            // Every handle starts unset, so RunEnabled is false and the watchdog ignores the
            // engine until a start sets the run event.
            m_hPauseEvent = new EventWaitHandle(false, EventResetMode.ManualReset);
            m_hEndEvent = new EventWaitHandle(false, EventResetMode.ManualReset);

            m_bPaused = false;

            // An empty dictionary and clock watcher are created on each Initialize call, so
            // calling it again drops references to any earlier clocks without disposing them.
            m_clocks = new ConcurrentDictionary<string,EngineClockInfo>();
            m_clockWatcher = new IxnoNorClockWatcher();

            // Engine storage is left unset here; SetupEngineClockStorage creates file storage
            // during Start when none was assigned.
            m_IEngineClockStorage = null;          // don't allocate a storage file by default 

            m_engineStartTime = DateTime.MinValue;
            m_engineState = EngineStateType.STOPPED;
            m_engineID = Guid.NewGuid();
            m_logger = null;

            // Guid.NewGuid practically never returns the empty GUID, but the loop guarantees a
            // non-empty ID, which FindEngineID and the clock lookups treat as invalid.
            while (m_engineID == Guid.Empty)
            {
                m_engineID = Guid.NewGuid();
            }

            // init the config object 
            if (m_engineConfig != null)
            {
                // Initializes the passed configuration early so IsReady can reflect it; Start
                // initializes again if it is still not ready.
                m_engineConfig.Initialize();
            }

            // read application XML config file to obtain overrule values
            try
            {
                int nVal;
                // Reads appSettings from the running executable's own config file; a missing file,
                // section or key leaves the default, and any exception is swallowed.
                Configuration config = System.Configuration.ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                AppSettingsSection appSettings = config.AppSettings;

                // if there is an override, use it here
                KeyValueConfigurationElement cfg = appSettings.Settings["TimeSyncCheckInterval"];
                if (cfg != null)
                {
                    // Only integers of 2 or more are accepted: a value of 1, 0, a negative number
                    // or non-numeric text keeps the current interval.
                    if ((Int32.TryParse(cfg.Value, out nVal)) && (nVal > 1))
                    {
                        IxnoNor.TimeSyncCheckInterval = nVal;
                    }
                }
            }
            catch (Exception /*e*/)
            {
                // just use the defaults
            }
            // Because the engine storage was set to null above, IsReady is false at this point;
            // the constructors discard the result.
            return IsReady;
        }

        #endregion

        #region Logger support
        /// <summary>
        /// Maps the engine's level enum to NLog levels one to one; any value outside the listed
        /// cases falls back to Info.
        /// </summary>
        private NLog.LogLevel GetNLogLevel(AELogLevel n)
        {
            NLog.LogLevel ll = NLog.LogLevel.Info;    // defaults 

            switch (n)
            {
               case AELogLevel.DEBUGINFO:
                  ll = NLog.LogLevel.Debug;
                  break;
               case AELogLevel.ERROR:
                  ll = NLog.LogLevel.Error;
                  break;
               case AELogLevel.FATAL:
                  ll = NLog.LogLevel.Fatal;
                  break;
               case AELogLevel.INFORMATION:
                  ll = NLog.LogLevel.Info;
                  break;
               case AELogLevel.LOG_NONE:
                  ll = NLog.LogLevel.Off;
                  break;
               case AELogLevel.TRACE:
                  ll = NLog.LogLevel.Trace;
                  break;
               case AELogLevel.WARNING:
                  ll = NLog.LogLevel.Warn;
                  break;
            }
            return ll;
        }

        /// <summary>
        /// Without a configuration the engine logs at Info and above.
        /// </summary>
        protected NLog.LogLevel GetNLogLevelFromConfig()
        {
            NLog.LogLevel ll = NLog.LogLevel.Info;

            if (this.Configuration != null)
            {
                ll = GetNLogLevel(this.Configuration.EngineLogLevel);
            }

            return ll;
        }

        /// <summary>
        /// Rebuilds this engine's NLog wiring: replaces any target and rule bearing the engine name
        /// with a daily file target and a rule at the configured minimum level, then reassigns
        /// LogManager.Configuration so NLog applies the change. Returns false, leaving m_logger
        /// null, when the name is empty or any step throws.
        /// </summary>
        protected bool OpenLogger()
        {
            try
            {
                // get the logger reference
                NLog.LogLevel minLevel = GetNLogLevelFromConfig();
                // If NLog has no configuration loaded, this is null and the next use throws, which
                // the catch turns into a false result.
                var config = NLog.LogManager.Configuration;

                if (String.IsNullOrEmpty(this.EngineName))
                {
                    return false;
                }

                // reinit the logger
                m_logTarget = (FileTarget)config.FindTargetByName(this.EngineName);
                // The cast to FileTarget throws when a non-file target already has the engine
                // name; that also ends in the catch below.
                if (m_logTarget != null)
                {
                    // clean up target...to release 
                    config.RemoveTarget(this.EngineName);
                    m_logTarget = null;
                }

                // get mir target
                m_logTarget = new FileTarget();
                m_logTarget.Name = EngineName;
                config.AddTarget(this.EngineName, m_logTarget);

                // build the date
                StringBuilder logFileName = new StringBuilder(Path.Combine(this.Configuration.EventPath, this.EngineName));
                // ${shortdate} is an NLog layout renderer, so the date is filled in per log event:
                // an engine named Dock logging to EventPath gets one Dock_<date>.log file per day.
                logFileName.Append("_${shortdate}.log");

                // update the target
                m_logTarget.FileName = logFileName.ToString();
                m_logTarget.AutoFlush = true;
                // AutoFlush writes each entry to disk at once, and the daily archive setting rolls
                // the file over alongside the dated name.
                m_logTarget.ArchiveEvery = FileArchivePeriod.Day;

                IEnumerable<LoggingRule> rules = config.LoggingRules;
                // Finds the rule installed by an earlier OpenLogger call for this engine; when
                // none matches, oldRule is null and the removal finds nothing to remove.
                var r = from p in rules where p.LoggerNamePattern == this.EngineName select p;

                LoggingRule oldRule = r.FirstOrDefault();

                config.LoggingRules.Remove(oldRule);
                config.LoggingRules.Add(new LoggingRule(EngineName, minLevel, m_logTarget));
                // Reassigning the configuration object is what makes NLog reconfigure existing
                // loggers with the new target and rule.
                LogManager.Configuration = config;

                m_logger = LogManager.GetLogger(this.EngineName);

                return true;

            }
            catch (Exception ex)
            {
                GLogger.Log(NLog.LogLevel.Error, ex, "Exception creating logger");
                m_logger = null;
                m_logTarget = null;
                return false;
            }
        }

        /// <summary>
        /// Entry point for the logger interface; level mapping follows GetNLogLevel.
        /// </summary>
        public void WriteLog(AELogLevel n, string msg)
        {
            WriteLog(GetNLogLevel(n), msg);
        }

        private void WriteLog(NLog.LogLevel n, string msg, Exception ex = null)
        {
            try
            {
                // Until OpenLogger succeeds, messages go to the shared "IxnoNor" logger.
                if (m_logger == null)
                {
                    // Messages logged before OpenLogger succeeds, or after it failed, still reach
                    // the shared logger.
                    GLogger.Log(n, msg);
                }
                else
                {
                    if (ex == null)
                    {
                        m_logger.Log(n, msg);
                    }
                    else
                    {
                        m_logger.Log(n, ex, msg);
                    }
                }
            }
            catch (Exception e)
            {
                // If the engine's logger throws, the original message and exception go to the
                // shared logger along with the logging failure, so the message is not lost.
                GLogger.Log(n, ex, msg);
                GLogger.Log(n, e, "Engine " + this.EngineName + " excpetion while logging");
            }
        }
        #endregion

        public string EngineName
        {
            get
            {
                return m_engineName;
            }
            set
            {
                // A name already held by any registered engine is silently ignored, so callers
                // must read EngineName back to learn whether the change took effect.
                if (IsUnique(value))
                {
                    m_engineName = value;
                }
            }
        }

        /// <summary>
        /// Generated in Initialize; setting it here skips the non-empty rule that Initialize
        /// enforces.
        /// </summary>
        public Guid EngineID
        {
            get
            {
                return m_engineID;
            }
            set
            {
                m_engineID = value;
            }
        }


        public string EngineIDString
        {
            get
            {
                return m_engineID.ToString();
            }
        }
        public string Details
        {
            get
            {
                // return info about the engine 
                try
                {
                    XmlWriterSettings settings = new XmlWriterSettings();
                    // UTF8Encoding built with the parameterless constructor writes no byte-order
                    // mark, so the returned string starts with the XML declaration itself.
                    settings.Encoding = new UTF8Encoding();
                    settings.NewLineOnAttributes = false;
                    settings.OmitXmlDeclaration = false;

                    byte[] writeBuffer;
                    using (MemoryStream mStream = new MemoryStream())
                    {
                        XmlWriter writer = XmlWriter.Create(mStream, settings);
                        writer.WriteStartElement("Engine");
                        writer.WriteElementString("Name", this.EngineName);
                        writer.WriteElementString("Description", this.Configuration.EngineDescription);
                        writer.WriteElementString("Status", this.EngineState.ToString());
                        // StartTime is emitted only for RUNNING or PAUSED, matching
                        // EngineStartTime, which reports DateTime.MinValue in every other state.
                        if ((this.EngineState == EngineStateType.RUNNING) ||
                           (this.EngineState == EngineStateType.PAUSED))
                        {
                            writer.WriteElementString("StartTime", this.EngineStartTime.ToString());
                        }
                        writer.WriteEndElement();
                        writer.Close();
                        writeBuffer = mStream.ToArray();
                    }
                    // The result is an XML fragment rooted at Engine with Name, Description,
                    // Status and optionally StartTime; any failure, such as a null Configuration,
                    // yields null.
                    return Encoding.UTF8.GetString(writeBuffer);
                }
                catch (Exception /*e*/)
                {
                    return null;
                }
            }
        }

        public EngineStateType EngineState
        {
            get
            {
                bool bLocked = false;
                try
                {
                    Monitor.Enter(GetStatusSyncObject(), ref bLocked);
                    return m_engineState;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(GetStatusSyncObject());
                    }
                }
            }
            protected set
            {
                bool bLocked = false;
                try
                {
                    Monitor.Enter(GetStatusSyncObject(), ref bLocked);
                    m_engineState = value;
                    // The StateChange event fires while the status lock is held, so handlers run
                    // inside it; a handler that reads EngineState on the same thread re-enters the
                    // lock, but one that waits on another thread needing it would block.
                    FireEngineUpdate(EngineEventType.StateChange);
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(GetStatusSyncObject());
                    }
                }
            }
        }

        public DateTime EngineStartTime
        {
            get
            {
                // The state is read under the lock and released before the start time is read
                // under it again, so the two reads are not one atomic snapshot.
                EngineStateType e = EngineState;
                DateTime dt;
                if ((e == EngineStateType.RUNNING) ||
                   (e == EngineStateType.PAUSED))
                {
                    bool bLocked = false;
                    try
                    {
                        Monitor.Enter(GetStatusSyncObject(), ref bLocked);
                        dt = m_engineStartTime;
                    }
                    finally
                    {
                        if (bLocked)
                        {
                            Monitor.Exit(GetStatusSyncObject());
                        }
                    }
                    return dt;
                }
                else
                {
                    return DateTime.MinValue;
                }
            }
            protected set
            {
                bool bLocked = false;
                try
                {
                    Monitor.Enter(GetStatusSyncObject(), ref bLocked);
                    m_engineStartTime = value;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(GetStatusSyncObject());
                    }
                }
            }
        }

        /// <summary>
        /// Linear, case-insensitive scan by clock name; Gate and GATE resolve to the same clock,
        /// which is also why AddClock rejects names differing only in case.
        /// </summary>
        protected EngineClockInfo GetEngineClockInfo(string name)
        {

            try
            {
                if (String.IsNullOrEmpty(name))
                {
                    return null;
                }

                foreach (KeyValuePair<string, EngineClockInfo> kpair in m_clocks)
                {
                    if (String.Compare(kpair.Value.Clock.ClockName, name, true) == 0)
                    {
                        return kpair.Value;
                    }
                }
                return null;
            }
            catch (KeyNotFoundException)
            {
                return null;
            }
        }

        /// <summary>
        /// Scan by ID over the values; the empty GUID is rejected up front because no registered
        /// clock may carry it.
        /// </summary>
        protected EngineClockInfo GetEngineClockInfo(Guid ID)
        {
            try
            {
                if (Guid.Empty == ID)
                {
                    return null;
                }

                foreach (KeyValuePair<string, EngineClockInfo> kpair in m_clocks)
                {
                    if (kpair.Value.Clock.ClockID == ID)
                    {
                        return kpair.Value;
                    }
                }
                return null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Deletes every pending-extension file in the script directory. Returns -1 when the script
        /// path is null or a failure occurs before the loop, 0 when the directory does not exist,
        /// otherwise the number deleted; files that cannot be deleted are skipped.
        /// </summary>
        public int DeletePendingScripts()
        {
            int ndeleted = 0;
            try
            {
                string scriptDir = m_engineConfig.ScriptPath;
                if (scriptDir == null)
                {
                    return -1;
                }

                if (!Directory.Exists(scriptDir))
                {
                    return 0;
                }

                string searchStr = "*" + GALVEFEN.AEEngine.IxnoNor.ScriptFilePendingExtension;
                string[] pendingFiles = Directory.GetFiles(scriptDir, searchStr);
                if (pendingFiles == null)
                {
                    return 0;
                }

                foreach (string fileName in pendingFiles)
                {
                    try
                    {
                        File.Delete(fileName);
                        ndeleted++;
                    }
                    catch (Exception e)
                    {
                        // ignore for now just get as many as possible
                    }
                }

                return ndeleted;
            }
            catch (Exception e)
            {
                return -1;
            }
        }

        /// <summary>
        /// Maps a script file name to a clock: first the whole base name, then the text before the
        /// first underscore or hyphen. Gate_2.sld tries Gate_2, then Gate; a name starting with a
        /// separator, such as -Gate.sld, gets no second try because the index must be above zero.
        /// </summary>
        public virtual GALVEFEN.AEClocks.AEClock MapScriptFiletoClock(string scriptPath)
        {
            try
            {
                string shortFileName = Path.GetFileNameWithoutExtension(scriptPath);

                // look at the full name
                // for now the script file is compoed by
                // 1.  Engine prefix 
                // 2.  engine clock name 
                // 3.  engine number 
                // what if the clks names has a '-' or digit in it??
                GALVEFEN.AEClocks.AEClock clk = this.FindClockByName(shortFileName);
                if (clk == null)
                {
                    // drop off the -nn
                    int index = shortFileName.IndexOfAny(new char[] { '_', '-' });
                    if (index > 0)
                    {
                        string clockName = shortFileName.Substring(0, index);
                        clk = this.FindClockByName(clockName);
                    }
                }

                return clk;
            }
            catch (Exception e)
            {
                return null;
            }
        }

        /// <summary>
        /// A string that parses as a GUID is always treated as an ID, so a clock whose name happens
        /// to be GUID-shaped cannot be found by name through this method.
        /// </summary>
        public GALVEFEN.AEClocks.AEClock FindClock(string NameOrID)
        {
            if (String.IsNullOrEmpty(NameOrID))
            {
                return null;
            }

            Guid g;
            if (Guid.TryParse(NameOrID, out g))
            {
                return FindClockByID(g);
            }
            else
            {
                return FindClockByName(NameOrID);
            }
        }
        public GALVEFEN.AEClocks.AEClock FindClockByName(string name)
        {
            EngineClockInfo clk = GetEngineClockInfo(name);
            if (clk != null)
            {
                return clk.Clock;
            }
            return null;
        }

        public GALVEFEN.AEClocks.AEClock FindClockByID(string clockID)
        {
            try
            {
                // The Guid constructor throws on malformed text, which the catch maps to null, so
                // RemoveClock(string) and the DoCommand handlers see a bad ID as an unknown clock.
                Guid g = new Guid(clockID);
                return FindClockByID(g);
            }
            catch (Exception e)
            {
                return null;
            }
        }

        public GALVEFEN.AEClocks.AEClock FindClockByID(Guid ID)
        {
            EngineClockInfo clk = GetEngineClockInfo(ID);
            if (clk != null)
            {
                return clk.Clock;
            }
            return null;
        }

        /// <summary>
        /// Case-insensitive match; clocks without a serial number are skipped, and a null argument
        /// never equals a non-empty serial, so it returns null.
        /// </summary>
        public GALVEFEN.AEClocks.AEClock FindClockBySerialNumber(string sn)
        {
            foreach (KeyValuePair<string, EngineClockInfo> kpair in m_clocks)
            {
                string clkSn = kpair.Value.Clock.SerialNumber;
                if (!string.IsNullOrEmpty(clkSn))
                {
                    if (string.Compare(sn, clkSn, true) == 0)
                    {
                        return kpair.Value.Clock;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Registers a clock only when it has a name, a non-empty ID, no case-insensitive name
        /// clash and the engine is not shutting down; it then joins the dictionary and the watcher,
        /// add subscribers are notified, and its status events are relayed through OnClockEvent.
        /// </summary>
        public bool AddClock(AEClock clock)
        {
            if (clock == null)
            {
                return false;
            }

            if ((clock.ClockName == null) || (clock.ClockName.Length < 1))
            {
                return false;
            }

            if (Guid.Empty == clock.ClockID)
            {
                return false;
            }

            // don't dupliate a clock exists with this name !!
            // or the ID
            if (FindClockByName(clock.ClockName) != null)
            {
                return false;
            }

            if (IsShuttingDown)
            {
                return false;
            }

            // The engine configuration's error reset mode is imposed on each clock as it joins,
            // overriding whatever the clock carried before.
            clock.ErrorMode = this.Configuration.ClockErrorResetMode;

            EngineClockInfo info = new EngineClockInfo(clock);

            // add a clock to the hash table
            m_clocks.TryAdd(clock.ClockID.ToString(), info);
            // The watcher is given the clock as well as the dictionary; Pause and Shutdown stop
            // the watcher but leave the dictionary entries in place.
            m_clockWatcher.AddClock(clock);

            // Subscribers are told about the clock before its status events are wired, so they do
            // not see that clock's status events relayed until this method finishes.
            FireEngineClockUpdate(EngineEventType.AddClock, clock);

            // add a delegate to watch clock status
            clock.ClockStatusEvent += OnClockEvent;

            return true;

        }

        /// <summary>
        /// Removal order matters: detach from the dictionary and watcher, drop the comm channel,
        /// unhook the status relay, notify subscribers while the clock is still usable, and only
        /// then dispose it.
        /// </summary>
        public bool RemoveClock(AEClock clock)
        {
            if (clock == null)
            {
                return false;
            }

            if ((clock.ClockName == null) || (clock.ClockName.Length < 1))
            {
                return false;
            }

            AEClock clk = FindClockByID(clock.ClockID);
            if (clk != null)
            {
                EngineClockInfo ec;

                // TryRemove makes concurrent removals of the same clock race-free: only the caller
                // that actually removes the entry performs the teardown and gets true.
                if (m_clocks.TryRemove(clock.ClockID.ToString(), out ec))
                {
                    m_clockWatcher.RemoveClock(clock);

                    // remove the delegate 
                    clock.SetClockCommChannel(null);
                    clock.ClockStatusEvent -= OnClockEvent;
                    FireEngineClockUpdate(EngineEventType.RemoveClock, clock);

                    // we assume here the event delegate will have removed the instance of the clock 
                    // dispose of all the resources of the class
                    ec.Clock.Dispose();
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Same teardown as RemoveClock(AEClock), keyed by an ID string; malformed or unknown IDs
        /// return false.
        /// </summary>
        public bool RemoveClock(string clockID)
        {
            if (String.IsNullOrEmpty(clockID))
            {
                return false;
            }

            //
            // Note: that we even allow removal for a running engine
            //
            AEClock clk = FindClockByID(clockID);
            if (clk != null)
            {
                EngineClockInfo ec;

                if (m_clocks.TryRemove(clk.ClockID.ToString(), out ec))
                {
                    m_clockWatcher.RemoveClock(ec.Clock);

                    // remove the delegate 
                    ec.Clock.SetClockCommChannel(null);
                    ec.Clock.ClockStatusEvent -= OnClockEvent;
                    FireEngineClockUpdate(EngineEventType.RemoveClock, ec.Clock);

                    // we assume here the event delegate will have removed the instance of the clock 
                    // dispose of all the resources of the class
                    ec.Clock.Dispose();

                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Only acts in STOPPED or STARTING; Start sets STARTING before calling it, so the reload
        /// during start clears the old clocks while a running engine keeps its clocks.
        /// </summary>
        public void RemoveAllClocks()
        {
            // cannot remove clocks if engine is running, starting, pausing, etc
            if ((this.EngineState == EngineStateType.STOPPED) ||
                (this.EngineState == EngineStateType.STARTING))
            {
                // Works on a snapshot array, so removing entries while iterating does not disturb
                // the loop.
                AEClock[] clocks = Clocks;
                if (clocks == null)
                {
                    return;
                }

                foreach (AEClock clk in clocks)
                {
                    RemoveClock(clk.ClockID.ToString());
                }
            }
        }

        /// <summary>
        /// Accepts a GUID or a name; the clock's database record is deleted before the in-memory
        /// removal, so if the database call throws the clock stays loaded and the error is logged.
        /// </summary>
        public virtual bool RemoveUserClock(string clockNameorID)
        {
            try
            {
                if (String.IsNullOrEmpty(clockNameorID))
                {
                    return false;
                }

                Guid id; 
                AEClock clk;
                if (Guid.TryParse(clockNameorID, out id))
                {
                    clk = this.FindClockByID(clockNameorID);
                }
                else
                {
                    clk = this.FindClockByName(clockNameorID);
                }

                if (clk == null)
                {
                    return false;
                }

                AESQLiteClockDB.DeleteClock(this.Configuration.ApplicationDBFile, clk);
                return RemoveClock(clk);
            }
            catch (Exception e)
            {
                WriteLog(AELogLevel.ERROR, e.Message);
                return false;
            }
        }

        /// <summary>
        /// Base engines load no clocks; Start calls this right after RemoveAllClocks, so a derived
        /// engine overrides it to rebuild the dictionary and returns the count.
        /// </summary>
        public virtual int LoadClocks()
        {
            return 0;
        }

        // specific functions for engine
        public void OnClockEvent(object src, ClockStatusEventArgs args)
        {
            // Wraps every clock status event as a ClockUpdate engine clock event, so a client
            // subscribed to the engine needs no subscription on each clock.
            if (args != null)
            {
                // relay clock event type specifc information to engine
                // this is a wrapper to send all clock events through the engine event
                FireEngineClockEvent(new IxnoNorClockEventArg(this, EngineEventType.ClockUpdate, args));
            }
        }

        /// <summary>
        /// Opens a script for reading: a name with a directory is used as given and only if it
        /// exists, a bare name is resolved under ScriptPath. FileShare.Read lets others read but
        /// blocks deletes and writes while the caller holds the stream, which the caller must
        /// dispose.
        /// </summary>
        public Stream GetScriptStream(string src)
        {
            try
            {
                // For a null src, GetDirectoryName returns null, which differs from the empty
                // string, so control goes through File.Exists(null), which is false, and null is
                // returned.
                if (Path.GetDirectoryName(src) != String.Empty)
                {
                    // this is a specfied file but does it exist?
                    if (File.Exists(src))
                    {
                        // an use FileStream to block any deletion
                        return new FileStream(src, FileMode.Open, FileAccess.Read, FileShare.Read);
                    }
                }
                else
                {
                    // we need to build the source
                    //  must be a file in the config directory
                    //  we may need to use a local copy instead
                    string fullName = Path.Combine(m_engineConfig.ScriptPath, src);

                    // opend file to prevent deletion
                    return System.IO.File.Open(fullName, FileMode.Open, FileAccess.Read, FileShare.Read);
                }

                // Reached when a path with a directory does not exist.
                return null;
            }
            catch (FileNotFoundException e)
            {
                // A missing bare-named script surfaces as an exception to the caller, whereas
                // every other failure, including a missing full path, returns null.
                throw e;
            }
            catch (ArgumentNullException /*a*/)
            {
                return null;
            }
            catch (ArgumentException /*a*/)
            {
                return null;
            }
            catch (Exception /*e*/)
            {
                return null;
            }
        }

        /// <summary>
        /// Mirrors GetScriptStream for download files under DownloadPath, except that every
        /// failure, including a missing file, returns null.
        /// </summary>
        public Stream GetDownloadStream(string src)
        {
            try
            {
                // figure out the stream... of the SRC

                if (src == null)
                {
                    return null;
                }

                if (!String.IsNullOrEmpty(Path.GetDirectoryName(src)))
                {
                    // this is a specfied file but does it exist?
                    if (File.Exists(src))
                    {
                        // an use FileStream to block any deletion
                        return new FileStream(src, FileMode.Open, FileAccess.Read, FileShare.Read);
                    }
                }
                else
                {
                    // we need to build the source
                    //  must be a file in the config directory
                    //  we may need to use a local copy instead
                    string fullName = Path.Combine(m_engineConfig.DownloadPath, src);

                    // opend file to prevent deletion
                    return System.IO.File.Open(fullName, FileMode.Open, FileAccess.Read, FileShare.Read);
                }
                return null;
            }
            catch (FileNotFoundException /*f*/)
            {
                return null;
            }
            catch (ArgumentNullException /*a*/)
            {
                return null;
            }
            catch (ArgumentException /*a*/)
            {
                return null;
            }
            catch (Exception /*e*/)
            {
                return null;
            }
        }

        // Engine Data Storage 
        // set the storge method for the system (default is file storage)
        // if desired.. in the the sutructor of the loaded engine example IxnoNorDBFactory()
        // This function can only be called if the engine is not running
        public bool SetEngineClockStorage(IAEClockDataStorage iStg)
        {
            // Storage can only be swapped while the worker thread is not alive; the previous
            // storage is released in full before the new one is kept.
            if (IsRunning() == true)
            {
                return false;
            }
            bool bLocked = false;
            try
            {
                Monitor.Enter(GetSyncObject(), ref bLocked);

                // is there one allocated already?
                if (m_IEngineClockStorage != null)
                {
                    m_IEngineClockStorage.ReleaseAll();
                    m_IEngineClockStorage = null;
                }

                m_IEngineClockStorage = iStg;

                // save the settings
                if (m_IEngineClockStorage != null)
                {
                    // If the new storage cannot save its settings, the error is recorded and false
                    // returned, but the new storage remains assigned.
                    if (m_IEngineClockStorage.WriteSettings() < 0)
                    {
                        LastErrorMessage = "Error saving file storage configuration";
                        return false;
                    }

                    return true;
                }
                return true;

            }
            finally
            {
                if (bLocked)
                {
                    Monitor.Exit(GetSyncObject());
                }
            }
        }

        // Get the interface for the Engine Storage
        // default is a file storage the derived main of the IxnoNor class
        // will allocate on enough resource to start this engine
        public IAEClockDataStorage GetEngineClockStorage()
        {
            // Null until SetupEngineClockStorage or SetEngineClockStorage assigns one; IsReady and
            // Start both treat null as not ready.
            return m_IEngineClockStorage;
        }

        // get the clock storage for the specfied storage for this engine
        // that was opened wiht OpenStorage method.. Each clock/storage 
        // will be obtained with the call to clock.Storage interface.
        protected IAEClockDataStorage GetClockStorage(string clockname)
        {

            // find the clock
            EngineClockInfo clkInfo = this.GetEngineClockInfo(clockname);
            if (clkInfo == null)
            {
                return null;
            }

            // A clock with no storage of its own shares the engine-wide storage; an unknown clock
            // name gives null.
            if (clkInfo.ClockStorage == null)
            {
                return this.GetEngineClockStorage();
            }
            else
            {
                return clkInfo.ClockStorage;
            }
        }

        /// <summary>
        /// Ensures usable engine storage: if none is set, a file storage named after the engine is
        /// built, its settings read and initialized, and kept only when ready; any storage not yet
        /// ready gets one Initialize attempt.
        /// </summary>
        protected bool SetupEngineClockStorage()
        {
            IAEClockDataStorage iStg = this.GetEngineClockStorage();

            // allocate a file clock if necessarily
            if (iStg == null)
            {
                IxnoNorClockFileStorage fStg = new IxnoNorClockFileStorage(this.EngineName);

                // init the settings
                if (fStg.ReadSettings() >= 0)
                {
                    fStg.Initialize();

                }

                // A file storage that fails to become ready is not assigned, so iStg stays null
                // and the method returns false.
                if (fStg.IsReady)
                {
                    SetEngineClockStorage(fStg);
                    iStg = fStg;
                }
            }

            // get the clock file
            if ((iStg == null) || ((iStg.IsReady == false) && (!iStg.Initialize())))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns the storage's own result, or -1 when the clock is unknown, no storage is
        /// reachable, or the write throws.
        /// </summary>
        public int WriteClockData(string clockName, string dataPath, string dataStr)
        {

            try
            {
                IAEClockDataStorage iStg = this.GetClockStorage(clockName);
                if (iStg != null)
                {
                    return iStg.Write(clockName, dataPath, dataStr);
                }

                throw new Exception("Error: WriteClockData unable to retrieve storage interface - clock: " + clockName);

            }
            catch (Exception e)
            {
                return -1;
            }
        }

        public string LastErrorMessage
        {
            get
            {
                return m_lastErrorMesssage;
            }
            // Each assignment is also written to the log at ERROR level, including values that are
            // null.
            set
            {
                m_lastErrorMesssage = value;
                WriteLog(AELogLevel.ERROR, value);
            }
        }

        /// <summary>
        /// Clears the message without logging; DoCommand calls it first so a later read reflects
        /// only the current command.
        /// </summary>
        public void ClearLastErrorMessage()
        {
            m_lastErrorMesssage = null;
        }

        public bool IsShuttingDown
        {
            get
            {
                bool bLocked = false;
                try
                {
                    Monitor.Enter(GetSyncObject(), ref bLocked);
                    return m_bShuttingDown;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(GetSyncObject());
                    }
                }
            }
            protected set
            {
                bool bLocked = false;
                try
                {
                    Monitor.Enter(GetSyncObject(), ref bLocked);
                    m_bShuttingDown = value;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(GetSyncObject());
                    }
                }
            }
        }

        /// <summary>
        /// Ready means a configuration that is ready, an engine storage that is ready, and, only
        /// when a SQL writer factory exists, a factory that reports ready.
        /// </summary>
        public bool IsReady
        {
            get
            {
                // can't return isready unless we have a configuration
                if (Configuration == null)
                {
                    return false;
                }

                if (Configuration.IsReady == false)
                {
                    return false;
                }

                if (GetEngineClockStorage() == null)
                {
                    return false;
                }

                if (this.GetEngineClockStorage().IsReady == false)
                {
                    return false;
                }

                if (m_ISQLDataWriterFactory != null)
                {
                    if (!this.m_ISQLDataWriterFactory.IsReady())
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Reflects whether the worker thread is alive, not EngineState, so it can be true while
        /// the state reads STOPPING.
        /// </summary>
        public bool IsRunning()
        {
            bool bLocked = false;
            try
            {
                Monitor.Enter(GetSyncObject(), ref bLocked);
                if (m_engineThread != null)
                {
                    return m_engineThread.IsAlive;
                }
                return false;
            }
            finally
            {
                if (bLocked)
                {
                    Monitor.Exit(GetSyncObject());
                }
            }
        }

        /// <summary>
        /// True from the moment the worker sets the run event until Shutdown or the watchdog resets
        /// it.
        /// </summary>
        public bool RunEnabled
        {
            get
            {
                return m_hRunEvent.WaitOne(0);
            }
        }

        public bool IsPaused
        {
            get
            {
                bool bLocked = false;
                try
                {
                    Monitor.Enter(GetSyncObject(), ref bLocked);
                    return m_bPaused;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(GetSyncObject());
                    }
                }
            }
        }

        /// <summary>
        /// Dispatches command names case-insensitively and returns 0 on success and -1 on failure,
        /// with the reason in LastErrorMessage for most failures. RunScript passes
        /// RunInteractiveFile's result through, which is 1 once work is queued. Any exception is
        /// logged and returns -1.
        /// </summary>
        public virtual int DoCommand(string command, params object[] options)
        {
            try
            {
                ClearLastErrorMessage();               // reset the last error message

                if (string.Compare(command, "START", true) == 0)
                {
                    // START is idempotent: any state other than STOPPED or UNKNOWN is reported as
                    // success without starting again.
                    if ((this.EngineState == EngineStateType.STOPPED) ||
                        (this.EngineState == EngineStateType.UNKNOWN))
                    {
                        if (Start())
                        {
                            return 0;
                        }
                        else
                        {
                            return -1;
                        }
                    }
                   else
                    {
                        // engine is already started, so return success
                        return 0;
                    }
                }
                else if (string.Compare(command, "STOP", true) == 0)
                {
                    // STOP in STOPPED or STOPPING also reports success without calling Shutdown.
                    if ((this.EngineState == EngineStateType.STOPPED) ||
                        (this.EngineState == EngineStateType.STOPPING))
                    {
                        // engine is already stopped, so return success
                        return 0;
                    }
                    else
                    {
                        if (Shutdown())
                        {
                            return 0;
                        }
                        else
                        {
                            return -1;
                        }
                    }
                }
                else if (string.Compare(command, "ClearClockErrors", true) == 0)
                {
                    // Only clocks that are not running have their errors cleared; a running clock
                    // keeps its error state.
                    foreach (AEClock clk in this.Clocks)
                    {
                        if (!clk.IsRunning)
                        {
                            clk.ClearError();
                        }
                    }
                    return 0;
                }
                else if (string.Compare(command, "RemoveClock", true) == 0)
                {
                    // a clock can be removed if the engine is started or stopped

                    if (options == null)
                    {
                        return -1;
                    }

                    if (options.Length < 1)
                    {
                        return -1;
                    }

                    // options[0] is expected to be the clock ID as a string; a non-string becomes
                    // null and removal fails with -1.
                    string clockID = options[0] as string;
                    return RemoveClock(clockID) == true ? 0 : -1;
                }
                else if (string.Compare(command, "DisconnectClock", true) == 0)
                {
                    // A null options array or a null first entry disconnects every clock;
                    // otherwise only the clock whose ID is in options[0] is disconnected, by
                    // dropping its comm channel and marking it DISCONNECTED.
                    if ((options == null) || (options[0] == null))
                   {
                        // go through all of them 
                        foreach (AEClock clk in Clocks)
                        {
                            clk.SetClockCommChannel(null);
                            clk.SetClockStatus(ClockStatus.DISCONNECTED);
                        }
                        return 0;
                    }
                    else
                    {
                        if (options.Length < 1)
                        {
                            return -1;
                        }

                        string clockID = options[0] as string;
                        AEClock clk = FindClockByID(clockID);
                        if (clk != null)
                        {
                            clk.SetClockCommChannel(null);
                            clk.SetClockStatus(ClockStatus.DISCONNECTED);
                            return 0;
                        }
                        return -1;
                    }
                }
                else if (string.Compare(command, "TerminalCommand", true) == 0)
                {
                    if (options == null)
                    {
                        return -1;
                    }

                    if (options.Length < 2)
                    {
                        return -1;
                    }

                    // the first entry is a clock name... for now
                    string clockID = options[0] as string;
                    // options[1] holds the message text; text starting with a hyphen is parsed as
                    // a single script command, anything else is sent as a user message.
                    string msgString = options[1] as string;

                    // A DIRECTCMD sequence built for this one request and queued on the target
                    // clock's work list; the command runs when the clock processes its queue.
                    ClockTaskSequence clockSeq = new ClockTaskSequence(ClockTaskSequeceType.DIRECTCMD);
                    clockSeq.Name = "User Command";

                    AEClock targetClock = this.FindClockByID(clockID);
                    if (targetClock == null)
                    {
                        this.LastErrorMessage = "Cannot find specfied clock";
                        return -1;
                    }

                    if (String.IsNullOrEmpty(msgString))
                    {
                        this.LastErrorMessage = "Missing user command";
                        return -1;
                    }

                    // is this a script command??
                    if (msgString.StartsWith("-"))
                    {
                        // this is a script command, so get the command/argument pair..
                        char ckey = '\0';
                        string cargs = "";

                        // Splits the hyphenated text into a command key and argument string; the
                        // clock then builds the task, and a null task means the clock has no task
                        // for that key.
                        if (AEClock.GetScriptCommand(msgString, ref ckey, ref cargs) == false)
                        {
                            this.LastErrorMessage = "Invalid command specified";
                            return -1;
                        }

                        ClockTaskBase cmdTask = targetClock.CreateClockTask(ckey, cargs);
                        if (cmdTask != null)
                        {
                            clockSeq.Append(cmdTask);
                            targetClock.AppendWork(clockSeq);
                            return 0;
                        }
                        else
                        {
                            this.LastErrorMessage = "Invalid command input";
                            return -1;
                        }
                    }

                    // create a message argument 
                    ClockUserMessageTaskArgs userArg = new ClockUserMessageTaskArgs();

                    // set time is special case because you need to append the UTC tiem at end
                    if ((options.Length >= 3) && msgString.Equals("SetTerminalTime", StringComparison.InvariantCultureIgnoreCase))
                    {
                        // For SetTerminalTime, options[2] must be a string, which is appended to
                        // TS00 to form the message that is parsed below.
                        msgString = "TS00" + (string)options[2];
                    }

                    // The message must parse as user-message arguments before it is queued;
                    // failure returns -1 with an error message and nothing is queued.
                    if (userArg.ParseTaskArguments(msgString))
                    {
                        // now execute the clock send
                        userArg.Message = msgString;
                        ClockMessageTask sendMsg = new ClockMessageTask(userArg);
                        clockSeq.Append(sendMsg);

                        // With polling enabled, a poll-data task follows the message in the same
                        // sequence, using the clock's terminal, application and control addresses.
                        if (targetClock.PollDataEnabled == true)
                        {
                            ClockPollDataTaskArgs pollArgs = new ClockPollDataTaskArgs();
                            pollArgs.TerminalAddr = targetClock.TerminalAddress;
                            pollArgs.TerminalAppID = targetClock.TerminalAppID;
                            pollArgs.TerminalCtrlAddr = targetClock.TerminalCtrlAddress;

                            ClockPollDataTask pollTask = new ClockPollDataTask(pollArgs);
                            clockSeq.Append(pollTask);
                        }
                        targetClock.AppendWork(clockSeq);
                        return 0;
                    }
                    else
                    {
                        this.LastErrorMessage = "Invalid message argument";
                        return -1;
                    }
                }
                else if (string.Compare(command, "FileDownload", true) == 0)
                {
                    if (options == null)
                    {
                        return -1;
                    }

                    if (options.Length < 4)
                    {
                        return -1;
                    }

                    string fileName = options[0] as string;
                    // options[1] and options[2] must be boxed ints; the casts throw otherwise and
                    // the outer catch returns -1.
                    int writeLoc = (int)options[1];
                    int nBytes = (int)options[2];
                    byte[] data = options[3] as byte[];

                    return WriteEngineFileData(fileName, writeLoc, nBytes, data);
                }
                else if (string.Compare(command, "UploadFile", true) == 0)
                {
                    if (options == null)
                    {
                        return -1;
                    }

                    if (options.Length < 4)
                    {
                        return -1;
                    }

                    string fileName = options[0] as string;
                    int readLoc = (int)options[1];
                    int nBytes = (int)options[2];
                    byte[] data = options[3] as byte[];

                    // Returns the byte count read from the file, or -1.
                    return ReadEngineFileData(fileName, readLoc, nBytes, ref data);
                }
                else if (string.Compare(command, "RunScript", true) == 0)
                {
                    // this is an inline script.  we have the following options
                    // 1.  .sld: run on the specfied script on all clocks
                    // 2.  .dld: run the specfied data dictiionary on all clocks

                    string[] clocks = null;
                    // options[1], when present, must be a string array of clock IDs; IDs that
                    // match no clock leave null slots, which RunInteractiveFile skips.
                    AEClock[] clockArray = null; // all clocks

                    if (options == null)
                    {
                        return -1;
                    }

                    if (options.Length < 1)
                    {
                        LastErrorMessage = "File name not specified";
                        return -1;
                    }

                    // path name        
                    string filename = options[0] as string;

                    if (options.Length > 1)
                    {
                        // we have a list of clocks
                        clocks = (string[])options[1];

                        clockArray = new AEClock[clocks.Length];
                        int cIndex = 0;
                        foreach (string str in clocks)
                        {
                            clockArray[cIndex++] = this.FindClockByID(str);
                        }
                    }
                    else
                    {
                        // we want to run the same script for all clocks
                        clockArray = this.Clocks;
                    }

                    // With only a file name, the script goes to every clock; an engine without
                    // clocks yields a null array, which RunInteractiveFile also resolves to all
                    // clocks and then returns 0.
                    return RunInteractiveFile(filename, clockArray);
                }
                else
                {
                    LastErrorMessage = "Unknown command: " + command;
                    return -1;
                }
            }
            catch (Exception e)
            {
                LastErrorMessage = e.Message;
                WriteLog(AELogLevel.ERROR, e.Message);
                return -1;
            }
        }

        // run a script if script file if from the Script directory
        // if the script files is a full path and filename, then this file 
        // will be used.
        // This function checks for either a sld or a dld file
        protected int RunInteractiveFile(string filename, AEClock[] clocks)
        {
            // Dispatches by extension: script files are loaded on each target clock, download
            // files become one download task sequence per clock. Returns 0 when there are no
            // clocks, 1 when work was queued, -1 on a missing name, extension or file, an unknown
            // type, or an exception.
            string fullScriptFileName = null;
            string fullDownloadFileName = null;

            int err_line = 0;   // line we were on when error occurred
            try
            {
                // point to all clocks 
                if (clocks == null)
                {
                    clocks = this.Clocks;
                }

                // No target clocks is treated as success with nothing to do, before the file name
                // is even checked.
                if ((clocks == null) || (clocks.Length == 0))
                {
                    // nothing to do!
                    return 0;
                }

                if (String.IsNullOrEmpty(filename))
                {
                    LastErrorMessage = "File name not specified";
                    return -1;
                }

                // make sure we have a file name, and if so get the directory
                string fileExt = Path.GetExtension(filename);

                if (String.IsNullOrEmpty(fileExt))
                {
                    LastErrorMessage = "Missing file name extension";
                    return -1;
                }

                // start from the top of the directory
                if (String.Equals(fileExt, IxnoNor.ScriptFileExtension, StringComparison.InvariantCultureIgnoreCase))
                {
                    // Bare script names resolve under ScriptLibraryPath, not the ScriptPath used
                    // by GetScriptStream and WriteEngineFileData.
                    if (String.IsNullOrEmpty(Path.GetDirectoryName(filename)))
                    {
                        fullScriptFileName = Path.Combine(this.Configuration.ScriptLibraryPath, filename);
                    }
                    else
                    {
                        // this is a file so assume it run from the specified engine directory
                        fullScriptFileName = filename;
                    }

                    // for a script file, all of the files in the list must be checked
                    if (!File.Exists(fullScriptFileName))
                    {
                        LastErrorMessage = "Script File " + fullScriptFileName + " not found";
                        return -1;
                    }

                    // all files exist, so load the scripts
                    foreach (AEClock clk in clocks)
                    {
                        if (clk != null)
                        {
                            // The file is loaded on each clock with the final argument true;
                            // err_line is shared across clocks and its value is not used
                            // afterwards.
                            clk.LoadScriptFile(fullScriptFileName, ref err_line, true);
                        }
                    }
                }
                else if (String.Equals(fileExt, IxnoNor.DownloadFileExtension, StringComparison.InvariantCultureIgnoreCase))
                {
                    if (String.IsNullOrEmpty(Path.GetDirectoryName(filename)))
                    {
                        // Bare download names resolve under DownloadPath; names with a directory
                        // are used as given.
                        fullDownloadFileName = Path.Combine(this.Configuration.DownloadPath, filename);
                    }
                    else
                    {
                        // this is a file so assume it run from the specified engine directory
                        fullDownloadFileName = filename;
                    }

                    if (!File.Exists(fullDownloadFileName))
                    {
                        LastErrorMessage = "Download File " + fullDownloadFileName + " not found";
                        return -1;
                    }

                    // all files exist, so create the script as a download command
                    foreach (AEClock clk in clocks)
                    {
                        if (clk != null)
                        {
                            // Task arguments are parsed from the name as passed in, while the
                            // sequence is named after the resolved file.
                            ClockDownloadTaskArgs dArgs = new ClockDownloadTaskArgs();
                            if (dArgs.ParseTaskArguments(filename))
                            {
                                ClockTaskSequence taskSequence = new ClockTaskSequence(ClockTaskSequeceType.DIRECTCMD);
                                taskSequence.Name = Path.GetFileName(fullDownloadFileName);
                                ClockDownloadTask dl = new ClockDownloadTask(dArgs);
                                taskSequence.Append(dl);
                                clk.AppendWork(taskSequence);
                            }
                        }
                    }
                }
                else
                {
                    LastErrorMessage = "Unknown file type specified";
                    return -1;
                }

                // let everything process
                return 1;

            }
            catch (Exception e)
            {
                LastErrorMessage = e.Message;
                return -1;
            }
        }

        /// <summary>
        /// Writes one chunk of an uploaded file. Script files land in ScriptPath and everything
        /// else in DownloadPath, and Path.GetFileName strips any directory the caller supplied.
        /// Returns nBytes written or -1 on error.
        /// </summary>
        public int WriteEngineFileData(string filename, int writeLoc, int nBytes, byte[] data)
        {

            try
            {
                string extstr = Path.GetExtension(filename);
                string fileName = null;

                if (String.Compare(extstr, IxnoNor.ScriptFileExtension, true) == 0)
                {
                    fileName = Path.Combine(this.Configuration.ScriptPath, Path.GetFileName(filename));
                }
                else
                {
                    fileName = Path.Combine(this.Configuration.DownloadPath, Path.GetFileName(filename));
                }

                // force a relase
                if (writeLoc == 0)
                {
                    // An offset of 0 starts a fresh file; later offsets open the existing file.
                    // Chunks of 512 bytes at offsets 0, 512 and 1024 build a 1536-byte file.
                    if (File.Exists(fileName))
                    {
                        File.Delete(fileName);
                    }
                }

                // Seeking past the current end extends the file, and the gap is filled with zero
                // bytes.
                using (FileStream fs = File.Open(fileName, (writeLoc == 0) ? FileMode.Create : FileMode.OpenOrCreate, FileAccess.Write))
                {
                    // writeLoc is the chunk's offset in the file, so chunks sent with growing
                    // offsets build the file up.
                    fs.Seek(writeLoc, SeekOrigin.Begin);
                    fs.Write(data, 0, nBytes);
                }

                // nBytes larger than data's length makes Write throw, which returns -1.
                return nBytes;

            }
            catch (Exception e)
            {
                WriteLog(AELogLevel.ERROR, e.Message);
                return -1;
            }
        }

        /// <summary>
        /// Reads a whole script or download file into data from the same directory the write path
        /// uses; returns the file length, or -1 when the file is missing or reading fails.
        /// </summary>
        public int ReadEngineFileData(string filename, int readLoc, int nBytes, ref byte[] data)
        {


            try
            {
                string extstr = Path.GetExtension(filename);
                string fileName = null;

                if (String.Compare(extstr, IxnoNor.ScriptFileExtension, true) == 0)
                {
                    fileName = Path.Combine(this.Configuration.ScriptPath, Path.GetFileName(filename));
                }
                else
                {
                    fileName = Path.Combine(this.Configuration.DownloadPath, Path.GetFileName(filename));
                }

                if (!File.Exists(fileName))
                {
                    return -1;
                }

                data = File.ReadAllBytes(fileName);
                if (data == null)
                {
                    return -1;
                }

                return data.Length;
            }
            catch (Exception e)
            {
                WriteLog(AELogLevel.ERROR, e.Message);
                return -1;
            }
        }

        /// <summary>
        /// Names a temporary connect file inside the engine storage's data directory: Connect_ plus
        /// the clock name, or its ID when the name is empty, then an underscore, a month-year-day
        /// and time stamp, and .dat. ProcessConnectData searches for the name form with
        /// Connect_&lt;name&gt;_*.dat.
        /// </summary>
        protected string GetTempClockStorageName(AEClock clk)
        {
            string fileName = null;

            if (String.IsNullOrEmpty(clk.ClockName))
            {
                fileName = "Connect_" + clk.ClockID.ToString() + System.DateTime.Now.ToString("_MMMyydd_HHmmss") + ".dat";
            }
            else
            {
                fileName = "Connect_" + clk.ClockName + System.DateTime.Now.ToString("_MMMyydd_HHmmss") + ".dat";
            }

            // get the data file for this file
            return Path.Combine(this.GetEngineClockStorage().DataDirectory, fileName);
        }

        //Note:  assumes a ClockFile data storage
        protected virtual int WriteConnectData(AEClock clock, ClockUCSDataRecord dataRec, string fileName)
        {
            try
            {
                // Nothing to append counts as success with result 0; 1 means the record was
                // appended, -1 an error.
                if ((dataRec == null) || (dataRec.RecordData == null))
                {
                    return 0;
                }

                string cRecFile;
                if (String.IsNullOrEmpty(fileName))
                {
                    // Without an explicit file the clock's own data file is used; if both are
                    // empty the exception is logged and -1 returned.
                    cRecFile = clock.DataFileName;
                }
                else
                {
                    cRecFile = fileName;
                }

                if (String.IsNullOrEmpty(cRecFile))
                {
                    throw (new Exception("Missing data file name in function WriteConnectData"));
                }

                // Append mode creates the file when absent and always writes after existing
                // content, so successive records accumulate in arrival order.
                using (FileStream fsRec = new FileStream(cRecFile, FileMode.Append, FileAccess.Write))
                {
                    byte[] rData = dataRec.RecordData;
                    fsRec.Write(rData, 0, rData.Length);
                }
                return 1;
            }
            catch (Exception e)
            {
                this.WriteLog(AELogLevel.ERROR, "Exception writing connect data. " + e.Message);
                return -1;
            }
        }

        //Note:  assumes a ClockFile data storage
        protected virtual int ProcessConnectData(AEClock clock, string clockDataFile)
        {
            // Replays saved connect data through the clock: every Connect_<name>_*.dat file in the
            // storage data directory plus the given file is opened as a file channel, its records
            // are read and passed to ProcessDataRecord, and the file is deleted when all went
            // well. Returns 0 on success or -1 if any file or record failed.
            int nBytes = 0;
            int nRecBytes = 0;
            ClockFileCommChan fileChan = null;
            try
            {
                if (clock == null)
                {
                    return -1;
                }

                // Files written by GetTempClockStorageName for this clock's name match this
                // pattern, which is how files left by earlier connects are replayed too.
                string srchClockFile = "Connect_" + clock.ClockName + "_*.dat";

                string[] clockConnectFiles = Directory.GetFiles(GetEngineClockStorage().DataDirectory, srchClockFile);

                // the engine will call us after the clock writes the data out, so building the list may be out of date 
                // or just contain the file we dowloaded.  Simplify build the full list of files here, and loop thru it.. 
                string[] connectFiles = new string[clockConnectFiles.Length + 1];
                Array.Copy(clockConnectFiles, connectFiles, clockConnectFiles.Length);
                // The given file is appended last; if the search already found it, it appears
                // twice, and after the first pass deletes it the File.Exists test skips the
                // second.
                connectFiles[connectFiles.Length - 1] = clockDataFile;

                foreach (string dataFile in connectFiles)
                {
                    bool bErr = false;
                    if (File.Exists(dataFile))
                    {
                        bErr = false;
                        fileChan = new ClockFileCommChan(dataFile);

                        // A file that cannot be opened as a channel is kept on disk for a later
                        // attempt, and the result becomes -1.
                        if (fileChan.Connect() == false)
                        {
                            this.WriteLog(AELogLevel.ERROR, "Terminal:" + clock.ClockName + "- Error processing data file " + dataFile + " after terminal connect.");
                            bErr = true;
                            nBytes = -1;
                        }
                        else
                        {
                            if (fileChan.BytesAvailable > 0)
                            {
                                // the clock has read a portion of the data, we use the undefined terminal
                                //  type to cause the a minimal # of characters to be read into the record
                                // to trigger a full read of the event
                                ClockUCSDataRecord rec = clock.CreateDataRecord();
                                // rec.Read returns the byte count of the next record; zero or less
                                // ends the loop for this file.
                                nRecBytes = rec.Read(fileChan, null, false);
                                while (nRecBytes > 0)
                                {
                                    // A record the clock fails to process marks the file as
                                    // failed, so it is kept, but reading continues with the next
                                    // record.
                                    if (clock.ProcessDataRecord(null, rec) < 0)
                                    {
                                        nBytes = -1;
                                        WriteLog(AELogLevel.ERROR, "Terminal:" + clock.ClockName + "- Error processing data record from " + dataFile + " after terminal connect.");
                                        bErr = true;
                                    }
                                    nRecBytes = rec.Read(fileChan, null, false);
                                }
                            }
                            fileChan.Disconnect();

                            // success delete the file
                            if (!bErr)
                            {
                                // Only files processed without error are deleted; failed ones
                                // remain and match the search on the next call.
                                File.Delete(dataFile);
                            }
                        }

                    }
                }
                return nBytes;

            }
            catch (Exception e)
            {
                WriteLog(AELogLevel.ERROR, "Terminal:" + clock.ClockName + "- Error processing terminal data after connect.");
                WriteLog(AELogLevel.ERROR, "Exception:" + e.Message);
                if (fileChan != null)
                {
                    fileChan.Disconnect();
                }
                return -1;
            }
        }

        // child class over writes this 

        public virtual bool OnEngineStarting()
        {
            // Hook run during Start after clocks are reloaded and before the thread starts;
            // returning false makes Start shut down and report failure.
            return true;
        }
        /// <summary>
        /// Hook run after the worker has set the run event; returning false shuts the engine down
        /// again.
        /// </summary>
        public virtual bool OnEngineStarted()
        {
            return true;
        }
        //
        // start the engine: create the thread and wait for a event signal that it has actually
        // been started.  
        public virtual bool Start()
        {
            // Start runs these steps in order: configuration, logging, enabled flag, clock
            // storage, optional SQL writer, event reset, thread creation, clock reload, the
            // starting hook, thread start, a wait for the run event, the started hook and the
            // clock watcher. A failure at any step sets STOPPED and returns false.
            try
            {
                // check to see if the system is already started 
                if (IsRunning())
                {
                    // Already running counts as success, so repeated Start calls do not spawn a
                    // second thread.
                    return true;
                }

                // can't start a shutting down engine
                if (this.IsShuttingDown)
                {
                    LastErrorMessage = "Engine is currently stopping. Cannot start engine";
                    return false;
                }

                // STARTING is set before the checks below so RemoveAllClocks, which only works in
                // STOPPED or STARTING, can clear old clocks later in this method.
                EngineState = EngineStateType.STARTING;
                if (this.Configuration == null)
                {
                    EngineState = EngineStateType.STOPPED;
                    LastErrorMessage = "Missing engine configuration. Cannot start engine";
                    GLogger.Log(LogLevel.Error, "Configuration not found for engine:" + this.EngineName);
                    return false;
                }

                // to start the engine we first initialize the config file
                if (!this.Configuration.IsReady)
                {
                    // An unready configuration gets one Initialize attempt; if that fails, the
                    // failure goes to the shared logger because the engine logger has not been
                    // opened yet.
                    if (this.Configuration.Initialize() == false)
                    {
                        EngineState = EngineStateType.STOPPED;
                        LastErrorMessage = "Unable to initialize engine configuration. Cannot start engine";
                        GLogger.Log(LogLevel.Error, "Cannot initialize engine configuration for engine:" + this.EngineName);
                        return false;
                    }
                }

                // init the logging system

                this.OpenLogger();

                // engine can only been started if the engine is flagged as enabled 
                if (Configuration.EngineEnabled == false)
                {
                    // OpenLogger's result is not checked, so the message logged here may go to the
                    // shared logger.
                    EngineState = EngineStateType.STOPPED;
                    LastErrorMessage = "Engine is not enabled. Cannot start engine";
                    WriteLog(AELogLevel.ERROR, LastErrorMessage);
                    return false;
                }

                // configure the clock storage for this engine.  We assume that the engine has not 
                // configured because we allow additional footprint for each clock as well.
                if (SetupEngineClockStorage() == false)
                {
                    // SetEngineClockStorage refuses while the thread is alive, but the thread has
                    // not been created yet, so storage can still be set here.
                    EngineState = EngineStateType.STOPPED;
                    LastErrorMessage = "Unable to initialize engine data storage. Cannot start engine";
                    WriteLog(AELogLevel.ERROR, LastErrorMessage);
                    return false;
                }

                if (GetEngineClockStorage() == null)
                {
                    EngineState = EngineStateType.STOPPED;
                    LastErrorMessage = "IxnoNor data storage interface not set";
                    WriteLog(AELogLevel.ERROR, LastErrorMessage);
                    return false;
                }


                // configure the sql database events.. 
                string sqlCfgFile = System.IO.Path.Combine(m_engineConfig.EnginePath, m_engineConfig.EngineName + "_SqlWriter.config");

                // The SQL writer is optional and switched on by a file named
                // <EngineName>_SqlWriter.config in EnginePath; without it the factory is cleared
                // and IsReady skips the check.
                if (File.Exists(sqlCfgFile) == true)
                {
                    m_ISQLDataWriterFactory = new GALVEFEN.AEUCSSqlWriter.CClockUCSSqlWriterFactory();

                    if (m_ISQLDataWriterFactory.Initialize(m_engineConfig.EngineName, sqlCfgFile) < 0)
                    {
                        EngineState = EngineStateType.STOPPED;
                        LastErrorMessage = "SQL Data Writer Initialize: " + m_ISQLDataWriterFactory.LastErrorMessage;
                        WriteLog(AELogLevel.ERROR, LastErrorMessage);
                        return false;
                    }

                    // clear all the status codes with a temporary writer - release after use.
                    IAEClockDataWriter writer = m_ISQLDataWriterFactory.GetClockDataWriter("Temp");
                    // A writer named Temp is used once to clear stored clock status from previous
                    // runs, then released.
                    writer.ClearAllClockStatus();
                    m_ISQLDataWriterFactory.ReleaseClockDataWriter("Temp");
                }
                else
                {
                    m_ISQLDataWriterFactory = null;
                }

                // we are all set, so reset the events thata we use 
                m_hRunEvent.Reset();
                // All three handles start unset for the new run; the run event must be set again
                // by the worker before the wait below returns.
                m_hPauseEvent.Reset();
                m_hEndEvent.Reset();
                m_bPaused = false;

                // Written directly rather than through IsShuttingDown, so this store does not take
                // the sync lock.
                m_bShuttingDown = false;

                // create the engine thread
                m_engineThread = new Thread(this.EngineExec);
                // The thread is named after the engine so it can be told apart in debuggers and
                // dumps.
                m_engineThread.Name = this.EngineName;
                // The apartment state can only be set before the thread starts; the worker runs in
                // a single-threaded apartment.
                m_engineThread.SetApartmentState(ApartmentState.STA);


                // get rid of all old terminals 
                WriteLog(AELogLevel.INFORMATION, "Starting Engine:" + this.EngineName);


                // Clocks from any earlier run are torn down and then rebuilt through LoadClocks
                // before the hooks or the worker see them.
                RemoveAllClocks();
                this.LoadClocks();


                // Shutdown is called on hook failure to release storage and SQL writers; since the
                // thread has not started, its wait loop is skipped.
                if (!this.OnEngineStarting())
                {
                    Shutdown();
                    this.EngineState = EngineStateType.STOPPED;
                    return false;
                }

                // From here on the worker runs EngineExec on its own thread.
                m_engineThread.Start();

                // we also have to wait this event has actua
                if (m_hRunEvent.WaitOne(60000) == true)
                {
                    // The worker set the run event within 60 seconds; this class never sets it, so
                    // EngineExec is where it must be set.
                    if (!OnEngineStarted())
                    {
                        Shutdown();
                        this.EngineState = EngineStateType.STOPPED;
                        return false;
                    }
                    // Start's result now depends on the clock watcher, so it can return false
                    // while the worker thread is already running.
                    return m_clockWatcher.Start();
                }
                else
                {
                    // well.... we didn't loop... so what next 
                    // we wait for 60 seconds for to be notifed of the thread starting
                    // so after a timeout we assumes the thread is terminated and we kill it and wait for it to end.
                    m_engineThread.Abort();
                    // Clearing the reference makes IsRunning false, so a later Start creates a new
                    // thread.
                    m_engineThread = null;
                    EngineState = EngineStateType.STOPPED;
                    return false;
                }
            }
            catch (Exception e)
            {
                EngineState = EngineStateType.STOPPED;
                return false;
            }
        }

        //
        // pauses the engine. The call will wait for the method to pause the engine before 
        // returning...  
        public virtual bool Pause()
        {
            bool bLocked = false;
            try
            {
                Monitor.Enter(GetSyncObject(), ref bLocked);
                // Pause only sets the pause event and flag and stops the clock watcher; how the
                // worker reacts to the event is left to EngineExec. A second call does nothing and
                // still returns true.
                if (m_bPaused == false)
                {
                    m_clockWatcher.Stop();
                    m_hPauseEvent.Set();
                    m_bPaused = true;
                    EngineState = EngineStateType.PAUSED;
                }
                return m_bPaused;

            }
            finally
            {
                if (bLocked)
                {
                    Monitor.Exit(GetSyncObject());
                }
            }
        }

        // resume after a pause 
        public virtual bool Resume()
        {
            bool bLocked = false;
            try
            {
                Monitor.Enter(GetSyncObject(), ref bLocked);
                // Restarts the watcher and clears the pause event. The return value is the flag
                // afterwards, so false means the engine is no longer paused.
                if (m_bPaused == true)
                {
                    m_clockWatcher.Start();
                    m_hPauseEvent.Reset();
                    m_bPaused = false;
                    EngineState = EngineStateType.RUNNING;
                }
                return m_bPaused;

            }
            finally
            {
                if (bLocked)
                {
                    Monitor.Exit(GetSyncObject());
                }
            }
        }

        // request the engine stop 
        public virtual bool Shutdown()
        {
            // Returns true when the worker signalled its end in time or was not running; false
            // when another shutdown is already in progress or the worker did not signal within 10
            // seconds.
            bool bGood = true;

            // A second caller during a shutdown is turned away with false, which the watchdog
            // reads as a failed shutdown.
            if (this.IsShuttingDown)
            {
                return false;
            }

            // Setting the flag first blocks AddClock and Start for the rest of this method.
            IsShuttingDown = true;
            // clean up all the terminal & work

            m_clockWatcher.Stop();
            // The watcher stops and drops its clocks, but the engine dictionary keeps them, so the
            // loop below can still reach every clock.
            m_clockWatcher.RemoveAllClocks();

            // if paused, then resume -no point in pausing and shutting down
            // also can't by design process a pause signal and a shutdown signal out of order
            if (IsRunning())
            {
                // A paused engine is resumed first so the worker is not parked on the pause event
                // when the run event is cleared.
                if (IsPaused)
                {
                    Resume();
                }

                // tell all clocks to work to stop 
                EngineState = EngineStateType.STOPPING;

                try
                {
                    // clearing the run event will cause grace shutdown that may
                    // call OnStopWork() notification on all active clocks.
                    m_hRunEvent.Reset();

                    // Polls once a second: StopWork goes only to clocks still running or paused on
                    // the first pass, and finished clocks are disconnected and stripped of data
                    // writers. After 11 sleeps of one second the loop gives up on stragglers.
                    int numStopMarks = 0;
                    bool exitLoop = false;
                    while (!exitLoop)
                    {
                        bool needToWait = false;

                        // issue a stop work only first time
                        if (numStopMarks == 0)
                        {
                            // numStopMarks is still zero on the first pass, so each active clock
                            // receives exactly one StopWork.
                            foreach (KeyValuePair<string, EngineClockInfo> clockEntry in m_clocks)
                            {
                                if ((clockEntry.Value != null) && (clockEntry.Value.Clock != null))
                                {
                                    // needToWait guarantees at least one sleep and recheck after
                                    // stop requests go out.
                                    if (clockEntry.Value.Clock.IsPaused || clockEntry.Value.Clock.IsRunning)
                                    {
                                        needToWait = true;   // mark that we should wait
                                        clockEntry.Value.Clock.StopWork();
                                    }
                                }
                            }
                        }

                        // check for everyone to stop
                        foreach (KeyValuePair<string, EngineClockInfo> clockEntry in m_clocks)
                        {
                            if ((clockEntry.Value != null) && (clockEntry.Value.Clock != null))
                            {
                                if (clockEntry.Value.Clock.IsPaused || clockEntry.Value.Clock.IsRunning)
                                {
                                    needToWait = true;
                                }
                                else
                                {
                                    // before break out disconnect if needed
                                    IAEClockCommChan clkChan = clockEntry.Value.Clock.GetClockCommChannel();
                                    // Disconnects and clears the channel of each stopped clock;
                                    // this repeats harmlessly on later passes because the channel
                                    // is already null.
                                    if (clkChan != null)
                                    {
                                        clkChan.Disconnect();
                                        clockEntry.Value.Clock.SetClockCommChannel(null);
                                    }
                                    clockEntry.Value.Clock.RemoveAllDataWriters();
                                }
                            }
                        }

                        // let the process run for while
                        if (needToWait)
                        {
                            Thread.Sleep(1000);
                            // The counter grows after each one-second sleep; once it exceeds 10
                            // the loop exits even if clocks are still busy.
                            if (++numStopMarks > 10)
                            {
                                // forge ahead
                                exitLoop = true;
                            }
                        }
                        else
                        {
                            // everyone is done
                            exitLoop = true;
                        }
                    }
                }
                catch (Exception e)
                {
                }

                // Waits up to 10 seconds for the worker to set the end event; the result decides
                // what Shutdown returns but does not stop the cleanup below.
                if (m_hEndEvent.WaitOne(10000) == true)
                {
                    bGood = true;
                }
                else
                {
                    bGood = false;
                }
            }

            try
            {
                // clean up all writers.. 
                if (this.m_IEngineClockStorage != null)
                {
                    // Writers are released whether or not the worker ended in time or was running
                    // at all; release errors are swallowed.
                    this.m_IEngineClockStorage.ReleaseAll();
                }

                if (this.m_ISQLDataWriterFactory != null)
                {
                    this.m_ISQLDataWriterFactory.ReleaseAllClockDataWriters();
                    this.m_ISQLDataWriterFactory = null;
                }
            }
            catch (Exception e)
            {

            }

            // Cleared at the end so a later Start or Shutdown is accepted again.
            IsShuttingDown = false;
            return bGood;
        }


        // lets us return a clock detail structure of information for a clock 
        // as requested by the unique name
        //
        // This function can be called while the engine is running
        public virtual ClockDetails GetEngineClockDetails(string NameOrID)
        {
            try
            {
                // Accepts a GUID string or a name, following FindClock's rule that GUID-shaped
                // text is treated as an ID.
                AEClock clk = FindClock(NameOrID);
                if (clk != null)
                {
                    return clk.GetClockDetails();
                }
                return null;
            }
            catch (Exception e)
            {
                return null;
            }
        }

        // This function can be called while the engine is running
        public virtual bool SetEngineClockDetails(ClockDetails details)
        {
            try
            {
                // ClockID can be blank when called on using the interface API
                // ClockName and settings can be changed, so when changing a X-port
                // clock there may be a indication need for ClockID

                if (details == null)
                {
                    return false;
                }

                Guid clockID;
                // With no ClockID, the clock is found by name; an unknown name leaves the empty
                // GUID, and the method returns false.
                if (String.IsNullOrEmpty(details.ClockID))
                {
                    AEClock named = FindClockByName(details.Name);
                    clockID = (named != null) ? named.ClockID : Guid.Empty;
                }
                else
                {
                    // A malformed ID makes the Guid constructor throw, and the catch returns
                    // false.
                    clockID = new Guid(details.ClockID);
                }

                if (Guid.Empty == clockID)
                {
                    return false;
                }

                // find the clock specfied
                AEClock clk = FindClockByID(clockID);
                if (clk != null)
                {
                    // Changes are applied to the live clock first and then persisted to the
                    // application database; the result reflects the database update, so false can
                    // mean the clock changed but was not saved.
                    if (clk.SetClockDetails(details, true) == true)
                    {
                        // save settings in database too
                        return AESQLiteClockDB.UpdateClock(this.Configuration.ApplicationDBFile, clk);
                    }
                    else
                    {
                        return false;
                    }
                }
                return false;
            }
            catch (Exception e)
            {
                return false;
            }
        }

        protected int SyncClockTime(AEClock clock)
        {
            try
            {
                // Queues an INFO sequence holding one set-time task that syncs the clock to the
                // host clock.
                ClockSetTimeTaskArgs targs = new ClockSetTimeTaskArgs();
                targs.SyncToHost = true;
                ClockSetTimeTask syncTask = new ClockSetTimeTask(targs);
                ClockTaskSequence ts = new ClockTaskSequence(ClockTaskSequeceType.INFO);
                ts.Append(syncTask);
                ts.Name = "Time Sync";
                ts.Description = "Sync clock time to the host";
                clock.AppendWork(ts);
                // Returns 1 as soon as the work is queued; the time set runs later on the clock
                // and its outcome arrives through clock status events, not here.
                return 1;

            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                return -1;
            }
        }

    }
}
