/*
 * Serves remote clients' requests for engines (IxnoNor) and their clocks: lookup by GUID or name,
 * configuration, clock info and details, commands, and file transfer, each delegated to the engine
 * found. Failures go into LastErrorMessage, which clears itself when read, or into the service
 * log. Duplex clients register their callback channel in the static EngineCallbacks or
 * ClockDataCallbacks maps. Each entry holds a client list guarded by a Mutex and a gate event. The
 * static handlers take the lock, copy the list, call every client and drop any that throws. The
 * disconnect methods close the gate while removing a client, so an event in flight stops early.
 */
using System;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;
using System.Collections.Generic;
using System.Collections.Concurrent;

using NLog;

using GALVEFEN.AEEngine;
using GALVEFEN.AEClocks;

namespace GalveLor
{
    public class GalveLorImpl : IGalveLor, IIxnoNor, IIxnoNorEvents
    {
        /// <summary>
        /// Ten seconds, used both for taking a client-list mutex and for waiting on a closed
        /// callback gate.
        /// </summary>
        private const int CallBackEventTimeout = 10000;

        protected string m_lastErrorMessage;
        /// <summary>
        /// Signalled means the service is enabled; the constructor creates it signalled, so the
        /// service starts enabled.
        /// </summary>
        public ManualResetEvent m_runServiceEvent;

        public GalveLorImpl()
        {
            m_runServiceEvent = new ManualResetEvent(true);
        }

        public string LastErrorMessage
        {
            // Reading returns the message and clears it under a lock on this instance, so a second
            // read gives null until something sets it again.
            get
            {
                lock (this)
                {
                    string msg = m_lastErrorMessage;
                    m_lastErrorMessage = null;
                    return msg;
                }
            }
            protected set
            {
                m_lastErrorMessage = value;
            }
        }

        /// <summary>
        /// The command methods call this after finding the engine, so any message left afterwards
        /// comes from the current call.
        /// </summary>
        public void ClearLastErrorMessage()
        {
            m_lastErrorMessage = null;
        }

        public void EnableService(bool bEnable)
        {
            if (bEnable)
                m_runServiceEvent.Set();
            else
                m_runServiceEvent.Reset();
        }

        public bool IsServiceEnabled
        {
            get
            {
                // WaitOne(0) only tests whether the event is signalled, without blocking.
                return m_runServiceEvent.WaitOne(0);
            }
        }

        public string GetVersion()
        {
            return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }

        /// <summary>
        /// Resolves an engine from text. Null or empty text sets a message and returns null. Text
        /// that parses as a GUID is looked up with FindEngineID, anything else with FindEngineName.
        /// A lookup miss sets "Cannot locate specified engine". An exception returns null without
        /// setting a message.
        /// </summary>
        protected IxnoNor FindEngine(string engineID)
        {
            try
            {
                if (string.IsNullOrEmpty(engineID))
                {
                    LastErrorMessage = "Invalid engine identifier specified";
                    return null;
                }

                Guid id;
                IxnoNor eng;

                if (Guid.TryParse(engineID, out id))
                    eng = IxnoNor.FindEngineID(engineID);
                else
                    eng = IxnoNor.FindEngineName(engineID);

                if (eng == null)
                    LastErrorMessage = "Cannot locate specified engine";

                return eng;
            }
            catch (System.Exception /*ex*/)
            {
                return null;
            }
        }

        /// <summary>
        /// Reads the property, so calling this also clears the stored message.
        /// </summary>
        public string GetLastErrorMessage()
        {
            return LastErrorMessage;
        }

