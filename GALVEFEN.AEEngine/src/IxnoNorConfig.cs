/*
 * Holds one engine's configuration: its working directories under the application folder, script
 * retry and EOT options, data formats, and logging, timeout and connection settings. Values are
 * layered in a fixed order. SetDefaults runs from each constructor and again before data-contract
 * deserialization. ReadSettings then overlays values from the engine's registry key and writes
 * current values back for missing path, description, type and enable entries, and WriteSettings
 * stores them again. Tracked setters raise IsModified, which forces IsReady to false until
 * ReadSettings clears it; Initialize creates the directories and records readiness.
 */
using System;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using GALVEFEN.AEComm;
using GALVEFEN.AEClocks;
using Microsoft.Win32;
using GALVEFEN.AEUtil;
using System.IO;
using System.IO.Ports;

namespace GALVEFEN.AEEngine
{
    /// <summary>
    /// The KnownType attributes let the data-contract serializer accept either subclass wherever
    /// this type is declared.
    /// </summary>
    [DataContract]
    [KnownType(typeof(IxnoNorEnetConfig))]
    [KnownType(typeof(IxnoNorSerialConfig))]
    public class IxnoNorConfig : IAEEngineConfig
    {
        ///////////////////////////////
        // default event directory paths

        private const string DfltScriptDirName = "Scripts";
        /// <summary>
        /// Each Dflt name is a folder created under the application folder and EngineName, and the
        /// matching RegName is the registry value under the engine key that overrides that path.
        /// </summary>
        private const string ScriptDirRegName = "ScriptDir";

        private const string DfltDownloadDirName = "Downloads";
        private const string DownloadDirRegName = "DownloadDir";

        private const string DfltEventDirName = "Events";
        private const string EventDirRegName = "EventDir";

        //////////////////////////
        // engine registry entries
        //
        private const string EngineTypeRegName = "EngineType";
        private const string EngineDescRegName = "EngineDesc";
        private const string EngineEnableRegName = "Enable";
        private const string EOTAppendRegName = "AppendEOT2Data";
        private const string EOTStripRegName = "StripEOT";
        private const string ScriptMaxRetryRegName = "ScriptMaxRetry";
        private const string ScriptRetryIntervalRegName = "ScriptRetryInterval";
        private const string DataRemoveHeaderName = "DataRemoveHeader";
        private const string DataFormatStringName = "DataFormatString";
        private const string DataTimeFormatName = "DataTimeFormat";

        // these should be edited as private data members
        // so they are serialized autmatically.
        //
        protected string m_engineName;
        /// <summary>
        /// SetDefaults leaves these three paths untouched while EngineName is null, so they stay
        /// null until CreateDirectories or ReadSettings fills them.
        /// </summary>
        protected string m_scriptPath;
        protected string m_downloadPath;
        protected string m_eventPath;

        protected EngineConfigType m_engineConfigType;
        protected string m_engineConfigTypeName;
        protected string m_engineDesc;
        protected bool m_engineEnabled;
        /// <summary>
        /// Kept as int 0 or 1 so they can be read and written as registry DWORDs; the AppendEOT and
        /// StripEOT properties expose them as bools.
        /// </summary>
        protected int m_appendEOT;
        protected int m_stripEOT;
        protected int m_scriptMaxRetry;
        protected int m_scriptRetryInterval;
        protected string m_dataTimeFormat;
        protected string m_dataFormatString;

        // none of this is saved
        //
        protected string initURL;
        /// <summary>
        /// Several of these fields are still serialized through DataMember properties:
        /// ClockErrorResetMode, EngineLogLevel, TimeServer, AllowedConnections, MaxTerminals and
        /// OfflineTimeout. The two default timeouts are not.
        /// </summary>
        protected int m_defaultReadTimeout;
        protected int m_defaultWriteTimeout;
        protected ClockErrorMode m_clockErrorMode;
        // logging characteristics
        protected bool m_bEnableLogging;
        protected int m_maxTerminals;
        protected int m_clockOfflineTimeout;

