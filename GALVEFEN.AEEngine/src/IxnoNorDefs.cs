namespace GALVEFEN.AEEngine
{
    /// <summary>
    /// Task delegate
    /// </summary>
    /// <param name="o">Extra task specific information</param>
    /// <returns>Returns an integer value (ok/fail) from the task</returns>
    public delegate int EngineTaskDelegate(object o);

    /// <summary>
    /// Types of connections that the engine can talk to
    /// </summary>
    public enum EngineAllowedConnections
    {
        /// <summary>
        /// Any time server
        /// </summary>
        Any,
        /// <summary>
        /// Must be a known host IP
        /// </summary>
        KnownHost,
        /// <summary>
        /// Must be a known host MAC
        /// </summary>
        KnownMAC
    }

    /// <summary>
    /// Types of engine configurations
    /// </summary>
    public enum EngineConfigType
    {
        /// <summary>
        /// Unknown type
        /// </summary>
        Unknown,
        /// <summary>
        /// Eternet configuration
        /// </summary>
        Ethernet,
        /// <summary>
        /// Serial port configuration
        /// </summary>
        Serial
    }

    /// <summary>
    /// Events that the engine can send
    /// </summary>
    public enum EngineEventType
    {
        /// <summary>
        /// Change in runtime state
        /// </summary>
        StateChange,
        /// <summary>
        /// Added a new clock
        /// </summary>
        AddClock,
        /// <summary>
        /// Removed a clock
        /// </summary>
        RemoveClock,
        /// <summary>
        /// Updated a clock (time change etc)
        /// </summary>
        ClockUpdate,
        /// <summary>
        /// Some other error
        /// </summary>
        Error,
        /// <summary>
        /// A clock's status changed (the ClockUpdate event that carries ClockStatusInfo)
        /// </summary>
        AddClockStatus = ClockUpdate
    }

    /// <summary>
    /// Engine role in data collection environment.
    /// </summary>
    public enum EngineRole
    {
        /// <summary>
        /// The engine will be the primary data provider
        /// </summary>
        PRIMARY,
        /// <summary>
        /// The engine will store the clock messages as a secondary only
        /// </summary>
        SECONDARY
    }

    /// <summary>
    /// Loopers runtime state
    /// </summary>
    public enum EngineStateType
    {
        /// <summary>
        /// State has not been set
        /// </summary>
        UNKNOWN,
        /// <summary>
        /// Looper is stopped
        /// </summary>
        STOPPED,
        /// <summary>
        /// Looper is in process of stopping
        /// </summary>
        STOPPING,
        /// <summary>
        /// Looper in in process of starting
        /// </summary>
        STARTING,
        /// <summary>
        /// Looper is running
        /// </summary>
        RUNNING,
        /// <summary>
        /// Looper is paused
        /// </summary>
        PAUSED,
        /// <summary>
        /// Other names of the states: Stopped and Running as STOPPED and RUNNING; Tuning and
        /// STATE_OFF name the stopped (off) state an enabled engine is restarted from on resume
        /// </summary>
        Stopped = STOPPED,
        Running = RUNNING,
        Tuning = STOPPED,
        STATE_OFF = STOPPED
    }
}

namespace GALVEFEN.AEEngine.CommDevice { internal static class NamespaceDecl { } }