        public IxnoNorConfig GetEngineConfiguration(string engineID)
        {
            try
            {
                Program.GetGalveLor();

                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return null;

                return eng.Configuration;
            }
            catch (System.Exception ex)
            {
                LastErrorMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Replaces an engine's configuration only while the engine is stopped. The steps run in
        /// this order: check the ID, find the engine, check its state, assign, mark as modified,
        /// then save all engine configurations when the service object exists. Returns 0 on success
        /// and -1 with LastErrorMessage set on failure.
        /// </summary>
        public int SetEngineConfiguration(string engineID, IxnoNorConfig cfg)
        {
            try
            {
                if (string.IsNullOrEmpty(engineID))
                {
                    LastErrorMessage = "Invalid engine identifier specified";
                    return -1;
                }

                GalveLor svc = Program.GetGalveLor();

                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return -1;

                if (eng.EngineState != EngineStateType.Stopped)
                {
                    LastErrorMessage = "Engine must be stopped to modify configuration";
                    return -1;
                }

                eng.Configuration = cfg;
                // The flag is set on the configuration read back from the engine, after the
                // assignment, so the save that follows sees it as modified.
                eng.Configuration.IsModified = true;

                if (svc != null)
                    svc.SaveEngineConfigurations();

                return 0;
            }
            catch (System.Exception ex)
            {
                LastErrorMessage = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Stamps the engine's name onto the storage object before handing it over. There is no try
        /// block here, so an exception from the engine reaches the caller.
        /// </summary>
        public int SetEngineStorageConfiguration(string engineID, IAEClockDataStorage iStg)
        {
            IxnoNor eng = FindEngine(engineID);
            if (eng == null)
                return -1;

            iStg.EngineName = eng.EngineName;

            if (eng.SetEngineClockStorage(iStg))
                return 0;

            return -1;
        }

        public IAEClockDataStorage GetEngineStorageConfiguration(string engineID)
        {
            IxnoNor eng = FindEngine(engineID);
            if (eng == null)
                return null;

            return eng.GetEngineClockStorage();
        }

        public IxnoNorNotificationSettings GetNotificationSettings()
        {
            return IxnoNorNotificationSettings.ReadNotificationSettings();
        }

        public bool SetNotificationSettings(IxnoNorNotificationSettings setting)
        {
            return IxnoNorNotificationSettings.WriteNotificationSettings(setting);
        }

        public bool TestNotificationSettings(IxnoNorNotificationSettings setting)
        {
            return NotificationMgr.TestNotificationSettings(setting);
        }

        /// <summary>
        /// Builds one EngineInfo per engine while holding the engine collection's lock for up to
        /// ten seconds. If the lock is not obtained, it returns null. Sizing the array from Count
        /// under the same lock keeps the loop within bounds. Each entry goes through GetEngineInfo
        /// with the ID's string form, so an entry is null when that lookup fails. The lock is
        /// released on both the normal and the exception path.
        /// </summary>
        public EngineInfo[] GetEngines()
        {
            bool bLocked = false;

            try
            {
                int n = 0;

                Program.GetGalveLor();

                bLocked = IxnoNor.Engines.LockCollection(CallBackEventTimeout);
                if (!bLocked)
                    return null;

                EngineInfo[] engines = new EngineInfo[IxnoNor.Engines.Count];

                foreach (IxnoNor eng in IxnoNor.Engines)
                {
                    engines[n] = GetEngineInfo(eng.EngineID.ToString());
                    n++;
                }

                if (bLocked)
                    IxnoNor.Engines.ReleaseCollection();

                return engines;
            }
            catch (System.Exception ex)
            {
                if (bLocked)
                    IxnoNor.Engines.ReleaseCollection();

                GalveLor.WriteLog(LogLevel.Error, null, ex);
                return null;
            }
        }

        /// <summary>
        /// Copies name, ID, state and details. ConfigTypeName is filled only when a configuration
        /// is set and otherwise keeps its default.
        /// </summary>
        public EngineInfo GetEngineInfo(string engineID)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return null;

                EngineInfo info = new EngineInfo();
                info.Name = eng.EngineName;
                info.EngineID = eng.EngineID.ToString();
                info.State = eng.EngineState;

                if (eng.Configuration != null)
                    info.ConfigTypeName = eng.Configuration.EngineConfigType;

                info.Details = eng.Details;

                return info;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                return null;
            }
        }

        /// <summary>
        /// Works in two modes. With clock IDs, only the clocks that are found are returned, and the
        /// result is null if none match. Without IDs, every clock of the engine is returned, in the
        /// engine's order. There is no try block, so exceptions reach the caller.
        /// </summary>
        public ClockInfo[] GetEngineClocksInfo(string engineID, string[] clockIDs)
        {
            Program.GetGalveLor();

            IxnoNor eng = FindEngine(engineID);
            if (eng == null)
                return null;

            if (clockIDs != null && clockIDs.Length != 0)
            {
                List<ClockInfo> infos = new List<ClockInfo>();

                foreach (string id in clockIDs)
                {
                    AEClock clock = eng.FindClock(id);
                    if (clock == null)
                        continue;

                    ClockInfo info = new ClockInfo();
                    info.Name = clock.ClockName;
                    info.EngineID = engineID;
                    info.ClockModel = clock.ClockModel;
                    info.ClockID = clock.ClockID.ToString();

                    // A clock's live status is reported only while its engine is running;
                    // otherwise Unknown is reported.
                    if (eng.EngineState == EngineStateType.Running)
                        info.Status = clock.Status;
                    else
                        info.Status = ClockStatus.Unknown;

                    info.TaskMessage = "";
                    info.SequenceMessage = "";
                    info.ErrorMessage = clock.LastErrorMessage;

                    infos.Add(info);
                }

                // An empty result becomes null rather than an empty array.
                if (infos.Count <= 0)
                    return null;

                return infos.ToArray();
            }

            AEClock[] clocks = eng.Clocks;
            if (clocks == null)
                return null;

            int n = 0;
            // Array length matches the engine's clocks, so index n lines up with the clock at the
            // same position.
            ClockInfo[] ret = new ClockInfo[clocks.Length];

            foreach (AEClock clock in clocks)
            {
                ret[n] = new ClockInfo();
                ret[n].Name = clock.ClockName;
                ret[n].ClockID = clock.ClockID.ToString();
                ret[n].EngineID = engineID;
                ret[n].ClockModel = clock.ClockModel;

                if (eng.EngineState == EngineStateType.Running)
                    ret[n].Status = clock.Status;
                else
                    ret[n].Status = ClockStatus.Unknown;

                ret[n].TaskMessage = "";
                ret[n].SequenceMessage = "";
                ret[n].ErrorMessage = clock.LastErrorMessage;
                n++;
            }

            return ret;
        }

        /// <summary>
        /// Uses only the first non-empty key, in the order clock ID, serial number, name. For
        /// example, a clock ID given as non-GUID text finds nothing, and the serial number and name
        /// are not tried. An unknown engine is thrown into the catch, which logs it and returns
        /// null.
        /// </summary>
        public ClockDetails LookUpEngineClockDetails(string engineID, string clockID, string clockSN, string clockName)
        {
            try
            {
                AEClock clock = null;

                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    throw (new System.Exception("Unknown engine ID specified in call to LookUpEngineClockDetails"));

                if (!string.IsNullOrEmpty(clockID))
                {
                    Guid id;
                    if (Guid.TryParse(clockID, out id))
                        clock = eng.FindClockByID(id);
                }
                else if (!string.IsNullOrEmpty(clockSN))
                {
                    clock = eng.FindClockBySerialNumber(clockSN);
                }
                else if (!string.IsNullOrEmpty(clockName))
                {
                    clock = eng.FindClockByName(clockName);
                }

                if (clock != null)
                    return clock.GetClockDetails();

                return null;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                return null;
            }
        }

        /// <summary>
        /// With clock IDs, only the details found are returned, or null if none are found. Without
        /// IDs, the array is aligned with the engine's clocks, each looked up by ClockName, and a
        /// slot stays null where the clock or its lookup is null.
        /// </summary>
        public ClockDetails[] GetEngineClockDetails(string engineID, string[] clockIDs)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);

                if (clockIDs != null && clockIDs.Length != 0)
                {
                    List<ClockDetails> details = new List<ClockDetails>();

                    for (int n = 0; n < clockIDs.Length; n++)
                    {
                        ClockDetails d = eng.GetEngineClockDetails(clockIDs[n]);
                        if (d != null)
                            details.Add(d);
                    }

                    return details.Count > 0 ? details.ToArray() : null;
                }

                AEClock[] clocks = eng.Clocks;
                if (clocks == null || clocks.Length == 0)
                    return null;

                ClockDetails[] ret = new ClockDetails[clocks.Length];

                for (int n = 0; n < clocks.Length; n++)
                {
                    if (clocks[n] != null)
                        ret[n] = eng.GetEngineClockDetails(clocks[n].ClockName);
                }

                return ret;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                return null;
            }
        }