        protected AELogLevel m_logLevel;
        protected bool m_bTimeServer;
        protected EngineAllowedConnections m_allowedConnections;

        /// indicates an ready state.  
        /// false means there is no data can be used to start the communications
        /// 
        protected bool m_bReady;
        protected bool m_bIsModified;
        /// <summary>
        /// Default constructor.
        /// youy must derive a datacontract object from this class an add yor own default serialization
        /// and deserialization objects if you decide to use custom attributes for serialization.
        /// </summary>
        public IxnoNorConfig()
        {
            // set all default properties here
            SetDefaults();
        }

        /// <summary>
        /// Constructor based on the configuration name.  
        /// </summary>
        /// <param name="name"></param>
        public IxnoNorConfig(string name)
        {
            // set all default properties here
            EngineName = name;
            // EngineName is assigned first because SetDefaults builds the directory paths from it.
            // SetDefaults then also clears the modified flag that the EngineName setter just
            // raised.
            SetDefaults();
        }

        /// <summary>
        /// Resets fields directly rather than through setters, so no change is tracked. It never
        /// assigns EngineName, which lets an override set the name before calling this. Being
        /// virtual, it runs an override from the base constructor before the derived constructor
        /// body.
        /// </summary>
        protected virtual void SetDefaults()
        {
            try
            {
                m_bReady = false;
                // Without a name the three paths are skipped here, because Path.Combine throws on
                // a null argument.
                if (EngineName != null)
                {
                    // scripts directory (auto created)
                    string appdir = Path.Combine(IxnoNor.ATSAEAppDir, EngineName);
                    m_scriptPath = Path.Combine(appdir, DfltScriptDirName);
                    // download directory (auto created) - place auto downloaded files here
                    m_downloadPath = Path.Combine(appdir, DfltDownloadDirName);
                    // event directory (auto created) - place all event script files here.
                    m_eventPath = Path.Combine(appdir, DfltEventDirName);
                }
                m_engineEnabled = true;
                m_engineDesc = "";
                m_engineConfigType = EngineConfigType.Unknown;
                // Two-digit day, month and year, an underscore, then 24-hour hours, minutes and
                // seconds.
                m_dataTimeFormat = "ddMMyy_HH:mm:ss";
                m_dataFormatString = "%{D}"; // all data, one line, records seperated by EOL
                m_appendEOT = 0;
                m_stripEOT = 0;
                m_scriptMaxRetry = 0;
                m_scriptRetryInterval = 0;
                m_defaultReadTimeout = 15000;
                m_defaultWriteTimeout = 15000;
                m_clockErrorMode = ClockErrorMode.ReSend;
                m_maxTerminals = 100;
                // Cleared here so a freshly built or deserialized object starts unmodified.
                m_bIsModified = false;
                // defaults for GALVEFEN-XXX communications
                m_clockOfflineTimeout = 60; // 1 minute timeout reporting clock offline history event
                m_logLevel = AELogLevel.Info;
                m_bTimeServer = false;
                m_allowedConnections = EngineAllowedConnections.Any;
            }
            catch (Exception)
            {
                // If any step above throws, the remaining defaults are skipped and the object
                // reports not ready.
                m_bReady = false;
            }
        }

        /// <summary>
        /// The data-contract serializer does not run constructors, so this callback gives
        /// non-serialized fields their defaults before serialized members are written. EngineName
        /// is still unset at that point, so the base paths come only from the serialized data.
        /// </summary>
        [OnDeserializing()]
        private void SetValuesOnDeserializing(StreamingContext context)
        {
            SetDefaults();
        }

        /// <summary>
        /// Readiness is exactly the result of the virtual CreateDirectories. IsReady can still
        /// report false afterwards when CreateDirectories had to fill an empty path and raised
        /// IsModified.
        /// </summary>
        public virtual bool Initialize()
        {
            try
            {
                m_bReady = CreateDirectories();
                return m_bReady;
            }
            catch (Exception)
            {
                m_bReady = false;
                return m_bReady;
            }
        }

