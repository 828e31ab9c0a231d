using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.IO;

using NodaTime;

using GALVEFEN.AEComm;
using GALVEFEN.AEEngine;
using GALVEFEN.AEIntf;

namespace GALVEFEN.AEClocks
{

    /// <summary>
    /// Base class to be inherited for any timing system clock
    /// This is the main access interface for the AtomicTimeEngine
    /// applications.  The AtomicTimeEngine calls private versions
    /// of the AEClock methods/functions through delegate invocations
    /// for concrete class AEClockMgr
    /// 
    /// A clock is also a DataEngine
    /// A clock creates engine threads for:
    ///    - Data Output,
    ///    - Copy of data via a Data Channel,
    ///    - clock control (Task Controller)
    ///    
    /// 
    /// Errors from the Clock are indicated by return values
    /// 
    /// Future enhancements to capturing errors could include:
    ///    Throwing exceptions 
    ///    Using an error result enumeration
    ///    Using a delegate for an "error notification" method
    /// </summary>
    public abstract class AEClock : IAEClock, IDisposable
    {
        // used when an object Terminal ID is NOT set
        public const int UNDEFINED_TERMINAL_ADDR = -255;
        public const int UNDEFINED_TERMINAL_APPID = -255;
        public const int UNDEFINED_TERMINAL_CTRL_ADDR = -255;

        // These are defaults for Clocks, they can be overridden by derived classes if needed
        public const int DEFAULT_TERMINAL_APPID = 65;
        public const int DEFAULT_TERMINAL_ADDR = 33;
        public const int DEFAULT_TERMINAL_CTRL_ADDR = 33;

        // Clock Specific Errors
        public const int ERROR_SEND_DATA = -1;  // Error sending data to the Clock
        public const int ERROR_RCV_DATA = -2;   // Error receiving data from the Clock

        // For clocks that have concepts of reading multiple tokens from the clock
        // we should use a timeout specification for the Read.
        protected const int CLOCK_READ_TIMEOUT = 45;    // 45 ms, just a bit longer than a network delay

        #region delegates

        protected ClockModelType m_modelType;// model of the clock (member variable since public will call a model from ID)

        protected string m_clockProductID;  // clock ID from the clock read

        protected ClockTaskCtrl m_taskCtrl; // task controller for the Clock

        protected string m_scriptFile;      // script file for the non-standard clocks

        #region clock communication declarations

        protected ClockConnectMode m_connectMode;
        protected IAEClockCommChan m_IClockCommChannel;
        protected IAEEngine m_IAEEngine;
        protected int m_terminalAppID;
        protected int m_terminalAddrID;
        protected int m_terminalCtrlID;

        #endregion // clock communication

        #region clock status

        protected Guid m_clockID;
        protected ClockStatus m_clockStatus;
        protected string m_statusMessage;    // Summary status message
        protected string m_dataFileName;     // Active (live) data base file name
        protected string m_scriptDataFileName;  // File for clock script data (when enabled)
        protected object m_syncLock;      // synchronization lock over multiple threads
        protected bool m_bAppendEOT;        // append an EOT character terminator to outgoing data
        protected string m_lastErrorMsg;    // For error handling
        protected ClockErrorMode m_errorMode;

        protected bool m_bTWAAEnabled;      // enable/disable receipt of TWAA/TWWA, SDKUPDATE, etc
        protected DateTime m_lastDataReceived;   // Local time at Last Data Received from the clock

        protected bool m_bEnabled;
        protected bool m_bEventsEnabled;    // flag to Event Status text message

        #endregion  // clock status

        protected string m_timeZone;  // the Windows display name of the Time zone
        protected bool m_bNTPEnabled;        // enable NTP time setting for this clock
        protected DateTime m_lastClockTimeUpdate;
        protected string m_localTimeString; // local time when NTP was set
        protected DateTime m_clockLocalTimeReceived;    // NTP time at which local time was received

        #endregion // delegates

        public abstract ClockUCSDataRecord CreateDataRecord();
        public abstract int ProcessDataRecord(IAEClockCommChan iComm, ClockUCSDataRecord dr);
        public abstract int ProcessReceivedClockData(WaitHandle hCancel);

        /// <summary>
        /// Script commands are specific to the AEClock type
        /// so these are implemented in the derived class
        /// </summary>
        public abstract char[] ScriptCommands { get; }

        public abstract int SendClockData(string str, WaitHandle hCancel, int appID, int termID, int ctrlID);
        public abstract int SendNoReplyData(string str, WaitHandle hCancel, int appID, int termAddr, int ctrlAddr);
        public abstract int Connect(WaitHandle hCancel, int timeout);

        #region private event management - wraps the event in a delegate function so that we can block mulitply thread access to the event

        // for the events received from the Clock
        private EventHandler<ClockDataRecordEventArgs> m_clockDataRecordEvent;

        // for the Clock Update Events - status, task start/complete/fail, output data, etc

        private EventHandler<ClockStatusEventArgs> m_clockStatusEvent;

        /// <summary>
        /// A lock-free add: each pass builds a new invocation list from the value last read.
        /// CompareExchange stores it only if the field still holds that value, so a subscriber
        /// added on another thread at the same moment is not lost.
        /// </summary>
        public event EventHandler<ClockDataRecordEventArgs> ClockDataRecordEvent
        {
            add
            {
                EventHandler<ClockDataRecordEventArgs> newClockEvent;
                EventHandler<ClockDataRecordEventArgs> currClockEvent = m_clockDataRecordEvent;
                do
                {
                    newClockEvent = currClockEvent;
                    newClockEvent = (EventHandler<ClockDataRecordEventArgs>)Delegate.Combine(newClockEvent, value);
                    // CompareExchange returns the value the field held before the call. The loop
                    // ends once that value equals the list just built. Delegates compare by their
                    // invocation lists, so this takes one extra pass after a successful swap, and
                    // none when value is null.
                    currClockEvent = Interlocked.CompareExchange<EventHandler<ClockDataRecordEventArgs>>(
                        ref m_clockDataRecordEvent, newClockEvent, currClockEvent);
                } while (currClockEvent != newClockEvent);

            }
            remove
            {
                EventHandler<ClockDataRecordEventArgs> newClockEvent;
                EventHandler<ClockDataRecordEventArgs> currClockEvent = m_clockDataRecordEvent;
                do
                {
                    newClockEvent = currClockEvent;
                    newClockEvent = (EventHandler<ClockDataRecordEventArgs>)Delegate.Remove(newClockEvent, value);
                    // Same pattern as add. Removing a handler that is not in the list gives back
                    // the same list, and the loop exits on its first pass.
                    currClockEvent = Interlocked.CompareExchange<EventHandler<ClockDataRecordEventArgs>>(
                        ref m_clockDataRecordEvent, newClockEvent, currClockEvent);
                } while (currClockEvent != newClockEvent);
            }
        }

        /// <summary>
        /// Uses the same CompareExchange loop as ClockDataRecordEvent, over the status event field.
        /// </summary>
        public event EventHandler<ClockStatusEventArgs> ClockStatusEvent
        {
            add
            {
                EventHandler<ClockStatusEventArgs> newClockEvent;
                EventHandler<ClockStatusEventArgs> currClockEvent = m_clockStatusEvent;
                do
                {
                    newClockEvent = currClockEvent;
                    newClockEvent = (EventHandler<ClockStatusEventArgs>)Delegate.Combine(newClockEvent, value);
                    currClockEvent = Interlocked.CompareExchange<EventHandler<ClockStatusEventArgs>>(
                        ref m_clockStatusEvent, newClockEvent, currClockEvent);
                } while (currClockEvent != newClockEvent);

            }
            remove
            {
                EventHandler<ClockStatusEventArgs> newClockEvent;
                EventHandler<ClockStatusEventArgs> currClockEvent = m_clockStatusEvent;
                do
                {
                    newClockEvent = currClockEvent;
                    newClockEvent = (EventHandler<ClockStatusEventArgs>)Delegate.Remove(newClockEvent, value);
                    currClockEvent = Interlocked.CompareExchange<EventHandler<ClockStatusEventArgs>>(
                        ref m_clockStatusEvent, newClockEvent, currClockEvent);
                } while (currClockEvent != newClockEvent);
            }
        }

        private object m_eventLock; // used to handle access to the event methods across multiple threaded objects

        private bool m_disposed;

        private CommType m_clockCommType;   // type of the comm channel attached to the clock

        // internal event structure where the event object is managed within this class

        private EventHandler<ClockDataEventArgs> m_clockDataEvent;

