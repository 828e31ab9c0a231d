using NLog;

namespace GalveLor
{
    /// <summary>
    /// The AENotifyEventType enumerates all engine related events that can occur 
    /// and be passed to the notification service. There is a mapping between this enumeration
    /// and the message templates stored in the server configuration file.
    /// </summary>
    enum AENotifyEventType { CLOCK_OFFLINE, CLOCK_ONLINE, ENGINE_STOP, ENGINE_START, SERVICE_MSG };  // the service messages are sent when the service
}                                                                                                    // notification class manager starts.