        /// <summary>
        /// Creates, in order, the script folder, its Problem subfolder, the download folder and the
        /// event folder. An empty path is first replaced by its default under
        /// &lt;appdir&gt;\EngineName and IsModified is raised. A null EngineName makes the first
        /// Path.Combine throw, which returns false.
        /// </summary>
        protected virtual bool CreateDirectories()
        {
            try
            {
                string appdir = System.IO.Path.Combine(IxnoNor.ATSAEAppDir, EngineName);
                if (string.IsNullOrEmpty(ScriptPath))
                {
                    ScriptPath = Path.Combine(appdir, DfltScriptDirName);
                    IsModified = true;
                }
                if (!Directory.Exists(this.ScriptPath)) Directory.CreateDirectory(ScriptPath);
                // ProblemPath is derived from ScriptPath, so it is checked only after ScriptPath
                // has been filled.
                if (!Directory.Exists(this.ProblemPath)) Directory.CreateDirectory(this.ProblemPath);
                if (string.IsNullOrEmpty(DownloadPath))
                {
                    DownloadPath = Path.Combine(appdir, DfltDownloadDirName);
                    IsModified = true;
                }
                if (!Directory.Exists(this.DownloadPath)) Directory.CreateDirectory(this.DownloadPath);
                if (string.IsNullOrEmpty(EventPath))
                {
                    EventPath = Path.Combine(appdir, DfltEventDirName);
                    IsModified = true;
                }
                if (!Directory.Exists(EventPath)) Directory.CreateDirectory(EventPath);
                return true;
            }
            catch (Exception)
            {
                m_bReady = false;
                return false;
            }
        }
        /// <summary>
        /// Same folder the default paths are built in: for EngineName "Serial" it is
        /// &lt;appdir&gt;\Serial.
        /// </summary>
        public string EnginePath { get { return Path.Combine(IxnoNor.ATSAEAppDir, EngineName); } }
        public string EngineDBFile
        {
            get
            {
                // For EngineName "Serial" this is <appdir>\Serial\Serial.db3.
                return Path.Combine(EnginePath, EngineName) + ".db3";
            }
        }

        public string ApplicationDBFile
        {
            get
            {
                // Shared by all engines: <appdir>\IxnoNor.db3.
                return Path.Combine(IxnoNor.ATSAEAppDir, "IxnoNor") + ".db3";
            }
        }

        [DataMember]
        public string ScriptPath
        {
            get { return m_scriptPath; }
            set
            {
                m_scriptPath = value;
                // the path doesn't exist, it will be created.
                IsModified = true;
            }
        }

        public string ScriptLibraryPath
        {
            get
            {
                // Returns null instead of throwing while no script path is set.
                if (string.IsNullOrEmpty(ScriptPath)) return null;
                return Path.Combine(ScriptPath, "Library");
            }
        }

        public string ProblemPath
        {
            // Has no null guard: while ScriptPath is null, Path.Combine throws
            // ArgumentNullException.
            get { return Path.Combine(ScriptPath, "Problem"); }
        }
        [DataMember]
        public string DownloadPath
        {
            get { return m_downloadPath; }
            set
            {
                m_downloadPath = value;
                // the path doesn't exist it will be created.
                IsModified = true;
            }
        }
        [DataMember]
        public string EventPath
        {
            get { return m_eventPath; }
            set
            {
                m_eventPath = value;
                IsModified = true;
            }
        }
        [DataMember]
        public int OfflineTimeout
        {
            get { return m_clockOfflineTimeout; }
            set
            {
                // Only values from 60 to 43200 inclusive are kept; anything else, such as 30, is
                // silently ignored. The modified flag is not raised either way.
                if (value >= 60 && value <= 43200)
                    m_clockOfflineTimeout = value;
            }
        }
        [DataMember]
        public string EngineDescription
        {
            get { return m_engineDesc; }
            set
            {
                m_engineDesc = value;
                this.IsModified = true;
            }
        }
        [DataMember]
        public string EngineName
        {
            get { return m_engineName; }
            set
            {
                m_engineName = value;
                IsModified = true;
            }
        }