        /// <summary>
        /// We add the data event to manage the attachment/detachment of the Data Event to the CommChannel
        /// delegates so that we don't process data unless we need to (have a client attached for the event)
        /// </summary>
        public event EventHandler<ClockDataEventArgs> ClockDataEvent
        {
            // Unlike the two events above, this one is guarded by m_eventLock. Adding a handler
            // that is already in the list changes nothing.
            add
            {
                lock (m_eventLock)
                {
                    // we don't allow duplication of events in the invocation list
                    Delegate[] delList;
                    if (m_clockDataEvent != null)
                    {
                        delList = m_clockDataEvent.GetInvocationList();
                        if (delList != null)
                        {
                            if (!delList.Contains(value))
                            {
                                m_clockDataEvent += value;
                            }
                        }
                    }
                    else
                    {
                        m_clockDataEvent += value;
                    }
                    // The comm channel sink is attached when the list holds one delegate. This
                    // ties the OnCommChannelData subscription to having a listener on this event.
                    if (m_clockDataEvent.GetInvocationList().Length == 1)
                    {
                        UpdateCommChannelDataSink(true); // attach to the CommChannel
                    }
                }
            }
            remove
            {
                lock (m_eventLock)
                {
                    // The sink is detached before the last delegate is removed, while the count
                    // still reads one.
                    if (m_clockDataEvent.GetInvocationList().Length == 1)
                    {
                        // if there's only a one delegate in the list and we are removing it
                        // then detach it from the event sink
                        UpdateCommChannelDataSink(false);
                    }
                    m_clockDataEvent -= value;
                }
            }
        }
        #endregion

        /// <summary>
        /// Writers receive status through WriteClockStatus on Status changes and on Dispose. A
        /// writer is held at most once.
        /// </summary>
        protected List<IAEClockDataWriter> m_IDataWriters;	// for logging, track multiple

        /// <summary>
        /// Completing some initialization here so that every constructor need not do this
        /// </summary>
        protected void Initialize()
        {
            // create the Task Controller
            m_taskCtrl = new ClockTaskCtrl(this);
            // Initialize sets every default and must run before SetClockEngine or SetClockDetails,
            // which overwrite some of these defaults.
            m_taskCtrl.ClockTaskCtrlEvent += new EventHandler<ClockTaskCtrlEventArgs>(OnTaskCtrlEvent);

            this.ConnectMode = ClockConnectMode.CLOCK;

            // initialize the clock comm channel
            m_IClockCommChannel = null;

            // set the member data
            m_terminalAppID = AEClock.DEFAULT_TERMINAL_APPID;
            m_terminalCtrlID = AEClock.DEFAULT_TERMINAL_CTRL_ADDR;
            m_terminalAddrID = AEClock.DEFAULT_TERMINAL_ADDR;

            // ClockID must never be Guid.Empty. The clock manager keys clocks by this Guid, so the
            // loop retries until it gets a non-empty one.
            m_clockID = Guid.NewGuid();
            while (m_clockID == Guid.Empty)
            {
                m_clockID = Guid.NewGuid();
            }

            m_bAppendEOT = false;

            m_clockStatus = ClockStatus.NOT_OPERATIONAL;
            m_syncLock = new Object();
            m_eventLock = new Object();
            m_bTWAAEnabled = true;

            m_modelType = ClockModelType.UNKNOWN;

            m_errorMode = ClockErrorMode.NULL_DEVICE;

            m_lastDataReceived = DateTime.MinValue;

            m_bEnabled = true;              // clock is enabled by default
            // Events stay off through Initialize. Each constructor turns them on only after engine
            // and details are set, so setup raises no status events.
            m_bEventsEnabled = false;       // events are turned off by default

            m_clockCommType = CommType.CT_INVALID;

            m_IDataWriters = new List<IAEClockDataWriter>();

            m_bNTPEnabled = true;  // NTP enabled by default

            m_lastClockTimeUpdate = DateTime.MinValue;

            m_clockLocalTimeReceived = DateTime.MinValue;

        }

        #region constructors, destructor

        // for base class thread safetly, see: http://msdn2.microsoft.com/en-US/library/ms244737(VS.80).aspx which discusses
        // how to prevent race conditions on destruction of shared components.  For lack of shared components in the base class
        // we should be ok with creating non-sharable members
        public AEClock()
        {
            // No engine is set here. OnCommChannelData, FormatDataRecordOutput and script loading
            // need one, so SetClockEngine must be called before they run.
            Initialize();

            m_bEventsEnabled = true;

            return;
        }

        public AEClock(IAEEngine iEngine)
        {
            Initialize();

            // Must follow Initialize. SetClockEngine copies AppendEOT from the engine config, and
            // Initialize would reset it to false.
            SetClockEngine(iEngine);

            m_bEventsEnabled = true;

            return;

        }

        public AEClock(IAEEngine iEngine, ClockDetails details)
        {
            Initialize();

            SetClockEngine(iEngine);

            // false keeps SetClockDetails from raising an INFORMATION event while events are still
            // off.
            SetClockDetails(details, false);

            m_bEventsEnabled = true;
        }

        /// <summary>
        /// Free Managed Object and Unmanaged Data Structures
        /// </summary>
        public void Dispose()
        {
            //
            // Dispose of unmanaged resources
            //
            Dispose(true);

            // Dispose(true) has already released everything, so the finalizer is not needed.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Free Managed Object and Unmanaged Data Structures
        /// </summary>
        /// <param name="disposing"></param>
        ///
        protected virtual void Dispose(Boolean disposing)
        {
            if (!m_disposed)
            {
                if (disposing)
                {
                    // The channel is disconnected first, then released through
                    // SetClockCommChannel(null). That call detaches the data sink and sets
                    // NOT_OPERATIONAL when the clock is not running.
                    if (m_IClockCommChannel != null)
                    {
                        if (m_IClockCommChannel.IsConnected)
                            m_IClockCommChannel.Disconnect();
                        // Setting NOT_OPERATIONAL through the Status setter already sends
                        // WriteClockStatus(this, false) to every writer. The loop below then
                        // writes a final status with true.
                        SetClockCommChannel(null);
                    }

                    m_taskCtrl.ClockTaskCtrlEvent -= new EventHandler<ClockTaskCtrlEventArgs>(OnTaskCtrlEvent);

                    // shutdown the data loggers
                    foreach (IAEClockDataWriter wtr in m_IDataWriters)
                    {
                        // Writers get the final status before the list is cleared, so writers must
                        // be added before Dispose to see it.
                        wtr.WriteClockStatus(this, true);       // attempt to write last status 
                    }
                    m_IDataWriters.Clear();
                }
                // free unmanaged resources //

                m_disposed = true;
            }
        }

        ~AEClock()
        {
            // Finalizer path: managed members are left alone because they may already be
            // finalized. Only the disposed flag is set.
            Dispose(false);
        }

        #endregion  // constructors, destructor

        #region GUI GUI Status management.. on Add/Remove & other update functions

        protected object GetSyncLockObject()
        {
            return this.m_syncLock;
        }

        #endregion // GUI Status tracking

        public ClockModelType ClockModelFromID(string idStr)
        {
            try
            {
                // Null or empty IDs map to UNKNOWN.
                if (string.IsNullOrEmpty(idStr))
                    return ClockModelType.UNKNOWN;

                // After trimming, an ID starting with P, F or S maps to PEOPLEPOINT without any
                // numeric parse.
                string modStr = idStr.Trim();
                if (modStr.IndexOfAny(new char[] { 'P', 'F', 'S' }) == 0)
                {
                    return ClockModelType.PEOPLEPOINT;
                }
                {
                    // The first four characters of the untrimmed ID are parsed. For example,
                    // "6112R3" gives 6112, which is OPTIMUS. IDs shorter than four characters or
                    // with non-digits make Convert throw, and the catch returns UNKNOWN.
                    int intid = Convert.ToInt32(idStr.Substring(0, 4));	// strip off the R for release rev, etc.

                    // Ranges are half-open: lower bound included, upper bound excluded.
                    if (intid >= 6100 && intid < 6110)
                    {
                        return ClockModelType.MAXIMUS;
                    }
                    if (intid >= 6110 && intid < 6130)
                    {
                        return ClockModelType.OPTIMUS;
                    }
                    if (intid >= 6130 && intid < 6140)
                    {
                        return ClockModelType.PRODIGY;
                    }
                    if (intid >= 6140 && intid < 6150)
                    {
                        return ClockModelType.OEM;	// supports 2 crystals
                    }
                    // Only 6150 to 6153 are MAXIMUSCOLOR. Numbers from 6154 to 6169 match no range
                    // and return UNKNOWN.
                    if (intid >= 6150 && intid < 6154)
                    {
                        return ClockModelType.MAXIMUSCOLOR;
                    }
                    // Both 6170–6179 and 6180–6189 map to FALCON.
                    if (intid >= 6170 && intid < 6180)
                    {
                        return ClockModelType.FALCON;	// supports 2 crystals
                    }
                    if (intid >= 6180 && intid < 6190)
                    {
                        return ClockModelType.FALCON;	// supports 2 crystals
                    }
                }

                return ClockModelType.UNKNOWN;
            }
            catch (Exception)
            {
                return ClockModelType.UNKNOWN;
            }


        }

        #region IAEClock implementation

        /// <summary>
        /// SerialNumber is a read only property which is mapped to some Clock Data Element
        /// so that it is obtained from the Clock when setup
        /// </summary>
        public string SerialNumber
        {
            get;
            set;
        }

        public string OSVersion
        {
            get;
            set;
        }

        public string AuxDevice
        {
            get;
            set;
        }

        public ClockConnectMode ConnectMode
        {
            get;
            set;
        }

        public string ClockName
        {
            get;
            set;
        }

        /// <summary>
        /// The model type (from the Clock itself)
        /// </summary>
        public ClockModelType ClockModel
        {
            get
            {
                // The model is derived from the product ID only while it is UNKNOWN. A model set
                // explicitly is kept.
                if (m_modelType == ClockModelType.UNKNOWN)
                {
                    if (!string.IsNullOrEmpty(this.m_clockProductID))
                    {
                        m_modelType = this.ClockModelFromID(this.m_clockProductID);
                    }
                }
                return (m_modelType);
            }
            set
            {
                m_modelType = value;
            }
        }

        /// <summary>
        /// The product ID reported by the clock.. so the first 5 characters typically
        /// the rest comes from a read of the clock configuration as well as from the 
        /// "Clock Details" dialog
        /// </summary>
        public string ClockProductID
        {
            get
            {
                return (m_clockProductID);
            }
            set
            {
                m_clockProductID = value;
                // Setting the product ID always re-derives the model, replacing any model set
                // before, even with UNKNOWN.
                this.ClockModel = ClockModelFromID(value);
            }
        }

        public string Comments
        {
            get;
            set;
        }

        public string Location
        {
            get;
            set;
        }

        public string GroupName
        {
            get;
            set;
        }

        public string MAC
        {
            get;
            set;
        }

        public bool NTPEnabled
        {
            get
            {
                return m_bNTPEnabled;
            }
            set
            {
                m_bNTPEnabled = value;
            }
        }

        public string TimeZone
        {
            get
            {
                return m_timeZone;
            }
            set
            {
                m_timeZone = value;
            }
        }

        /// <summary>
        /// Last clock update of NTP time of "Last Clock Time Sync Received"
        /// </summary>
        public DateTime LastClockTimeSync
        {
            get
            {
                DateTime t;
                // DateTime reads and writes are not atomic on 32-bit runtimes. The shared sync
                // lock keeps readers from seeing half a value written by another thread.
                lock (GetSyncLockObject())
                {
                    t = m_lastClockTimeUpdate;
                }
                return t;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_lastClockTimeUpdate = value;
                }
            }
        }