        /// <summary>
        /// The engine's result is passed through; a missing engine or any exception gives false,
        /// with no message set.
        /// </summary>
        public bool AddEngineClock(string engineID, ClockDetails details)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng != null)
                    return eng.AddUserClock(details);

                return false;
            }
            catch (System.Exception /*ex*/)
            {
                return false;
            }
        }

        public bool RemoveEngineClock(string engineID, string clockNameorID)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng != null)
                    return eng.RemoveUserClock(clockNameorID);

                return false;
            }
            catch (System.Exception /*ex*/)
            {
                return false;
            }
        }

        /// <summary>
        /// An unknown engine is thrown on purpose, so the single catch logs it and returns false.
        /// </summary>
        public bool SetEngineClockDetails(string engineID, ClockDetails details)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    throw (new System.Exception("Unknown engine ID specified in call to SetEngineClockDetails"));

                return eng.SetEngineClockDetails(details);
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                return false;
            }
        }

        /// <summary>
        /// The options string is passed as a one-element argument array. A negative result copies
        /// the engine's own error message, so the caller can read why.
        /// </summary>
        public int SendEngineCommand(string engineID, string command, string options)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return -1;

                ClearLastErrorMessage();

                int ret = eng.DoCommand(command, new object[] { options });
                if (ret < 0)
                    LastErrorMessage = eng.LastErrorMessage;

                return ret;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                LastErrorMessage = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Routed through the engine's generic command handler under the name "TerminalCommand",
        /// with terminal, command and options as its three arguments.
        /// </summary>
        public int SendTerminalCommand(string engineID, string terminalID, string command, string options)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return -1;

                ClearLastErrorMessage();

                int ret = eng.DoCommand("TerminalCommand", new object[] { terminalID, command, options });
                if (ret < 0)
                    LastErrorMessage = eng.LastErrorMessage;

                return ret;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                LastErrorMessage = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Writes nBytes of data at writeLoc in the engine's file; the options argument is not
        /// passed on.
        /// </summary>
        public int DownloadEngineFileData(string engineID, string fileName, int writeLoc, int nBytes, byte[] data, string options)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return -1;

                ClearLastErrorMessage();

                int ret = eng.WriteEngineFileData(fileName, writeLoc, nBytes, data);
                if (ret < 0)
                    LastErrorMessage = eng.LastErrorMessage;

                return ret;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                LastErrorMessage = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// The engine fills data through the ref parameter; a negative result means failure, and
        /// LastErrorMessage then holds the engine's message.
        /// </summary>
        public int UploadEngineFileData(string engineID, string fileName, int ReadLoc, int nBytes, ref byte[] data, string options)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return -1;

                ClearLastErrorMessage();

                int ret = eng.ReadEngineFileData(fileName, ReadLoc, nBytes, ref data);
                if (ret < 0)
                    LastErrorMessage = eng.LastErrorMessage;

                return ret;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                LastErrorMessage = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Sent as the engine command "RunScript" with the script name and the clock ID array as
        /// its arguments.
        /// </summary>
        public int RunTerminalScript(string engineID, string scriptName, string[] clockIDs)
        {
            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return -1;

                ClearLastErrorMessage();

                int ret = eng.DoCommand("RunScript", new object[] { scriptName, clockIDs });
                if (ret < 0)
                    LastErrorMessage = eng.LastErrorMessage;

                return ret;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                LastErrorMessage = ex.Message;
                return -1;
            }
        }

        /// <summary>
        /// Lists the file names, without directories, of *.sld files in the script library and then
        /// *.dld files in the download folder. A folder that does not exist is skipped. Returns the
        /// count, or -1 on error. For example, 2 scripts and 3 downloads give 5 names, with the
        /// scripts first.
        /// </summary>
        public int GetUserEngineFiles(string engineID, out string[] engineFiles)
        {
            try
            {
                string[] scriptFiles = null;
                string[] downloadFiles = null;
                int nFiles = 0;

                // Assigned before any early return, so the out parameter is set on every path.
                engineFiles = null;

                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return -1;

                ClearLastErrorMessage();

                if (eng.Configuration == null)
                {
                    LastErrorMessage = "Engine configuration not set";
                    return -1;
                }

                if (System.IO.Directory.Exists(eng.Configuration.ScriptLibraryPath))
                {
                    scriptFiles = System.IO.Directory.GetFiles(eng.Configuration.ScriptLibraryPath, "*.sld");
                    nFiles = scriptFiles.Length;
                }

                if (System.IO.Directory.Exists(eng.Configuration.DownloadPath))
                {
                    downloadFiles = System.IO.Directory.GetFiles(eng.Configuration.DownloadPath, "*.dld");
                    nFiles += downloadFiles.Length;
                }

                // Sized from both counts, so the two copy loops fill it exactly.
                engineFiles = new string[nFiles];

                int n = 0;

                if (scriptFiles != null)
                {
                    foreach (string f in scriptFiles)
                        engineFiles[n++] = System.IO.Path.GetFileName(f);
                }

                if (downloadFiles != null)
                {
                    foreach (string f in downloadFiles)
                        engineFiles[n++] = System.IO.Path.GetFileName(f);
                }

                return nFiles;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Error, null, ex);
                LastErrorMessage = ex.Message;
                engineFiles = null;
                return -1;
            }
        }

        /// <summary>
        /// GetCallbackChannel throws when the call has no duplex context, and that case returns
        /// false; the channel itself is not stored.
        /// </summary>
        public bool ConnectService()
        {
            try
            {
                OperationContext.Current.GetCallbackChannel<IIxnoNorEventCallBack>();
                Program.GetGalveLor();
                return true;
            }
            catch (System.Exception /*ex*/)
            {
                return false;
            }
        }

        /// <summary>
        /// Registrations are not touched here; DisconnectClient removes this channel from the
        /// callback maps.
        /// </summary>
        public void DisconnectService()
        {
            try
            {
                OperationContext.Current.GetCallbackChannel<IIxnoNorEventCallBack>();
            }
            catch (System.Exception /*ex*/)
            {}
        }


        /// <summary>
        /// A client list and its controls. The Mutex serialises list access, and the gate event,
        /// open from the start, lets disconnects pause event delivery. Because a Mutex can be
        /// re-entered by the thread that owns it, a handler holding the lock can still call the
        /// locking methods, but every WaitOne needs its own ReleaseMutex.
        /// </summary>
        protected class EventCallbackInfo_T<T>
        {
            private List<T> m_clients;
            protected Mutex m_clientLock;
            protected ManualResetEvent m_callbackEnableEvent;

            /// <summary>
            /// Creates the list and adds the first client at once.
            /// </summary>
            public EventCallbackInfo_T(T ic)
            {
                m_clientLock = new Mutex();
                m_clients = new List<T>();
                m_callbackEnableEvent = new ManualResetEvent(true);

                m_clients.Add(ic); 
            }

            public EventCallbackInfo_T()
            {
                m_clientLock = new Mutex();
                m_clients = new List<T>();
                m_callbackEnableEvent = new ManualResetEvent(true);
            }

            /// <summary>
            /// Closing the gate makes handlers waiting in WaitForClientCallbacksEnable block for up
            /// to the timeout. It also stops delivery loops that check ClientCallbacksEnabled.
            /// </summary>
            public bool DisableClientCallbacks()
            {
                try
                {
                    return m_callbackEnableEvent.Reset();
                }
                catch (System.Exception /*ex*/)
                {
                    return false;
                }
            }

            public bool EnableClientCallbacks()
            {
                try
                {
                    return m_callbackEnableEvent.Set();
                }
                catch (System.Exception /*ex*/)
                {
                    return false;
                }
            }

            public bool WaitForClientCallbacksEnable(int timeout)
            {
                return m_callbackEnableEvent.WaitOne(timeout);
            }

            public bool ClientCallbacksEnabled
            {
                get
                {
                    return m_callbackEnableEvent.WaitOne(0);
                }
            }

            /// <summary>
            /// An AbandonedMutexException means the previous owner thread ended without releasing;
            /// the wait has still acquired the mutex, so the result is true.
            /// </summary>
            protected bool LockClients(int maxWait)
            {
                try
                {
                    return m_clientLock.WaitOne(maxWait);
                }
                catch (AbandonedMutexException /*ex*/)
                {
                    return true;
                }
            }

            /// <summary>
            /// Must be called on the thread that acquired the mutex, once per successful
            /// LockClients.
            /// </summary>
            protected void ReleaseClients()
            {
                m_clientLock.ReleaseMutex();
            }


            /// <summary>
            /// Throws when the lock is not obtained within ten seconds, instead of returning a
            /// guessed count.
            /// </summary>
            public int ClientCount
            {
                get
                {
                    if (!LockClients(CallBackEventTimeout))
                        throw (new System.Exception("Unable to acquire lock for client list"));

                    int cnt = m_clients.Count;
                    ReleaseClients();

                    return cnt;
                }
            }

            /// <summary>
            /// Returns a copy of the list, so callers can iterate while clients are removed. An
            /// empty list gives null, not an empty array.
            /// </summary>
            public T[] GetClientCallBacks()
            {
                if (!LockClients(CallBackEventTimeout))
                    throw (new System.Exception("Unable to acquire lock for client list"));

                if (m_clients.Count < 1)
                {
                    ReleaseClients();
                    return null;
                }

                T[] ret = new T[m_clients.Count];
                m_clients.CopyTo(ret);

                ReleaseClients();

                return ret;
            }

            /// <summary>
            /// The handlers call this to hold the mutex for a whole delivery, then call
            /// GetClientCallBacks and RemoveClient, which re-enter the same mutex.
            /// </summary>
            public bool LockClientCallback(int maxWait)
            {
                return LockClients(CallBackEventTimeout);
            }

            public void ReleaseClientCallback()
            {
                ReleaseClients();
            }

            public bool Contains(T c)
            {
                bool isContained = false;

                if (!LockClients(CallBackEventTimeout))
                    throw (new System.Exception("Unable to acquire lock for client list"));

                isContained = m_clients.Contains(c);

                ReleaseClients();

                return isContained;
            }

            /// <summary>
            /// Duplicates are not checked here, so callers test Contains first; false only when the
            /// lock times out.
            /// </summary>
            public bool AddClient(T c)
            {
                bool bOK = false;
                if (LockClients(CallBackEventTimeout))
                {
                    m_clients.Add(c);
                    bOK = true;

                    ReleaseClients();
                }

                return bOK;
            }
            
            /// <summary>
            /// False when the lock times out or the client is not in the list; only the first
            /// matching entry is removed.
            /// </summary>
            public bool RemoveClient(T c)
            {
                bool bOK = false;
                if (LockClients(CallBackEventTimeout))
                {
                    bOK = m_clients.Remove(c);

                    ReleaseClients();
                }

                return bOK;
            }
        }

        protected class EventCallbackInfo : EventCallbackInfo_T<IIxnoNorEventCallBack>
        {
            public EventCallbackInfo() : base() {}
        }


        /// <summary>
        /// Static, so they are shared by every service instance. EngineCallbacks is keyed by engine
        /// ID text, ClockDataCallbacks by clock ID text. The handlers look keys up with
        /// EngineID.ToString() and ClockID.ToString(), so an entry is reached only when it was
        /// added under that same text.
        /// </summary>
        protected static ConcurrentDictionary<string, EventCallbackInfo> EngineCallbacks = new ConcurrentDictionary<string, EventCallbackInfo>();
        protected static ConcurrentDictionary<string, EventCallbackInfo> ClockDataCallbacks = new ConcurrentDictionary<string, EventCallbackInfo>();


        #region events


        /// <summary>
        /// Walks every engine entry. An entry whose gate is closed is skipped at once rather than
        /// waited for. OnEngineServiceEvent is called on each client, and any client that throws is
        /// removed. An exception outside the per-client calls releases the current entry's lock in
        /// the catch.
        /// </summary>
        private static void HandleEngineServiceEvent(Object sender, EngineServiceEvent arg)
        {
            bool bLocked = false;
            GalveLorImpl.EventCallbackInfo cbi = null;

            try
            {
                foreach( var c in EngineCallbacks)
                {
                    cbi = c.Value;
                    if (!cbi.ClientCallbacksEnabled)
                    {
                        cbi = null;
                        continue;
                    }

                    bLocked = cbi.LockClientCallback(CallBackEventTimeout);

                    if (bLocked)
                    {
                        IIxnoNorEventCallBack[] cbs = cbi.GetClientCallBacks();

                        if (cbs != null)
                        {
                            foreach (IIxnoNorEventCallBack cbclient in cbs)
                            {
                                try
                                {
                                    cbclient.OnEngineServiceEvent(arg, null);
                                }
                                catch (Exception /*ex*/)
                                {
                                    // Assume the channel has gone away
                                    cbi.RemoveClient(cbclient);
                                }
                            }
                        }

                        cbi.ReleaseClientCallback();

                        bLocked = false;
                        cbi = null;
                    }
                }
            }
            catch (System.Exception /*ex*/)
            {
                // make sure we do not leave callback locked
                if (bLocked && cbi != null)
                    cbi.ReleaseClientCallback();
            }
        }

        /// <summary>
        /// Delivers an engine event to that engine's clients. A non-engine sender, an unknown ID or
        /// a missing entry ends it at once. It waits up to ten seconds for an open gate, takes the
        /// lock, copies the list, and releases the lock in the finally.
        /// </summary>
        private static void HandleEngineEvent(Object sender, IxnoNorEventArg arg)
        {
            IxnoNor eng = sender as IxnoNor;

            bool bLocked = false;

            if (eng != null)
            {
                string  engID = eng.EngineID.ToString();
                EventCallbackInfo cbi = null;

                if (string.IsNullOrEmpty(engID))
                    return;

                if (!GalveLorImpl.EngineCallbacks.TryGetValue(engID, out cbi))
                    return;

                if (cbi == null)
                    return;

                // A disconnect in progress keeps the gate closed; if it stays closed past the
                // timeout, the event is dropped for this engine.
                if (!cbi.WaitForClientCallbacksEnable(CallBackEventTimeout))
                    return;

                bLocked = cbi.LockClientCallback(CallBackEventTimeout);
                if (!bLocked)
                    return;


                IIxnoNorEventCallBack[] clients = cbi.GetClientCallBacks();

                if (clients == null)
                {
                    // Released here by hand, because the finally below only covers the delivery
                    // loop.
                    cbi.ReleaseClientCallback();
                    return;
                }

                try
                {
                    for (int n = 0, nClients = clients.Length; n < nClients; n++)
                    {
                        // Rechecked before each client, so a disconnect that closes the gate
                        // mid-delivery stops the remaining calls.
                        if (!cbi.ClientCallbacksEnabled)
                            break;

                        IIxnoNorEventCallBack client = clients[n];

                        try
                        {
                            client.OnEngineEvent(arg);
                        }
                        catch (ObjectDisposedException /*ex*/)
                        {
                            // All three catches remove the client; a channel that has gone away is
                            // never called again.
                            cbi.RemoveClient(client);
                        }
                        catch (CommunicationObjectAbortedException /*ex*/)
                        {
                            cbi.RemoveClient(client);
                        }
                        catch (System.Exception /*ex*/)
                        {
                            // Assume the channel has gone away
                            cbi.RemoveClient(client);
                        }
                    }
                }
                finally
                {
                    if (bLocked && cbi != null)
                        cbi.ReleaseClientCallback();
                }
            }
        }


        /// <summary>
        /// Same sequence as HandleEngineEvent, using the same EngineCallbacks entry, but it calls
        /// OnEngineClockEvent.
        /// </summary>
        private static void HandleEngineClockEvent(Object sender, IxnoNorClockEventArg arg)
        {
            IxnoNor eng = sender as IxnoNor;
            bool bLocked = false;

            if (eng != null)
            {
                string engID = eng.EngineID.ToString();
                EventCallbackInfo cbi = null;

                if (string.IsNullOrEmpty(engID))
                    return;

                if (!GalveLorImpl.EngineCallbacks.TryGetValue(engID, out cbi))
                    return;

                if (cbi == null)
                    return;

                if (!cbi.WaitForClientCallbacksEnable(CallBackEventTimeout))
                    return;

                bLocked = cbi.LockClientCallback(CallBackEventTimeout);
                if (!bLocked)
                    return;

                IIxnoNorEventCallBack[] clients = cbi.GetClientCallBacks();

                if (clients == null)
                {
                    cbi.ReleaseClientCallback();
                    return;
                }

                try
                {
                    for (int n = 0, nClients = clients.Length; n < nClients; n++)
                    {
                        if (!cbi.ClientCallbacksEnabled)
                            break;

                        IIxnoNorEventCallBack client = clients[n];

                        try
                        {
                            client.OnEngineClockEvent(arg);
                        }
                        catch (ObjectDisposedException /*ex*/)
                        {
                            cbi.RemoveClient(client);
                        }
                        catch (CommunicationObjectAbortedException /*ex*/)
                        {
                            cbi.RemoveClient(client);
                        }
                        catch (System.Exception /*ex*/)
                        {
                            // Assume the channel has gone away
                            cbi.RemoveClient(client);
                        }
                    }
                }
                finally
                {
                    if (bLocked && cbi != null)
                        cbi.ReleaseClientCallback();
                }

            }
        }

        /// <summary>
        /// Same delivery sequence as the engine handlers, keyed by the sending clock's ID in
        /// ClockDataCallbacks, and calling OnClockDataEvent.
        /// </summary>
        private static void HandleClockDataEvent(Object sender, ClockDataEventArgs arg)
        {
            AEClock clock = sender as AEClock;
            bool bLocked = false;

            if (clock != null)
            {
                string clockID = clock.ClockID.ToString();
                EventCallbackInfo cbi = null;

                if (string.IsNullOrEmpty(clockID))
                    return;

                if (!GalveLorImpl.ClockDataCallbacks.TryGetValue(clockID, out cbi))
                    return;

                if (cbi == null)
                    return;

                if (!cbi.WaitForClientCallbacksEnable(CallBackEventTimeout))
                    return;

                bLocked = cbi.LockClientCallback(CallBackEventTimeout);
                if (!bLocked)
                    return;

                IIxnoNorEventCallBack[] clients = cbi.GetClientCallBacks();

                if (clients == null)
                {
                    cbi.ReleaseClientCallback();
                    return;
                }

                try
                {
                    for (int n = 0, nClients = clients.Length; n < nClients; n++)
                    {
                        if (!cbi.ClientCallbacksEnabled)
                            break;

                        IIxnoNorEventCallBack client = clients[n];

                        try
                        {
                            client.OnClockDataEvent(arg);
                        }
                        catch (ObjectDisposedException /*ex*/)
                        {
                            cbi.RemoveClient(client);
                        }
                        catch (CommunicationObjectAbortedException /*ex*/)
                        {
                            cbi.RemoveClient(client);
                        }
                        catch (System.Exception /*ex*/)
                        {
                            // Assume the channel has gone away
                            cbi.RemoveClient(client);
                        }
                    }
                }
                finally
                {
                    if (bLocked && cbi != null)
                        cbi.ReleaseClientCallback();
                }
            }
        }

        #endregion

        /// <summary>
        /// Registers the calling channel for one engine's events. The entry is created if missing,
        /// even if the engine is then not found. An already registered channel returns true without
        /// change. The handlers are hooked only when this is the entry's first client. Returns
        /// false if the engine is unknown or anything throws.
        /// </summary>
        public bool ConnectEngine(string engineID)
        {
            EventCallbackInfo cbi = null;
            bool bOK = false;

            if (string.IsNullOrEmpty(engineID))
                return false;

            try
            {
                if (!EngineCallbacks.TryGetValue(engineID, out cbi))
                {
                    cbi = new EventCallbackInfo();
                    EngineCallbacks.TryAdd(engineID, cbi);
                }

                IIxnoNorEventCallBack client = OperationContext.Current.GetCallbackChannel<IIxnoNorEventCallBack>();

                if (cbi.Contains(client))
                    return true;

                IxnoNor eng = IxnoNor.FindEngineID(engineID);
                if (eng != null)
                {
                    if (cbi.ClientCount == 0)
                    {
                        // Removing before adding keeps exactly one subscription: delegates for the
                        // same static method compare equal, and removing one that is not there
                        // does nothing.
                        eng.IxnoNorEvent -= new EventHandler<IxnoNorEventArg>(HandleEngineEvent);
                        eng.IxnoNorClockEvent -= new EventHandler<IxnoNorClockEventArg>(HandleEngineClockEvent);
                        eng.IxnoNorEvent += new EventHandler<IxnoNorEventArg>(HandleEngineEvent);
                        eng.IxnoNorClockEvent += new EventHandler<IxnoNorClockEventArg>(HandleEngineClockEvent);
                    }

                    cbi.AddClient(client);
                    bOK = true;
                }

                return bOK;
            }
            catch (System.Exception /*ex*/)
            {
                return false;
            }
        }

        /// <summary>
        /// Closes the gate while removing the calling channel. The engine handlers are unhooked
        /// only when this removal leaves the list empty. Returns true only in that case, so
        /// removing one of several clients gives false. The gate is reopened on the normal path and
        /// in the catch.
        /// </summary>
        public bool DisconnectEngine(string engineID)
        {
            EventCallbackInfo cbi = null;
            bool bOK = false;

            if (string.IsNullOrEmpty(engineID))
                return false;

            try
            {
                if (!EngineCallbacks.TryGetValue(engineID, out cbi))
                    return false;

                cbi.DisableClientCallbacks();

                IIxnoNorEventCallBack client = OperationContext.Current.GetCallbackChannel<IIxnoNorEventCallBack>();

                if (cbi.RemoveClient(client) && cbi.ClientCount == 0)
                {
                    IxnoNor eng = IxnoNor.FindEngineID(engineID);
                    if (eng != null)
                    {
                        eng.IxnoNorEvent -= new EventHandler<IxnoNorEventArg>(HandleEngineEvent);
                        eng.IxnoNorClockEvent -= new EventHandler<IxnoNorClockEventArg>(HandleEngineClockEvent);
                    }

                    bOK = true;
                }

                cbi.EnableClientCallbacks();

                return bOK;
            }
            catch (System.Exception ex)
            {
                if (cbi != null)
                    cbi.EnableClientCallbacks();

                LastErrorMessage = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Resolves the clock by name and keys the entry by its ID. The client count is read before
        /// adding, so the handler is hooked only when the list was empty. A channel already present
        /// returns true without adding it again.
        /// </summary>
        public bool ConnectClockData(string engineID, string clockName)
        {
            string clockID = null;
            bool bOK = false;
            bool bFirstClient = false;
            EventCallbackInfo cbi = null;

            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return false;

                AEClock clock = eng.FindClockByName(clockName);
                if (clock == null)
                    return false;

                clockID = clock.ClockID.ToString();

                GalveLor.WriteLog(LogLevel.Debug, string.Format("Service terminal data connect attempt. Engine: {0} Terminal: {1}", eng.EngineName, clock.ClockName), null);

                if (!ClockDataCallbacks.TryGetValue(clockID, out cbi))
                {
                    cbi = new EventCallbackInfo();
                    ClockDataCallbacks.TryAdd(clockID, cbi);
                }

                IIxnoNorEventCallBack client = OperationContext.Current.GetCallbackChannel<IIxnoNorEventCallBack>();

                if (cbi.ClientCount == 0)
                    bFirstClient = true;

                if (cbi.Contains(client))
                    return true;

                cbi.AddClient(client);
                bOK = true;

                if (bFirstClient)
                {
                    clock.ClockDataEvent -= new EventHandler<ClockDataEventArgs>(HandleClockDataEvent);
                    clock.ClockDataEvent += new EventHandler<ClockDataEventArgs>(HandleClockDataEvent);
                    GalveLor.WriteLog(LogLevel.Debug, string.Format("Service connected Engine {0} to terminal {1} data events", eng.EngineName, clock.ClockName), null);
                }

                GalveLor.WriteLog(LogLevel.Debug, string.Format("Service terminal data connected. Engine: {0} Terminal: {1}", eng.EngineName, clock.ClockName), null);

                return bOK;
            }
            catch (System.Exception ex)
            {
                GalveLor.WriteLog(LogLevel.Debug, "ConnectClockData", ex);
                return false;
            }
        }

        /// <summary>
        /// Unhooks the clock's handler when the count read before removal is 1. It then removes the
        /// calling channel and returns true whether or not that channel was in the list.
        /// </summary>
        public bool DisconnectClockData(string engineID, string clockName)
        {
            EventCallbackInfo cbi = null;
            string clockID = null;

            if (string.IsNullOrEmpty(engineID))
                return false;

            try
            {
                IxnoNor eng = FindEngine(engineID);
                if (eng == null)
                    return false;

                AEClock clock = eng.FindClockByName(clockName);
                if (clock == null)
                    return false;

                clockID = clock.ClockID.ToString();

                if (!ClockDataCallbacks.TryGetValue(clockID, out cbi))
                    return false;

                cbi.DisableClientCallbacks();

                int nClients = cbi.ClientCount;
                if (nClients == 1)
                    clock.ClockDataEvent -= new EventHandler<ClockDataEventArgs>(HandleClockDataEvent);

                IIxnoNorEventCallBack client = OperationContext.Current.GetCallbackChannel<IIxnoNorEventCallBack>();
                cbi.RemoveClient(client);

                cbi.EnableClientCallbacks();

                return true;
            }
            catch (System.Exception ex)
            {
                if (cbi != null)
                    cbi.EnableClientCallbacks();

                LastErrorMessage = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Removes the calling channel from every clock entry, then from every engine entry, each
        /// with its gate closed. Handlers stay hooked even when a list becomes empty, and any
        /// exception is ignored.
        /// </summary>
        public void DisconnectClient()
        {
            try
            {
                IIxnoNorEventCallBack client = OperationContext.Current.GetCallbackChannel<IIxnoNorEventCallBack>();

                foreach (var c in ClockDataCallbacks)
                {
                    c.Value.DisableClientCallbacks();

                    c.Value.RemoveClient(client);

                    c.Value.EnableClientCallbacks();
                }

                // Remove client from any event notifications
                foreach (var c in EngineCallbacks)
                {
                    c.Value.DisableClientCallbacks();

                    c.Value.RemoveClient(client);

                    c.Value.EnableClientCallbacks();
                }
            }
            catch (System.Exception /*ex*/)
            {}
        }
    }
}