        /// <summary>
        /// Not a data member, so the engine type is persisted only through the registry, where
        /// ReadSettings parses it by enum name.
        /// </summary>
        public EngineConfigType EngineConfigType
        {
            get { return this.m_engineConfigType; }
            set
            {
                m_engineConfigType = value;
                this.IsModified = true;
            }
        }
        [DataMember]
        public bool EngineEnabled
        {
            get { return m_engineEnabled; }
            set
            {
                m_engineEnabled = value;
                IsModified = true;
            }
        }

        [DataMember]
        public AELogLevel EngineLogLevel
        {
            get { return m_logLevel; }
            set
            {
                m_logLevel = value;
                IsModified = true;
            }
        }
        [DataMember]
        public ClockErrorMode ClockErrorResetMode
        {
            get { return m_clockErrorMode; }
            set
            {
                m_clockErrorMode = value;
                IsModified = true;
            }
        }
        [DataMember]
        public string DataTimeFormat
        {
            get { return m_dataTimeFormat; }
            set
            {
                m_dataTimeFormat = value;
                IsModified = true;
            }
        }

        /// <summary>
        /// This property and AllowedConnections change their fields without raising IsModified.
        /// </summary>
        [DataMember]
        public bool TimeServer
        {
            get { return m_bTimeServer; }
            set { m_bTimeServer = value; }
        }

        [DataMember]
        public EngineAllowedConnections AllowedConnections
        {
            get { return m_allowedConnections; }
            set { m_allowedConnections = value; }
        }
        /// <summary>
        /// Registry.GetValue and SetValue take a full key name that starts with the root, so the
        /// root, the product key and EngineName are joined with backslashes.
        /// </summary>
        protected string EngineRegistryPath
        {
            get
            {
                return IxnoNor.ATSAERegRoot + "\\" + IxnoNor.ATSAERegKey + "\\" + EngineName;
            }
        }
        /// <summary>
        /// Opens the same engine key relative to HKEY_LOCAL_MACHINE using only the product key and
        /// EngineName. OpenSubKey returns null when the key is absent, and bwrite requests write
        /// access. The caller owns the returned key.
        /// </summary>
        protected RegistryKey EngineRegistryKey(bool bwrite = false)
        {
            RegistryKey lm = Registry.LocalMachine;
            return lm.OpenSubKey(IxnoNor.ATSAERegKey + "\\" + EngineName, bwrite);
        }



        [DataMember]
        public string DataFormatString
        {
            get { return m_dataFormatString; }
            set
            {
                m_dataFormatString = value;
                IsModified = true;
            }
        }

        [XmlIgnore]
        [IgnoreDataMember]
        public bool IsReady
        {
            get
            {
                // Any tracked change after Initialize makes this false; it becomes true again only
                // once ReadSettings clears the flag, because m_bReady itself is not recomputed.
                if (IsModified) return false;
                return m_bReady;
            }
        }

        [IgnoreDataMember]
        [XmlIgnore]
        public bool IsModified { get { return m_bIsModified; } set { m_bIsModified = value; } }

        public bool AppendEOT
        {
            // Any non-zero value counts as true, so a registry DWORD of 5 reads as enabled.
            get { return m_appendEOT != 0; }
            set
            {
                if (value) m_appendEOT = 1;
                else m_appendEOT = 0;
                IsModified = true;
            }
        }
        public bool StripEOT
        {
            get { return m_stripEOT != 0; }
            set
            {
                if (value) m_stripEOT = 1;
                else m_stripEOT = 0;
                IsModified = true;
            }
        }