        public string ClockLocalTime
        {
            get
            {
                string s;
                lock (GetSyncLockObject())
                {
                    s = m_localTimeString;
                }
                return s;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_localTimeString = value;
                }

            }
        }

        public DateTime ClockLocalTimeReceived
        {
            get
            {
                DateTime d;
                lock (GetSyncLockObject())
                {
                    d = m_clockLocalTimeReceived;
                }
                return d;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_clockLocalTimeReceived = value;
                }
            }
        }

        /// <summary>
        /// A unique ID for the clock in the AEClockMgr's collection of clocks
        /// The clockmanager requires each clock to have a unique Guid identifier
        /// For the before receiving anything from the Clock (prior to Setup), we generate one and asign it
        /// </summary>
        public Guid ClockID
        {
            get
            {
                return (m_clockID);
            }
            set
            {
                m_clockID = value;
            }
        }

        /// <summary>
        /// The Communications Channel Interface for this clock
        /// </summary>
        public string CommChannelName
        {
            get;
            set;
        }

        public int TerminalAppID
        {
            get
            {
                return (m_terminalAppID);
            }
            set
            {
                m_terminalAppID = value;
            }
        }

        public int TerminalAddress
        {
            get
            {
                return (m_terminalAddrID);
            }
            set
            {
                m_terminalAddrID = value;
            }
        }

        public int TerminalCtrlAddress
        {
            get
            {
                return (m_terminalCtrlID);
            }
            set
            {
                m_terminalCtrlID = value;
            }
        }


        /// <summary>
        /// appends an EOT character to the end of outgoing data
        /// used to handle Options/UCS and Mini-Ucs specifications
        /// for terminator characters in HP writes
        /// </summary>
        public bool AppendEOT
        {
            get
            {
                return m_bAppendEOT;
            }
            set
            {
                m_bAppendEOT = value;
            }
        }


        public bool TWAAEnabled
        {
            get
            {
                return m_bTWAAEnabled;
            }
            set
            {
                m_bTWAAEnabled = value;
            }
        }

        public bool EventsEnabled
        {
            get
            {
                return this.m_bEventsEnabled;
            }
            set
            {
                this.m_bEventsEnabled = value;
            }
        }

        public virtual bool PollDataEnabled
        {
            get
            {
                return (false);
            }
        }

        /// <summary>
        /// The clock adapter maintains a current status for every clock
        /// This is read by the GUI and Data Engine thread processing
        /// to manage its list of Clocks
        /// </summary>
        public virtual ClockStatus Status
        {
            get
            {
                ClockStatus cs;
                lock (GetSyncLockObject())
                {
                    // A disabled clock reports STATUS_DISABLED whatever is stored. IsRunning and
                    // GetClockDetails see that value too. The nested Enabled lock is the same
                    // object and is reentrant on this thread.
                    if (!this.Enabled)
                    {
                        cs = ClockStatus.STATUS_DISABLED;
                    }
                    else
                    {
                        cs = this.m_clockStatus;
                    }
                }
                return (cs);
            }
            protected set
            {
                lock (GetSyncLockObject())
                {
                    m_clockStatus = value;
                    // Writers are told only about NOT_OPERATIONAL and STATUS_READY. They run while
                    // the sync lock is held, so a writer must not wait on another thread that
                    // takes this lock.
                    if (m_clockStatus == ClockStatus.NOT_OPERATIONAL || m_clockStatus == ClockStatus.STATUS_READY)
                    {
                        foreach (IAEClockDataWriter wtr in m_IDataWriters)
                        {
                            wtr.WriteClockStatus(this, false);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The Status Message is retrieved at the same time as the Status
        /// to create a summary of the clock status.  The status message
        /// is more specific to recent events - like "TWAA Processd " etc.
        /// </summary>
        public virtual string StatusMessage
        {
            get
            {
                string str;
                lock (GetSyncLockObject())
                {
                    str = m_statusMessage;
                }
                return str;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_statusMessage = value;
                }
            }
        }

        public void AddDataWriter(IAEClockDataWriter iDw)
        {
            // Null is ignored, and a writer already in the list is not added twice.
            if (iDw == null)
                return;

            if (!m_IDataWriters.Contains(iDw))
            {
                m_IDataWriters.Add(iDw);
            }
        }

        public void RemoveAllDataWriters()
        {
            m_IDataWriters.Clear();
        }

        public void RemoveDataWriter(IAEClockDataWriter iDw)
        {
            if (iDw == null)
                return;

            if (m_IDataWriters.Contains(iDw))
            {
                m_IDataWriters.Remove(iDw);
            }
        }

        public void ClearError()
        {
            this.LastErrorMessage = "";
        }

        public Boolean Enabled
        {
            get
            {
                bool b;
                lock (GetSyncLockObject())
                {
                    b = m_bEnabled;
                }
                return b;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_bEnabled = value;
                }
            }
        }

        /// <summary>
        /// error reporting type for the clock - should report
        /// errors via the last error message or not
        /// default is no error reporting (NULL_DEVICE)
        /// </summary>
        public ClockErrorMode ErrorMode
        {
            get
            {
                ClockErrorMode er;
                lock (GetSyncLockObject())
                {
                    er = this.m_errorMode;
                }
                return er;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_errorMode = value;
                }
            }
        }

        public DateTime LastDataReceived
        {
            get
            {
                DateTime t;
                lock (GetSyncLockObject())
                {
                    t = m_lastDataReceived;
                }
                return t;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_lastDataReceived = value;
                }
            }
        }

        public virtual string LastErrorMessage
        {
            get
            {
                string s;
                lock (GetSyncLockObject())
                {
                    s = m_lastErrorMsg;
                }
                return s;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_lastErrorMsg = value;
                }
            }
        }



        #endregion

        #region notification functions

        /// <summary>
        /// Called when we attach to the CommChannel delegate 
        /// for data processing by this clock
        /// </summary>
        /// <param name="bAttach"></param>
        private void UpdateCommChannelDataSink(bool bAttach)
        {
            // don't allow removing/adding when clock is inside the submit/recv transmission
            // series of events

            lock (GetSyncLockObject())
            {
                // With no channel there is nothing to attach. SetClockCommChannel attaches later
                // if listeners exist by then.
                if (m_IClockCommChannel == null)
                {
                    return;
                }
                if (bAttach)
                {
                    // A fresh delegate is used on both add and remove. Delegates to the same
                    // method on the same object compare equal, so -= removes the one added here.
                    this.m_IClockCommChannel.CommChanDataEvent += new EventHandler<CommChanDataEventArgs>(OnCommChannelData);
                }
                else
                {
                    this.m_IClockCommChannel.CommChanDataEvent -= new EventHandler<CommChanDataEventArgs>(OnCommChannelData);
                }
            }
        }

        /// <summary>
        /// Generates a FireEvent(s) for Clients attached
        /// via delegates to the Clock objects
        /// </summary>
        /// <param name="dataRec"></param>
        protected void FireClockDataRecordEvent(ClockUCSDataRecord dataRec)
        {
            if (this.m_clockDataRecordEvent != null)
            {
                ClockDataRecordEventArgs args = new ClockDataRecordEventArgs(this, dataRec);
                m_clockDataRecordEvent(this, args);
            }
        }

        /// <summary>
        /// Generates an event for any client attached 
        /// to this clock object
        /// </summary>
        /// <param name="args"></param>
        protected void FireClockDataEvent(ClockDataEventArgs args)
        {
            if (m_clockDataEvent != null)
            {
                // Handlers run under the sync lock, so they block DoWork, status changes and
                // channel changes until they return.
                lock (this.GetSyncLockObject())
                {
                    m_clockDataEvent(this, args);
                }
            }
        }

        /// <summary>
        /// Function to move data event to the clock data event area and set
        /// the clock ID and Name
        /// </summary>
        /// <param name="src"></param>
        /// <param name="args"></param>
        protected void OnCommChannelData(object src, CommChanDataEventArgs args)
        {
            ClockDataEventArgs clkargs = new ClockDataEventArgs(args);
            clkargs.ClockName = this.ClockName;
            clkargs.ClockID = this.ClockID.ToString();
            // Requires an engine. With none set, GetClockEngine() returns null and this line
            // throws.
            clkargs.EngineID = this.GetClockEngine().EngineIDString;
            this.FireClockDataEvent(clkargs);
        }

        protected void FireUpdateEvent(ClockStatusEventType s)
        {
            // While EventsEnabled is false, no status event is raised at all.
            if (this.EventsEnabled)
            {
                ClockStatusEventArgs cs = new ClockStatusEventArgs(this);
                cs.ClockEventType = s;
                if (m_clockStatusEvent != null)
                {
                    // note we don't trace errors when sending out event exceptions on updates
                    try
                    {
                        // Exceptions from listeners are swallowed, so one failing listener does
                        // not stop the caller. Handlers after the failing one in the list are not
                        // called.
                        m_clockStatusEvent(this, cs);
                    }
                    catch (Exception) { }
                }
            }
        }

        /// <summary>
        /// The clock update is generated from the task controller 
        /// callback in this clock object - this class picks up
        /// on status updates from the task controller and reflects
        /// them in its own status before sending the event
        /// to anything attached to the ClockStatusEvent
        /// </summary>
        /// <param name="taskArgs"></param>
        protected void FireUpdateEvent(ClockTaskCtrlEventArgs taskArgs)
        {
            if (this.EventsEnabled)
            {
                ClockStatusEventArgs cs = new ClockStatusEventArgs(this);

                lock (GetSyncLockObject())
                {
                    if (taskArgs != null)
                    {
                        cs.ClockEventType = ClockStatusEventType.TASKUPDATE;
                        cs.TaskStatus = taskArgs.TaskControllerStatus;
                        cs.TaskMessage = taskArgs.TaskControllerMessage;
                        // When the controller is idle, the sequence message is cleared. Otherwise
                        // sequence fields are filled only when a sequence is active.
                        if (taskArgs.TaskControllerStatus == ClockTaskCtrlStatus.TASK_CTRL_NONE)
                        {
                            cs.SequenceMessage = "";
                        }
                        else
                        {
                            if (taskArgs.ActiveSequence != null)
                            {
                                cs.sequenceID = taskArgs.ActiveSequence.SequenceID;
                                cs.SequenceStatus = taskArgs.ActiveSequence.Status;
                                cs.SequenceMessage = taskArgs.ActiveSequence.StatusMessage;
                            }
                        }

                    }
                    else
                    {
                        cs.ClockEventType = ClockStatusEventType.STATUSUPDATE;
                    }
                }
                if (m_clockStatusEvent != null)
                {
                    try
                    {
                        m_clockStatusEvent(this, cs);
                    }
                    catch (Exception)
                    { // note we don't trace errors when sending out event exceptions on updates
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Implements Task Contoller status updates from the Controller object
        /// this status is then updated into the Statusevent for resolution
        /// with the clock GUI and AEClockMgr
        /// </summary>
        /// <param name="args"></param>
        protected virtual void OnTaskCtrlEvent(object src, ClockTaskCtrlEventArgs args)
        {
            // Maps controller states to clock status. STARTING and RUNNING set STATUS_RUNNING,
            // PAUSED sets STATUS_PAUSED, STOPPING and STOPPED set STATUS_READY. Any other state
            // sets STATUS_UNKNOWN.
            switch (args.TaskControllerStatus)
            {
                // Stopping means we are waiting for the controller to aborty - 
                case (ClockTaskCtrlStatus.TASK_CTRL_STOPPING):
                    {
                        // STATUS_READY goes through the Status setter, so writers are told each
                        // time. The sequence is over: events come back on, so the report of its
                        // end reaches the engine.
                        Status = ClockStatus.STATUS_READY;
                        this.EventsEnabled = true;
                        FireUpdateEvent(args);

                        break;
                    }

                case (ClockTaskCtrlStatus.TASK_CTRL_STOPPED):
                    {
                        if (args.ActiveSequence != null)
                        {
                            if (args.ActiveSequence.Status == ClockSequencesStatus.TASK_SEQUENCE_ERROR)
                            {
                                LastErrorMessage = args.ActiveSequence.StatusMessage;
                                // The timestamp uses DateTime.Now in the current culture's default
                                // format.
                                StatusMessage = DateTime.Now.ToString() + " :Task Failed " + args.ActiveSequence.Name;
                            }
                            else
                            {
                                // this looks at the number of data records sent/recieved and the number of message responses - if no data 
                                // records and some keep alive messages, then we have a status check, not a Setup or Task Sequence 
                                if (args.ActiveSequence.DataRecordCount == 0 && args.ActiveSequence.KeepAliveCount > 0)
                                {
                                    args.ActiveSequence.Name = "Status Check";
                                }
                                StatusMessage = DateTime.Now.ToString() + " :Completed Task " + args.ActiveSequence.Name;
                            }
                        }
                        else
                        {
                            StatusMessage = "";
                        }

                        // Status becomes READY before the event is raised, so listeners reading
                        // Status see READY.
                        Status = ClockStatus.STATUS_READY;
                        if (!this.EventsEnabled)
                        {
                            this.EventsEnabled = true;
                        }
                        FireUpdateEvent(args);

                    }
                    break;
                // Signal that we have something to do
                case (ClockTaskCtrlStatus.TASK_CTRL_STARTING):
                    {
                        // if this is IP based, shut events off when a sequence is being performed, so channel read can be dedicated to the task
                        // if it is 232 type, leave events on since there is no channel read thread to steal data
                        if (this.m_clockCommType == CommType.CT_NETWORK)
                        {
                            this.EventsEnabled = false; // turn off the CommChanData event so the channel read does not steal data
                        }
                        else
                        {
                            this.EventsEnabled = true;
                        }

                        Status = ClockStatus.STATUS_RUNNING;
                        StatusMessage = args.TaskControllerMessage;
                        // For a network clock, EventsEnabled is already false here, so this
                        // TASKUPDATE is not raised.
                        FireUpdateEvent(args);
                        return;
                    }
                // the update event is generated while dispatching a sequence
                // and the clock still uses the overide routines to handle specific dispatches
                case (ClockTaskCtrlStatus.TASK_CTRL_RUNNING):
                    {
                        Status = ClockStatus.STATUS_RUNNING;
                        StatusMessage = args.TaskControllerMessage;
                        FireUpdateEvent(args);
                        return;
                    }
                case (ClockTaskCtrlStatus.TASK_CTRL_PAUSED):
                    {
                        this.EventsEnabled = true;      // turn events back on when we are paused so we don't miss any data being sent

                        Status = ClockStatus.STATUS_PAUSED;
                        StatusMessage = "Paused";
                        FireUpdateEvent(args);
                        return;
                    }
                default:
                    {
                        // Unhandled controller states leave the clock in STATUS_UNKNOWN until the
                        // next controller event.
                        Status = ClockStatus.STATUS_UNKNOWN;
                        FireUpdateEvent(args);
                        break;
                    }
            }

        }

        /// <summary>
        /// SetClockStatus - sets the clock status and the status message
        /// 
        /// Called from clock instances managing the clock, synchronized on the object 
        /// to insure only one thread is processing
        /// </summary>
        /// <param name="s"></param>
        public void SetClockStatus(ClockStatus s, string statusMsg)
        {
            // Unlike the Status setter, this writes the field directly, so data writers are not
            // told of the change.
            lock (GetSyncLockObject())
            {
                m_clockStatus = s;
                this.m_statusMessage = statusMsg;
            }

            FireUpdateEvent(ClockStatusEventType.STATUSUPDATE);

            return;
        }

        public void SetClockStatus(ClockStatus s)
        {
            lock (GetSyncLockObject())
            {
                this.m_clockStatus = s;
            }
            this.FireUpdateEvent(ClockStatusEventType.STATUSUPDATE);
            return;
        }

        /// <summary>
        /// Returns the engine this clock is attached to
        /// </summary>
        public IAEEngine GetClockEngine()
        {
            return m_IAEEngine;
        }

        public void SetClockEngine(IAEEngine iclkengine)
        {
            if (iclkengine != null)
            {
                // A null engine is ignored and leaves the current engine and AppendEOT unchanged.
                m_IAEEngine = iclkengine;

                // set AppendEOT flag to the engine configuration value
                this.AppendEOT = this.m_IAEEngine.GetIEngineConfig.AppendEOT;
            }
        }

        /// <summary>
        /// Script file methods
        /// </summary>
        /// <param name="scriptName"></param>
        /// <returns></returns>
        /// 
        #region script file loading and processing

        public static string[] GetScriptCommandLines(AEClock clock, string scriptName)
        {
            // Returns the trimmed script lines in file order. It returns null when the stream
            // holds no lines or when any step throws. Only the exception path sets
            // LastErrorMessage.
            try
            {
                System.Collections.ArrayList lines = new System.Collections.ArrayList();
                // Requires the clock to have an engine. Without one, the call throws and ends up
                // as a null result.
                using (Stream s = clock.GetClockEngine().GetScriptStream(scriptName))
                {
                    using (StreamReader reader = new StreamReader(s))
                    {
                        string line = "";
                        while ((line = reader.ReadLine()) != null)
                        {
                            // read all the command lines and return an array
                            line = line.Trim();

                            // skip past the '-' up to the first letter following it
                            int nCommand = line.IndexOf('-');
                            // With no '-' on the line, IndexOf gives -1 and the scan starts at
                            // index 0.
                            int i = nCommand + 1;
                            while (i < line.Length && !char.IsLetter(line, i++))
                            {
                            }
                            // The scan leaves i at or below the length in every case, so blank
                            // lines and lines without a letter are kept here too. GetScriptCommand
                            // later returns false for those, and LoadScriptFile skips them.
                            if (i <= line.Length)
                            {
                                lines.Add(line);
                            }
                        }
                    }
                }

                // An empty script gives null, not an empty array.
                if (lines.Count > 0)
                {
                    string[] sa = new string[lines.Count];
                    lines.CopyTo(sa);
                    return sa;
                }
                else
                {
                    return (null);
                }

            }
            catch (Exception)
            {
                clock.LastErrorMessage = string.Format("Error loading script file {0}", scriptName);
                return null;
            }
        }

        public static bool GetScriptCommand(string cmdStr, ref char cmd, ref string cmdArgs)
        {

            try
            {
                // On null or empty input, the ref values are left as the caller passed them.
                if (string.IsNullOrEmpty(cmdStr))
                    return (false);

                cmdArgs = null;
                cmd = (char)0;

                // get the command character and arguments
                int nCommand;
                string str = cmdStr.Trim();
                // Without a '-', the first letter anywhere on the line becomes the command.
                nCommand = str.IndexOf('-');

                // find a non-whitespace letter that follows a '-' and treat the next char
                // as the command identifer
                int i;
                for (i = nCommand + 1; i < str.Length; i++)
                {
                    if (!char.IsLetter(str, i))
                        continue;
                    else
                        break;
                }

                if (i < str.Length)
                {
                    cmd = str[i];
                    // For example, "-w1000" gives cmd 'w' and args "1000". "-d file.bin" gives 'd'
                    // and " file.bin", with the leading space kept for the task's own parser.
                    cmdArgs = str.Substring(i + 1);			// rest of the line is assumed to be the args
                    return (true);
                }

                return (false);

            }
            catch (Exception)
            {
                cmdArgs = null;
                return (false);
            }
        }

        /// <summary>
        /// Common implementation for DPP/PP and later clocks share the concept of sequences of steps
        /// these steps are assumed to be executed serially for a given clock
        /// 
        /// if task fails, nothing is dispatched and the sequence exits.  You must remove and reset the task if possible
        /// for the clock Task Controller
        /// 
        /// method should be usable by derived classes that are not yet implemented in the Step/Tasks framework
        /// Default returns null
        /// </summary>
        /// <param name="cmd"></param>
        /// <param name="cmdArgs"></param>
        public virtual ClockTaskBase CreateClockTask(char cmd, string cmdArgs)
        {
            // Returns null for any command other than d, l, m, t or w (matched case-sensitively),
            // when the task's argument parse fails, or when construction throws.
            ClockTaskBase task = null;
            try
            {
                // create and dispatch a task based on the command character
                // cmdArgs are task dependent and may or may not exist
                switch (cmd)
                {
                    case ('d'):
                        {
                            ClockDownloadTaskArgs args = new ClockDownloadTaskArgs();

                            if (!args.ParseTaskArguments(cmdArgs))
                                break;

                            task = new ClockDownloadTask(args);

                            break;
                        }
                    case ('l'):
                        {
                            ClockSetDataLogTaskArgs args = new ClockSetDataLogTaskArgs();
                            if (!args.ParseTaskArguments(cmdArgs))
                                break;

                            task = new ClockSetDataLogTask(args);

                            break;
                        }
                    case ('m'): // set messages (date & time items for DPP/PP)
                        {
                            ClockMessageTaskArgs args = new ClockMessageTaskArgs();
                            if (!args.ParseTaskArguments(cmdArgs))
                                break;

                            task = new ClockMessageTask(args);

                            break;
                        }
                    case ('t'):
                        {
                            ClockSetTimeTaskArgs args = new ClockSetTimeTaskArgs();
                            if (!args.ParseTaskArguments(cmdArgs))
                                break;

                            task = new ClockSetTimeTask(args);

                            break;
                        }
                    case ('w'):
                        {
                            ClockSleepTaskArgs args = new ClockSleepTaskArgs();
                            if (!args.ParseTaskArguments(cmdArgs))
                                break;

                            task = new ClockSleepTask(args);

                            break;
                        }
                }
                return (task);
            }
            catch (Exception)
            {
                return (null);
            }
        }

        /// <summary>
        /// Returns a Downloads stream given the download name - used by the DownloadTask to obtain
        /// the download file for a commmand dispatch
        /// </summary>
        /// <param name="downloadName"></param>
        /// <returns></returns>
        public virtual Stream GetDownloadStream(string downloadName)
        {
            // Without an engine there is no stream, and the download task receives null.
            if (m_IAEEngine != null)
                return (m_IAEEngine.GetDownloadStream(downloadName));
            return (null);
        }


        #endregion


        #region Data File Management and Having work to do

        public string DataFileName
        {
            get
            {
                lock (GetSyncLockObject())
                {
                    // While a task sequence is active and a script data file is set, output goes
                    // to that file. Otherwise it goes to the main data file. The nested
                    // ScriptDataFileName lock is reentrant.
                    if (m_taskCtrl.Status == ClockTaskCtrlStatus.TASK_CTRL_NONE)
                    {
                        return m_dataFileName;
                    }
                    else
                    {
                        // Note that ScriptDataFileName is the file for the Active script data - not overall data
                        if (string.IsNullOrEmpty(ScriptDataFileName))
                        {
                            return m_dataFileName;
                        }
                        else
                        {
                            return this.ScriptDataFileName;
                        }
                    }
                }
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_dataFileName = value;
                }
            }
        }

        public string ScriptDataFileName
        {
            get
            {
                string s;
                lock (GetSyncLockObject())
                {
                    s = m_scriptDataFileName;
                }
                return s;
            }
            set
            {
                lock (GetSyncLockObject())
                {
                    m_scriptDataFileName = value;
                }
            }
        }


        public virtual bool HaveWork
        {
            get
            {

                // The order of checks matters: queued sequences count as work, a paused controller
                // counts as work, and any other active state means no work. Only an idle
                // controller falls through to checking for unread input.
                if (m_taskCtrl != null)
                {
                    if (m_taskCtrl.SequenceCount > 0)   // task list > 0, we have work
                    {
                        return (true);
                    }
                    if (m_taskCtrl.Status == ClockTaskCtrlStatus.TASK_CTRL_PAUSED)	// paused, we have work
                    {
                        return (true);
                    }
                    if (m_taskCtrl.Status != ClockTaskCtrlStatus.TASK_CTRL_NONE)	// running, NO work to do
                    {
                        return (false);
                    }
                }
                // Also reached when there is no task controller. Then pending bytes alone decide.
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm != null && iComm.BytesAvailable > 0)
                {
                    return (true);
                }
                return (false);
            }
        }

        public virtual void AppendWork(ClockTaskSequence seq)
        {
            // Queues the sequence without starting it. DoWork starts it on a later call.
            if (m_taskCtrl != null)
                m_taskCtrl.AppendSequence(seq);
        }

        public virtual void DoWork()
        {
            lock (GetSyncLockObject())
            {
                // All dispatch happens under the sync lock, so only one thread can start a
                // sequence at a time.
                if (!this.Enabled)
                {
                    return; // timer tick can happen before we are disabled
                }

                // IsRunning is also true for STATUS_ERROR, so no new work starts while the clock
                // shows an error.
                if (this.IsRunning)
                {
                    return;
                }

                // TaskControllers and Queues
                if (m_taskCtrl != null)
                {
                    // After Resume, execution continues to the pending-input check below rather
                    // than returning.
                    if (m_taskCtrl.Status == ClockTaskCtrlStatus.TASK_CTRL_PAUSED)
                    {
                        m_taskCtrl.Resume();
                    }
                    else if (m_taskCtrl.SequenceCount > 0)
                    {
                        // Only OVERWRITE mode clears the previous error before a run. In other
                        // modes the earlier message stays.
                        if (ErrorMode == ClockErrorMode.OVERWRITE)
                        {
                            ClearError();
                        }
                        m_taskCtrl.RunNextSequence();
                        return;
                    }

                    IAEClockCommChan iComm = GetClockCommChannel();
                    // Unread input with no queued sequence is wrapped in a "Data Input" sequence.
                    // Incoming data then runs through the task controller like any script.
                    if (iComm != null && iComm.BytesAvailable > 0)
                    {
                        // Create a Task Sequence for the clock so that it need not have special processing
                        ClockTaskSequence clkSeq = new ClockTaskSequence();
                        clkSeq.Name = "Data Input";
                        ClockProcessInputTask task = new ClockProcessInputTask(new ClockProcessInputTaskArgs());

                        clkSeq.Append(task);
                        if (ErrorMode == ClockErrorMode.OVERWRITE)
                        {
                            ClearError();
                        }
                        m_taskCtrl.AppendSequence(clkSeq);
                        m_taskCtrl.RunNextSequence();
                        return;
                    }
                }
            }
        }

        public virtual Boolean IsRunning
        {
            get
            {
                if (m_taskCtrl != null)
                {
                    // The controller counts as running while STARTING or RUNNING.
                    if (m_taskCtrl.Status == ClockTaskCtrlStatus.TASK_CTRL_RUNNING
                        || m_taskCtrl.Status == ClockTaskCtrlStatus.TASK_CTRL_STARTING)
                    {
                        return (true);
                    }
                }

                // The clock's own status also counts, even with an idle controller. A disabled
                // clock reads STATUS_DISABLED here and so is not running.
                if (this.Status == ClockStatus.STATUS_RUNNING || this.Status == ClockStatus.STATUS_PAUSED
                   || this.Status == ClockStatus.STATUS_ERROR)
                {
                    return true;
                }
                return (false);
            }
        }

        public virtual Boolean IsPaused
        {
            get
            {
                if (m_taskCtrl != null)
                {
                    if (m_taskCtrl.Status == ClockTaskCtrlStatus.TASK_CTRL_PAUSED)
                    {
                        return (true);
                    }
                }

                return (false);
            }
        }

        public virtual Boolean Pause()
        {
            lock (GetSyncLockObject())
            {
                if (m_taskCtrl != null)
                {
                    // Returns true only when a running controller was actually asked to pause.
                    if (m_taskCtrl.Status == ClockTaskCtrlStatus.TASK_CTRL_RUNNING)
                    {
                        m_taskCtrl.Pause();
                        return (true);
                    }
                }

                return (false);
            }
        }

        public virtual Boolean Resume()
        {
            lock (GetSyncLockObject())
            {
                if (m_taskCtrl != null)
                {
                    // Returns true only when a paused controller was actually resumed.
                    if (m_taskCtrl.Status == ClockTaskCtrlStatus.TASK_CTRL_PAUSED)
                    {
                        m_taskCtrl.Resume();
                        return (true);
                    }
                }

                return (false);
            }
        }

        public virtual void StopWork()
        {
            // Cancel is only requested here. Status follows through the STOPPING and STOPPED
            // controller events.
            if (m_taskCtrl != null)
                m_taskCtrl.Cancel();
        }
        #endregion

        #region Script commands and sequence management
        public virtual bool IsValidScriptCommand(char cmd)
        {
            char[] cmds = this.ScriptCommands;
            if (cmds != null)
            {
                int nIndex = Array.IndexOf(cmds, cmd);
                if (nIndex >= 0)
                {
                    return (true);
                }
                else
                {
                    return (false);
                }
            }
            // When a derived class defines no commands, every character is rejected.
            return false; // if none are defined return false for all characters
        }

        public virtual ClockTaskSequence LoadScriptFile(string scriptName, ref int errCnt, bool bSubmit)
        {
            try
            {
                char cmd = (char)0;     // script command character
                // errCnt is reset on every call. Loading stops at the first bad line, so it ends
                // as 0 or 1.
                errCnt = 0;
                string cmdArgs = null;

                // read the script commands from the file
                ClockTaskSequence seq = new ClockTaskSequence(ClockTaskSequeceType.SCRIPTFILE);
                seq.SourceUrl = scriptName;
                seq.Name = System.IO.Path.GetFileName(scriptName);	// just set the script file name in the GUI, not the full path
                seq.Description = "Script File Command Sequence";

                string[] cmdArr = AEClock.GetScriptCommandLines(this, scriptName);

                if (cmdArr != null)
                {
                    foreach (string line in cmdArr)
                    {
                        // Every line with a letter must hold a valid command. A line whose first
                        // letter after the dash names no task stops the whole load with an error.
                        if (AEClock.GetScriptCommand(line, ref cmd, ref cmdArgs))
                        {
                            // create a task for the Clock model
                            ClockTaskBase task = this.CreateClockTask(cmd, cmdArgs);
                            if (task != null)
                            {
                                seq.Append(task);
                            }
                            else
                            {
                                this.LastErrorMessage = string.Format("Error loading script: {0} : line {1}",
                                    System.IO.Path.GetFileName(scriptName), line);
                                errCnt++;
                                // Tasks already appended are dropped with the sequence, because a
                                // non-zero errCnt makes this method return null.
                                break;
                            }
                        }
                    }

                    // append and process input task for the clock - the last task for smooth test data download
                    // this should make the ending times for the script command lefs far less ambiguous
                    if (seq.Count > 0 && errCnt == 0)
                    {
                        // The closing input task collects data still arriving after the last
                        // command, so the end of the script is marked by quiet input and not by
                        // the last send.
                        ClockProcessInputTaskArgs args = new ClockProcessInputTaskArgs();
                        args.WaitTime = 5000;

                        ClockProcessInputTask task = new ClockProcessInputTask(args);

                        seq.Append(task);

                        // With bSubmit false, the sequence is only returned. The caller must queue
                        // it, for example through AppendWork.
                        if (bSubmit)
                        {
                            m_taskCtrl.AppendSequence(seq);
                        }
                        return (seq);
                    }
                }
                // Null covers three cases: a script with no valid commands, a failed line, and a
                // script that could not be read.
                return (null);
            }
            catch (Exception)
            {
                return (null);
            }
        }
        #endregion

        #region clock data communication 

        /// <summary>
        /// Isolated so that specific clocks can override and fake a communication channel set for downloads
        /// and other quasi-communication functions
        /// 
        /// Used for processing the ClockData Event - which issues a reference to the underlying communication
        /// channel associatd with the Clock - the Modem channel is an example of a Fake channel which takes
        /// TCP/UDP data and puts it into the event generator in the clock
        /// </summary>
        /// <returns></returns>
        public virtual IAEClockCommChan GetClockCommChannel()
        {
            lock (GetSyncLockObject())
            {
                return (this.m_IClockCommChannel);
            }
        }

        /// <summary>
        /// Releases the Communications channel and detaches the data sink from it
        /// </summary>
        /// <returns></returns>
        /// 
        public virtual IAEClockCommChan ReleaseClockCommChannel()
        {
            try
            {
                lock (GetSyncLockObject())
                {
                    // The channel is handed back without being disconnected. The caller owns it
                    // from here.
                    IAEClockCommChan iComm = m_IClockCommChannel;
                    if (m_IClockCommChannel != null)
                    {
                        this.UpdateCommChannelDataSink(false);
                        // The data sink is detached before the field is cleared, because
                        // UpdateCommChannelDataSink does nothing once the field is null.
                        m_IClockCommChannel = null;
                    }
                    return (iComm);
                }
            }
            catch (Exception)
            {
                return (null);
            }
        }

        public virtual Boolean SetClockCommChannel(IAEClockCommChan iComm)
        {
            lock (GetSyncLockObject())
            {
                // Setting the same channel again is a no-op and does not disconnect it.
                if (iComm != null && iComm == m_IClockCommChannel)
                {
                    return (true); // nothing to do here, already set
                }

                // The channel is never swapped while the clock is running. The call returns false
                // and the current channel stays.
                if (!this.IsRunning)
                {
                    this.UpdateCommChannelDataSink(false);	// remove the data sink if it is attached

                    // The comm type follows the channel. STARTING handling checks it for
                    // CT_NETWORK to decide whether events are turned off during a sequence.
                    m_clockCommType = CommType.CT_INVALID;		// reset comm type ID for this Clock when we change its comm channel

                    if (m_IClockCommChannel != null)
                    {
                        if (m_IClockCommChannel.IsConnected)
                        {
                            m_IClockCommChannel.Disconnect();
                        }
                        this.m_IClockCommChannel = null;
                    }
                    this.m_IClockCommChannel = iComm;

                    // now attach the callback as well
                    if (this.m_IClockCommChannel != null)
                    {
                        m_clockCommType = m_IClockCommChannel.GetCommChanParms().CommType;	// find type of comm channel attached to clock
                        // The sink is attached to the new channel only if someone is listening on
                        // ClockDataEvent.
                        if (this.m_clockDataEvent != null)
                        {
                            lock (m_clockDataEvent)
                            {
                                if (m_clockDataEvent.GetInvocationList().Length > 0)
                                    UpdateCommChannelDataSink(true);
                            }
                        }
                    }
                    else
                    {
                        // Clearing the channel sets NOT_OPERATIONAL through the Status setter,
                        // which notifies the data writers.
                        this.Status = ClockStatus.NOT_OPERATIONAL;
                    }
                    return (true);
                }
                return (false);
            }
        }
        #endregion clock data communications

        #region I/O Clock member access functions

        /// <summary>
        /// Given the clock object - build a clock details instance - GetEngineStatus call on a Clockmanager engine command
        /// This is how the engine gets the clock details from the object for display and data file operations
        /// </summary>
        /// <returns></returns>
        public virtual ClockDetails GetClockDetails()
        {
            // Builds a snapshot for display and data files. Any exception returns null instead of
            // a partial snapshot.
            try
            {
                IAEEngine iEngine = null;
                IAEClockCommChan iComm = null;

                ClockDetails cd = new ClockDetails();

                cd.ClockID = ClockID.ToString();
                cd.Name = ClockName;
                cd.SerialNumber = SerialNumber;
                cd.OSVersion = OSVersion;
                cd.AuxDevice = AuxDevice;

                cd.ProductID = ClockProductID;
                cd.ClockModel = ClockModel;
                cd.TerminalAddress = TerminalAddress;
                cd.TerminalCtrlAddrress = TerminalCtrlAddress;
                cd.TerminalAppID = TerminalAppID;

                cd.ConnectMode = ConnectMode;
                cd.Comments = Comments;
                cd.Location = Location;

                // time zone & NTP params
                cd.TimeZone = this.TimeZone;
                cd.NTPEnabled = this.NTPEnabled;

                // clock state
                cd.MAC = MAC;
                cd.GroupName = GroupName;
                // Reads through the Status property, so a disabled clock shows STATUS_DISABLED.
                cd.ClockStatus = Status;
                cd.ClockMessage = StatusMessage;
                cd.ClockErrorMessage = LastErrorMessage;

                if ((iEngine = GetClockEngine()) != null)
                {
                    cd.EngineName = iEngine.EngineName;
                }
                if ((iComm = GetClockCommChannel()) != null)
                {
                    cd.ConnectionInfo = iComm.ToString();
                }
                return (cd);
            }
            catch (Exception)
            {
                return (null);
            }
        }

        /// <summary>
        /// Set the details for the clock from the GUI
        /// </summary>
        /// <param name="details"></param>
        /// <param name="bFireUpdate">fire a status update where applicable</param>
        /// <returns></returns>
        public virtual bool SetClockDetails(ClockDetails details, bool bFireUpdate)
        {

            try
            {
                // Read Only Parameters
                if (!string.IsNullOrEmpty(details.ClockID))
                {
                    // A malformed ClockID string makes the Guid constructor throw before any other
                    // field is set. The call then returns false with the clock unchanged.
                    ClockID = new Guid(details.ClockID);
                }
                // Product ID, model, OS version and aux device are not taken from details. Those
                // come from the clock.
                ClockName = details.Name;
                SerialNumber = details.SerialNumber;

                // Editable Parameters
                TerminalAddress = details.TerminalAddress;
                TerminalCtrlAddress = details.TerminalCtrlAddrress;
                TerminalAppID = details.TerminalAppID;

                ConnectMode = details.ConnectMode;
                Comments = details.Comments;
                Location = details.Location; ;
                GroupName = details.GroupName;

                TimeZone = details.TimeZone;
                NTPEnabled = details.NTPEnabled;

                MAC = details.MAC;

                CommChannelName = details.CommInterface;

                // Fire a Status update to the Clock Engine
                if (bFireUpdate)
                {
                    FireUpdateEvent(ClockStatusEventType.INFORMATION);
                }

                return (true);
            }
            catch (Exception)
            {
                return (false);
            }
        }


        #endregion

        /// <summary>
        /// Used by derived classes in their SendData implementations
        /// By providing a standard implementation we can alter the data
        /// in this one location (say by adding CR-LF to a command string when
        /// sending it to the clock - or by adding a timestamp to data inc, and incomplete (error
        /// records - MT & MK records, etc).  Mostly these comments pertain to HP since it
        /// does not prefix the data with the clock ID cmd - as some of the Symmetricom format types
        /// do.
        /// 
        /// The dataPreceedsClockID is a parameter to help with that not being the case
        /// </summary>
        /// <param name="dataRec"></param>
        /// <returns></returns>
        protected virtual string FormatDataRecordOutput(ClockUCSDataRecord dr)
        {
            try
            {
                String fileStr = null;
                Boolean bHandled;
                string tmpStr;
                // Requires an engine. Without one, this throws and the method returns null with
                // the generic format error.
                IAEEngineConfig cfg = GetClockEngine().GetIEngineConfig;

                StringBuilder sb = new StringBuilder();

                if (cfg != null)
                {
                    if (!string.IsNullOrEmpty(cfg.DataFormatString))
                    {
                        // format the line with the format characters
                        // first break up the format spec into format strings
                        // The format is split on '%' and empty pieces are dropped, so the '%'
                        // characters never reach the output. For example, "%T %I,%{ab}" splits
                        // into "T ", "I," and "{ab}".
                        string[] strArr = cfg.DataFormatString.Split(new char[] { '%' }, StringSplitOptions.RemoveEmptyEntries);

                        for (int j = 0; j < strArr.Length; j++)
                        {
                            bHandled = false;		// are we going to add proper writer output items?
                            try
                            {
                                // need to find a date format string component
                                // look for "T" in first character of the string
                                // following it will be the .net format strings for the
                                // local machine time...
                                if (strArr[j][0] == 'T')
                                {
                                    // add time items back into the output string
                                    if (strArr[j].Length > 1)
                                        tmpStr = strArr[j].Substring(1);	// go past the T
                                    else
                                        tmpStr = "";	// nothing after the T in the string

                                    // add the time item on the format string
                                    sb.Append(DateTime.Now.ToString(cfg.DataTimeFormat));
                                    sb.Append(tmpStr);
                                    bHandled = true;
                                }
                            }
                            catch (Exception ex) // handle specific exception as it occurs...
                            {
                                LastErrorMessage = "Error occurred attempting to prefix Date & Time to data";
                                Console.WriteLine(LastErrorMessage);
                                throw ex;
                            }

                            try
                            {
                                // 'I' inserts ClockName, followed by whatever text comes after the
                                // letter.
                                if (strArr[j][0] == 'I')
                                {
                                    // add the clock name back into the output string
                                    if (strArr[j].Length > 1)
                                        tmpStr = strArr[j].Substring(1);	// go past the I
                                    else
                                        tmpStr = "";	// nothing after the I in the string
                                    sb.Append(ClockName);
                                    sb.Append(tmpStr);
                                    bHandled = true;
                                }
                            }
                            catch (Exception ex)
                            {
                                LastErrorMessage = "Error occurred attempting to prefix clock ID data";
                                Console.WriteLine(LastErrorMessage);
                                throw ex;
                            }

                            try
                            {
                                // A piece like "{ab}," has '}' at index 3. Substring(1, 3) gives
                                // "ab}", so the binding is "{0:ab}" and "," follows the record's
                                // formatted value. A piece with no '}' is appended as plain text.
                                if (strArr[j][0] == '{')
                                {
                                    int len = strArr[j].Length;
                                    int idx = strArr[j].IndexOf('}');
                                    if (idx > 0)
                                    {
                                        // create the binding expression
                                        string binding = @"{0:" + strArr[j].Substring(1, idx);

                                        // add the record items back into the output string
                                        if (len > (idx + 1))
                                            tmpStr = strArr[j].Substring(idx + 1, len - (idx + 1));	// go past the }
                                        else
                                            tmpStr = "";	// nothing after the } in the string
                                        // The record formatter interprets the text inside the
                                        // braces.
                                        sb.Append(string.Format(new ClockUCSDataRecord.ClockUCSDataRecordFormatter(), binding, dr));
                                        sb.Append(tmpStr);
                                        bHandled = true;
                                    }
                                }
                            }

                            catch (Exception ex)
                            {
                                LastErrorMessage = "Error occurred attempting to prefix clock ID data";
                                Console.WriteLine(LastErrorMessage);
                                throw ex;
                            }

                            // append nonhandled formats as is
                            if (!bHandled)
                            {
                                // Pieces that match no field, for example "x" from "%x", are
                                // copied without their '%'.
                                sb.Append(strArr[j]);
                            }

                        }
                    }
                    // The line terminator is always added when a config exists, so an empty format
                    // string gives just "\r\n".
                    sb.Append("\r\n");
                    fileStr = sb.ToString();
                }
                else
                {
                    // Without an engine config, the record's own ToString is used.
                    fileStr = dr.ToString() + "\r\n";
                }

                return (fileStr);
            }
            catch (Exception)
            {
                // Errors rethrown from the field handlers also land here, and this message
                // replaces the one they set.
                LastErrorMessage = "Error occurred attempting to format clock data";
                return (null);
            }
        }


        public virtual bool Disconnect()
        {
            IAEClockCommChan comm = GetClockCommChannel();
            // Status drops to NOT_OPERATIONAL before the disconnect is tried, whatever its result.
            // SetClockStatus does not notify writers. With no channel the call returns true.
            SetClockStatus(ClockStatus.NOT_OPERATIONAL);
            if (comm != null)
            {
                return (comm.Disconnect());
            }

            return (true);
        }

        public virtual int SendDataRecord(ClockUCSDataRecord dataRec, WaitHandle hCancel)
        {
            try
            {
                int ret;

                IAEClockCommChan iComm = GetClockCommChannel();
                // Without a channel, or on an exception, the result is ERROR_SEND_DATA. Otherwise
                // it is whatever the record's Write returns.
                ret = AEClock.ERROR_SEND_DATA;
                if (iComm == null)
                {
                    this.LastErrorMessage = "Function SendDataRecord: Clock Communication channel not set";
                    return (ret);
                }

                ret = dataRec.Write(iComm, hCancel);

                return (ret);

            }
            catch (Exception)
            {
                return (AEClock.ERROR_SEND_DATA);
            }
        }

        public ClockUCSDataRecord GetNextDataRecord(WaitHandle hCancel, bool bWait)
        {
            int nReadBytes;
            IAEClockCommChan iComm = GetClockCommChannel();
            if (iComm == null)
                return null;

            // A missing or closed channel returns null at once, without reading.
            if (!iComm.IsConnected)
                return null;

            ClockUCSDataRecord dataRec = this.CreateDataRecord();

            nReadBytes = dataRec.Read(iComm, hCancel, bWait);
            // A record counts only when Read returns more than zero bytes. Only then are
            // LastDataReceived and the record event updated, on the calling thread.
            if (nReadBytes > 0)
            {
                this.LastDataReceived = DateTime.Now;

                FireClockDataRecordEvent(dataRec);
                return (dataRec);
            }
            return null;

        }

        public ClockUCSDataRecord GetClockReply(WaitHandle hCancel, int timeout)
        {
            try
            {
                ClockUCSDataRecord dataRecord;
                bool bDone;
                DateTime deadline, currtime;
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm == null)
                {
                    this.LastErrorMessage = "Function GetClockReply: Clock Communication channel not set";
                    return (null);
                }

                deadline = DateTime.Now;
                // With a positive timeout, the deadline is now plus timeout milliseconds. For
                // example, 3000 gives a deadline three seconds out.
                if (timeout > 0)
                {
                    deadline = DateTime.Now.AddMilliseconds((double)timeout);
                }

                bDone = false;
                dataRecord = null;
                while (!bDone)
                {
                    // see if parent thread wants us cancelled
                    if (hCancel != null)
                        bDone = hCancel.WaitOne(0);

                    // read next data record
                    if (!bDone)
                    {
                        // Each pass makes one blocking read. Cancellation is checked only between
                        // reads, so a read in progress is bounded by the record's own wait.
                        dataRecord = GetNextDataRecord(hCancel, true);
                        bDone = true;
                    }
                    // With a timeout of zero or less, the loop ends after a single read and
                    // returns its result, null included. With a positive timeout, reads repeat
                    // until a record arrives, the deadline passes or the cancel handle is set. The
                    // deadline is checked after each read, so the total time can run one read past
                    // it.
                    if (timeout > 0)
                    {
                        currtime = DateTime.Now;
                        if ((dataRecord == null) && (deadline.CompareTo(currtime) > 0))
                        {
                            bDone = false; // need this only when the timeout is > 0, otherwise we wait until we get a reply or get cancelled
                        }
                    }
                }
                return (dataRecord);
            }
            catch (Exception)
            {
                return null;
            }
        }

        #region Clock attach, detach, and poll functions

        public virtual int SendPollData(int appID, int termID, int ctrlID, int nAttempts, WaitHandle hCancel)
        {
            // The base clock has no poll command and always reports a send error. Derived clocks
            // override this.
            return (AEClock.ERROR_SEND_DATA);
        }

        public virtual int SendPollData(WaitHandle hCancel)
        {
            // The short form uses the clock's own terminal addresses and three attempts.
            return (SendPollData(TerminalAppID, TerminalAddress, TerminalCtrlAddress, 3, hCancel));
        }

        public virtual int SendClockData(string str, WaitHandle hCancel)
        {
            return (SendClockData(str, hCancel, TerminalAppID, TerminalAddress, TerminalCtrlAddress));
        }

        public virtual int SendNoReplyData(string str, WaitHandle hCancel)
        {
            return (SendNoReplyData(str, hCancel, TerminalAppID, TerminalAddress, TerminalCtrlAddress));
        }

        /// <summary>
        /// The Send/Receive Command for a clock is implemented in the clock itself as this
        /// informations is clock specific for the commands and responses
        /// </summary>
        /// <param name="cmd"></param>
        /// <param name="respPattern"></param>
        /// <param name="hCancel"></param>
        /// <param name="writer"></param>
        /// <param name="dataFileName"></param>
        /// <param name="bDataSent"></param>
        /// <returns></returns>
        public virtual ClockUCSDataRecord SendRcvClockCommand(string cmd, string respPattern, WaitHandle hCancel,
       int maxResponseWait, WriteClockDataDelegate writer, string dataFileName, ref bool bDataSent)
        {
            return (null);
        }

        #endregion // I/O operator overloads for clock data

    }


}
