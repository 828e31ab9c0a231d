using System;
using System.IO;
using System.Runtime.Serialization;

// The interfaces and enums shared by the clocks (AEClocks), the engines (AEEngine), the SQL writer (AEUCSSqlWriter)
// and the service (GalveLor). They live here, in the bottom library, so that every part reaches them.
namespace GALVEFEN.AEComm
{
    /// <summary>Serial line speeds; each value is the rate in bits per second.</summary>
    public enum SerialBaud
    {
        BPS_110 = 110, BPS_300 = 300, BPS_600 = 600, BPS_1200 = 1200, BPS_2400 = 2400,
        BPS_4800 = 4800, BPS_9600 = 9600, BPS_14400 = 14400, BPS_19200 = 19200,
        BPS_38400 = 38400, BPS_57600 = 57600, BPS_115200 = 115200, BPS_230400 = 230400,
        BPS_460800 = 460800, BPS_921600 = 921600,
        _57600 = BPS_57600, BAUD_57600 = BPS_57600,
    }
}

namespace GALVEFEN.AEClocks
{
    [DataContract]
    public enum ClockStatus
    {
        [EnumMember] Unknown = 0, STATUS_UNKNOWN = Unknown,
        // the Ethernet engine's ERROR labels a clock offline (no answer, failed connect)
        [EnumMember] Offline = 1, OFFLINE = Offline, DISCONNECTED = Offline, Disconnected = Offline, ERROR = Offline,
        [EnumMember] Connecting = 2,
        [EnumMember] Online = 3, ONLINE = Online, CONNECTED = Online, IDLE = Online, STATUS_READY = Online, Active = Online,
        [EnumMember] Running = 4, RUNNING = Running, STATUS_RUNNING = Running,
        [EnumMember] Receiving = 5, RECEIVING = Receiving,
        [EnumMember] Paused = 6, STATUS_PAUSED = Paused,
        [EnumMember] Disabled = 7, STATUS_DISABLED = Disabled,
        [EnumMember] NotOperational = 8, NOT_OPERATIONAL = NotOperational,
        [EnumMember] Error = 9,
        // AEClock.IsRunning counts it as busy; the engines' ERROR (no answer, offline) must not
        // be, or an offline clock could never take its reconnect channel.
        STATUS_ERROR = 10,
    }

    /// <summary>AutoReset clears a clock's last error before each run; ManualReset keeps it.</summary>
    [DataContract]
    public enum ClockErrorMode
    {
        [EnumMember] ManualReset = 0, NULL_DEVICE = ManualReset, ReSend = ManualReset,
        [EnumMember] AutoReset = 1, OVERWRITE = AutoReset,
    }

    public enum ClockMsgFields
    {
        /// <summary>Terminal addresses 1..32 travel as 33..64 ('!'..'@').</summary>
        RA_BASE_FIRST = 33,
    }

    public interface IAEClock
    {
        string ClockName { get; }
        GALVEFEN.AEEngine.IAEEngine GetClockEngine();
        DateTime LastDataReceived { get; }
        ClockStatus Status { get; }
        string TimeZone { get; }
    }

    public interface IAEClockUCSDataRecord
    {
        string GetRecordDataString(int recnum);
        int NumDataRecords { get; }
    }

    public interface IAEClockDataWriter
    {
        int Write(IAEClock iClock, IAEClockUCSDataRecord iRecord);
        int WriteClockStatus(IAEClock iClock, bool bDelete);
        int ClearAllClockStatus();
        int Close();
        string LastErrorMessage { get; }
    }

    public interface IAEClockDataWriterFactory
    {
        int Initialize(string engineName, string cfgFile);
        bool IsReady();
        IAEClockDataWriter GetClockDataWriter(string clockName);
        int ReleaseClockDataWriter(string clockName);
        int ReleaseAllClockDataWriters();
        string LastErrorMessage { get; }
    }
}

namespace GALVEFEN.AEEngine
{
    [DataContract]
    public enum AELogLevel
    {
        [EnumMember] Off = 0, LOG_NONE = Off,
        [EnumMember] Fatal = 1, FATAL = Fatal,
        [EnumMember] Error = 2, ERROR = Error,
        [EnumMember] Warn = 3, WARNING = Warn,
        [EnumMember] Info = 4, INFO = Info, INFORMATION = Info,
        [EnumMember] Debug = 5, DEBUGINFO = Debug,
        [EnumMember] Trace = 6, TRACE = Trace,
    }

    public interface IAELogger
    {
        void WriteLog(AELogLevel level, string msg);
    }

    public interface IAEEngineConfig
    {
        bool AppendEOT { get; }
        string DataFormatString { get; }
        string DataTimeFormat { get; }
    }

    public interface IAEEngineSerialConfig : IAEEngineConfig { }

    public interface IAEEngineEnetConfig : IAEEngineConfig { }

    public interface IAEClockDataStorage
    {
        string EngineName { get; set; }
        string DataDirectory { get; }
        bool IsReady { get; }
        bool Initialize(string initStr = null);
        int WriteSettings(string url = null);
        int Release(string clockname);
        int ReleaseAll();
        int Write(string clockname, string url, string dataStr);
    }

    public interface IAEEngine : IAELogger
    {
        string EngineName { get; }
        string EngineIDString { get; }
        Stream GetDownloadStream(string fileName);
        Stream GetScriptStream(string fileName);
        IAEClockDataStorage GetEngineClockStorage();
        IAEEngineConfig GetIEngineConfig { get; }
        int WriteClockData(string clockName, string dataPath, string dataStr);
    }
}

namespace GALVEFEN.AEIntDef
{
    /// <summary>Script command letters of the serial clocks ("-p", "-n 5551234", ...).</summary>
    public enum AEClockScriptCommands
    {
        CMD_LOAD_MESSAGE = 'm',
        CMD_LOAD_APLMESSAGE = 'l',
        CMD_SEND_DATA = 'd',
        CMD_SENDWAIT_DATA = 't',
        CMD_WAIT_DATA = 'w',
        CMD_POLLDATA = 'p',
        CMD_DIAL_MODEM = 'n',
        CMD_RESETSERIALCOMM = 'r',
        CMD_HANGUPMODEM = 'h',
    }
}

// Namespaces that files import but take no type from; each needs a type to exist outside this assembly.
namespace AEIntDef { internal static class NamespaceDecl { } }
namespace GALVEFEN.AEIntf { internal static class NamespaceDecl { } }
namespace GALVEFEN.Instrument { internal static class NamespaceDecl { } }
namespace GALVEFEN.LogFile { internal static class NamespaceDecl { } }
namespace GALVEFEN.AEWork { internal static class NamespaceDecl { } }
namespace GALVEFEN.AEUtil { internal static class NamespaceDecl { } }