        [DataMember]
        public int ScriptMaxRetry
        {
            get { return m_scriptMaxRetry; }
            set
            {
                if (value >= 0)
                {
                    m_scriptMaxRetry = value;
                    IsModified = true;
                }
            }
        }
        [DataMember]
        public int ScriptRetryInterval
        {
            get { return m_scriptRetryInterval; }
            set
            {
                if (value >= 0)
                {
                    m_scriptRetryInterval = value;
                    IsModified = true;
                }
            }
        }
        [DataMember]
        public int MaxTerminals
        {
            get { return m_maxTerminals; }
            // Values of zero or less are ignored, and no change is tracked.
            set { if (value > 0) m_maxTerminals = value; }
        }
        public int DefaultReadTimeout
        {
            get { return m_defaultReadTimeout; }
            set
            {
                // Negative values are ignored; zero is accepted.
                if (value >= 0)
                {
                    m_defaultReadTimeout = value;
                    IsModified = true;
                }
            }
        }
        public int DefaultWriteTimeout
        {
            get { return m_defaultWriteTimeout; }
            set
            {
                if (value >= 0)
                {
                    m_defaultWriteTimeout = value;
                    IsModified = true;
                }
            }
        }


        /// <summary>
        /// Overlays registry values on the current settings and returns 1, or -1 on any exception.
        /// For strings, a missing or empty value makes the current default get written back. For
        /// numbers, a missing value keeps the current field. IsModified is cleared at the end, but
        /// m_bReady is left as it was.
        /// </summary>
        public virtual int ReadSettings()
        {
            try
            {
                string regstr;
                String ERegPath = EngineRegistryPath;

                // GetValue returns null when the engine key does not exist, so this SetValue
                // creates the key before the reads below.
                regstr = (string)Registry.GetValue(ERegPath, "", "");
                if (string.IsNullOrEmpty(regstr))
                {
                    Registry.SetValue(ERegPath, "", "");
                }
                // Setting the property raises IsModified, which is cleared at the end.
                regstr = (string)Registry.GetValue(ERegPath, ScriptDirRegName, "");
                if (!string.IsNullOrEmpty(regstr))
                {
                    // Trailing backslashes and spaces are trimmed, so "D:\Work\Scripts\ " becomes
                    // "D:\Work\Scripts".
                    ScriptPath = regstr.TrimEnd(new char[] { '\\', ' ' });
                }
                else
                    Registry.SetValue(ERegPath, ScriptDirRegName, ScriptPath, RegistryValueKind.String);

                regstr = (string)Registry.GetValue(ERegPath, DownloadDirRegName, "");
                if (!string.IsNullOrEmpty(regstr))
                {
                    DownloadPath = regstr.TrimEnd(new char[] { '\\', ' ' });
                }
                else
                    Registry.SetValue(ERegPath, DownloadDirRegName, DownloadPath, RegistryValueKind.String);
                regstr = (string)Registry.GetValue(ERegPath, EventDirRegName, "");
                if (!string.IsNullOrEmpty(regstr))
                {
                    EventPath = regstr.TrimEnd(new char[] { '\\', ' ' });
                }
                else
                    Registry.SetValue(ERegPath, EventDirRegName, EventPath, RegistryValueKind.String);

                regstr = (string)Registry.GetValue(ERegPath, EngineDescRegName, "");
                if (!string.IsNullOrEmpty(regstr))
                {
                    EngineDescription = regstr;
                }
                else
                    Registry.SetValue(ERegPath, EngineDescRegName, EngineDescription, RegistryValueKind.String);
                regstr = (string)Registry.GetValue(ERegPath, EngineTypeRegName, "");
                if (!string.IsNullOrEmpty(regstr))
                {
                    // Enum.Parse throws for a name that is not an EngineConfigType member; the
                    // catch below then disables the engine.
                    this.EngineConfigType = (EngineConfigType)Enum.Parse(typeof(EngineConfigType), regstr);
                }
                else
                    Registry.SetValue(ERegPath, EngineTypeRegName, EngineConfigType.ToString(), RegistryValueKind.String);

                // A missing value keeps the current format. A stored empty string is taken as is,
                // unlike DataTimeFormat below.
                regstr = (string)Registry.GetValue(ERegPath, DataFormatStringName, m_dataFormatString);
                m_dataFormatString = regstr; // no validation yet

                // The cast throws when the value is stored as anything other than a 32-bit DWORD,
                // for example as a string.
                Int32 ival = (Int32)Registry.GetValue(ERegPath, EOTAppendRegName, m_appendEOT);
                m_appendEOT = ival;
                ival = (Int32)Registry.GetValue(ERegPath, EOTStripRegName, m_stripEOT);
                m_stripEOT = ival;
                ival = (Int32)Registry.GetValue(ERegPath, ScriptMaxRetryRegName, m_scriptMaxRetry);
                m_scriptMaxRetry = ival;
                ival = (Int32)Registry.GetValue(ERegPath, ScriptRetryIntervalRegName, m_scriptRetryInterval);
                m_scriptRetryInterval = ival;

                // An empty stored time format is ignored, so the default stays.
                regstr = (string)Registry.GetValue(ERegPath, DataTimeFormatName, m_dataTimeFormat);
                if (!string.IsNullOrEmpty(regstr))
                {
                    m_dataTimeFormat = regstr;
                }
                // -1 marks a missing value: the engine is then enabled and the flag is written
                // back. 0 disables the engine, and any other number, such as 2, enables it.
                Int32 nEnable = (Int32)Registry.GetValue(ERegPath, EngineEnableRegName, -1);
                if (nEnable == -1)
                {
                    EngineEnabled = true;
                    Registry.SetValue(ERegPath, EngineEnableRegName,
                        EngineEnabled, Microsoft.Win32.RegistryValueKind.DWord);

                }
                else if (nEnable == 0) m_engineEnabled = false;
                else m_engineEnabled = true;

                // The property setters above raised IsModified; clearing it makes the loaded state
                // count as unmodified.
                IsModified = false;

                return 1;
            }
            catch (Exception)
            {
                // Values read before the failure stay applied, but the engine is left disabled.
                m_engineEnabled = false;
                return -1;
            }
        }

