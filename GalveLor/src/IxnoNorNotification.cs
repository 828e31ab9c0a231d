/*
 * Holds one clock event notification: the clock, when the event happened and when it was sent, its
 * type and text, plus sent and auto-remove flags and a failure counter.
 */
using System;
using System.ServiceProcess;
using System.Configuration.Install;
using System.Timers;
using System.Xml.Serialization;

using GALVEFEN.AEEngine;
using GALVEFEN.AEClocks;

namespace GalveLor
{
    internal class IxnoNorNotification
    {
        public string ClockID;
        public string ClockName;
        public DateTime EventTime;
        public DateTime SendNotifyTime;
        public AENotifyEventType NotifyType;

        public string Message;
        public bool NotifySent;
        public bool AutoRemove;
        public int FailureCount;
    }
}
