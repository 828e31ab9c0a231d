/*
 * Holds a clock's identity, model, terminal addressing, location, time-zone and network settings,
 * and its connection state, all as public fields. It has no logic of its own, so callers read and
 * write the fields directly.
 */
using System;

namespace GALVEFEN.AEClocks
{
    public class ClockDetails
    {
        public string               Name;
        public string               ClockID;
        public string               SerialNumber;
        public string               OSVersion;
        public string               AuxDevice;
        public string               ProductID;
        public ClockModelType       ClockModel;
        public int                  TerminalAddress;
        public int                  TerminalCtrlAddrress;
        public int                  TerminalAppID;
        public ClockConnectMode     ConnectMode;
        public string               Comments;
        
        public string               Location;
        public string               TimeZone;
        public bool                 NTPEnabled;
        public string               MAC;
        
        // Connection Info
        public string               GroupName;
        public string               EngineName;
        public string               CommInterface;
        /// <summary>
        /// The status and the two message fields below describe the clock's current state as text,
        /// next to the connection-info string.
        /// </summary>
        public ClockStatus          ClockStatus;
        public string               ClockMessage;
        public string               ClockErrorMessage;
        public string               ConnectionInfo;
        
        /// <summary>
        /// Sets nothing. Strings start null, ints start at zero, NTPEnabled starts false, and enum
        /// fields start at their zero value, until callers assign them.
        /// </summary>
        public ClockDetails()
        {
        }
    }
}