        /// <summary>
        /// Stores only the registry-backed settings; log level, timeouts, offline timeout and
        /// connection options are not written. It stops at the first failing write with -1, leaving
        /// the earlier values written, and never clears IsModified.
        /// </summary>
        public virtual int WriteSettings()
        {

            string ERegPath = EngineRegistryPath;
            try
            {
                Registry.SetValue(ERegPath, ScriptDirRegName, ScriptPath, RegistryValueKind.String);
                Registry.SetValue(ERegPath, DownloadDirRegName, DownloadPath, RegistryValueKind.String);
                Registry.SetValue(ERegPath, EventDirRegName, EventPath, RegistryValueKind.String);
                Registry.SetValue(ERegPath, EngineDescRegName, EngineDescription, RegistryValueKind.String);
                Registry.SetValue(ERegPath, EngineTypeRegName, EngineConfigType.ToString(), RegistryValueKind.String);
                // Written as a DWORD so ReadSettings can read it back with its Int32 cast.
                Registry.SetValue(ERegPath, EngineEnableRegName, EngineEnabled, RegistryValueKind.DWord);
                Registry.SetValue(ERegPath, DataTimeFormatName, DataTimeFormat, RegistryValueKind.String);
                Registry.SetValue(ERegPath, DataFormatStringName, m_dataFormatString, RegistryValueKind.String);
                Registry.SetValue(ERegPath, EOTAppendRegName, m_appendEOT, RegistryValueKind.DWord);
                Registry.SetValue(ERegPath, EOTStripRegName, m_stripEOT, RegistryValueKind.DWord);
                Registry.SetValue(ERegPath, ScriptMaxRetryRegName, m_scriptMaxRetry, RegistryValueKind.DWord);
                Registry.SetValue(ERegPath, ScriptRetryIntervalRegName, m_scriptRetryInterval, RegistryValueKind.DWord);
            }
            catch (Exception)
            {
                return -1;
            }
            return 1;
        }

    }
}
