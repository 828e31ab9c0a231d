/*
 * Queues clock and service notifications and emails them over SMTP from a background worker
 * thread. AddEngine subscribes to an engine's clock events. A clock that goes offline, or is added
 * while offline, queues a delayed Offline entry. When it comes back online, that entry is either
 * cancelled unsent or, if it was already mailed, followed by an immediate Online message. The
 * worker wakes every 60 seconds, sends each due unsent entry, retries failures and prunes finished
 * entries, holding the list's SyncRoot for the whole pass; nothing queued is mailed until Start
 * has been called.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Net.Mail;
using GALVEFEN.AEEngine;
using GALVEFEN.AEClocks;

namespace GalveLor
{
    public class NotificationMgr
    {
        /// <summary>
        /// Engines this manager has subscribed to, kept so RemoveAll can detach its handlers from
        /// each one.
        /// </summary>
        private SynchronizedCollection<IxnoNor> m_engineList = null;
        /// <summary>
        /// Pending and already-sent notifications. Offline entries stay here after sending
        /// (AutoRemove false) so a later Online event can find them. Both the event callers and the
        /// worker thread use this list.
        /// </summary>
        private SynchronizedCollection<IxnoNorNotification> m_notifyList = null;
        /// <summary>
        /// Mail server, credentials, recipients and the offline delay in minutes; never null after
        /// Initialize.
        /// </summary>
        private IxnoNorNotificationSettings m_notifySettings = null;

        /// <summary>
        /// Sends one test message synchronously through the private SendNotification with the given
        /// settings, bypassing the queue and worker thread. It returns false if the mail could not
        /// be sent or any recipient address was rejected, and true when there are no recipients at
        /// all.
        /// </summary>
        public static bool TestNotificationSettings(IxnoNorNotificationSettings setting)
        {
            try
            {
                NotificationMgr nm = new NotificationMgr(setting);

                IxnoNorNotification notify = new IxnoNorNotification();

                notify.Message = "IxnoNor test notification message sent on " + DateTime.Now.ToString();

                return nm.SendNotification(notify);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Shared by both constructors: creates the lists, loads stored settings (falling back to
        /// defaults when none are read), and prepares the stop event and worker delegate that Start
        /// uses.
        /// </summary>
        protected void Initialize()
        {
            m_engineList = new SynchronizedCollection<IxnoNor>();
            m_notifyList = new SynchronizedCollection<IxnoNorNotification>();
            m_notifySettings = IxnoNorNotificationSettings.ReadNotificationSettings();

            if (m_notifySettings == null)
            {
                m_notifySettings = new IxnoNorNotificationSettings();
            }

            // Created unsignalled; Stop sets it, and the worker's WaitOne then returns true to end
            // its loop.
            StopThreadEvent = new ManualResetEvent(false);

            m_notifyDelegate = new ThreadStart(NotifyThreadWorker);
        }

        public NotificationMgr()
        {
            Initialize();
        }

        /// <summary>
        /// Initialize loads the stored settings, then they are replaced with the given ones, so
        /// TestNotificationSettings mails using settings that need not be saved.
        /// </summary>
        internal NotificationMgr(IxnoNorNotificationSettings settings)
        {
            Initialize();

            m_notifySettings = settings;
        }

        public IxnoNorNotificationSettings GetSettings()
        {
            // Returns a new settings object built from the current one, so callers don't hold the
            // instance the worker reads.
            return new IxnoNorNotificationSettings(m_notifySettings);
        }

        /// <summary>
        /// Queues a service message that is due immediately. True only means it was queued: the
        /// worker mails it on its next pass, up to a minute later, and drops it once sent.
        /// </summary>
        public bool SendNotification(string message)
        {
            try
            {
                IxnoNorNotification notify = new IxnoNorNotification();
                notify.EventTime = DateTime.Now;
                notify.NotifyType = AENotifyEventType.SERVICE_MSG;
                notify.Message = notify.EventTime.ToString() + " " + message;
                notify.SendNotifyTime = DateTime.Now;
                notify.AutoRemove = true;

                this.AddNotification(notify);

                return true;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;

            }
        }

        protected ManualResetEvent StopThreadEvent;
        private ThreadStart m_notifyDelegate;
        private Thread m_notifyThread = null;

        // Start Notification thread
        public void Start()
        {
            try
            {
                // Guards against a second worker. Stop clears m_notifyThread, and so does the
                // worker itself when it ends on an exception, which allows a restart.
                if (m_notifyThread == null)
                {
                    // Clears a stop signal left set by an earlier Stop; otherwise the new worker's
                    // first wait would return true and it would exit after one pass.
                    StopThreadEvent.Reset();

                    m_notifyThread = new Thread(m_notifyDelegate);
                    m_notifyThread.Name = "IxnoNor Notification Thread";
                    m_notifyThread.Start();
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        // Stop Notification thread
        public void Stop()
        {
            try
            {
                if (m_notifyThread != null)
                {
                    // Signals first so a worker waiting in WaitOne sees the stop request; Abort
                    // then ends it even in mid-pass.
                    StopThreadEvent.Set();
                    m_notifyThread.Abort();
                    m_notifyThread = null;
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Worked case: with ClockOffLineTime 15, a clock that goes offline at 10:00 has its
        /// Offline mail due after 10:15. If it comes back at 10:05, the unsent entry is simply
        /// removed. If it comes back at 10:30, the sent entry is removed and an immediate Online
        /// mail is queued.
        /// </summary>
        protected void ProcessClockStatusChange(ClockStatusEventArgs clkStatusArg)
        {
            try
            {
                if (clkStatusArg.ClockStatus == GALVEFEN.AEClocks.ClockStatus.OFFLINE)
                {
                    // Only one Offline entry per clock is kept, so repeated offline reports don't
                    // restart the delay.
                    IxnoNorNotification nf = FindNotification(clkStatusArg.ClockID, AENotifyEventType.CLOCK_OFFLINE);
                    if (nf == null)
                    {
                        IxnoNorNotification notify = new IxnoNorNotification();
                        notify.ClockName = clkStatusArg.ClockName;
                        notify.ClockID = clkStatusArg.ClockID;
                        notify.EventTime = DateTime.Now;
                        notify.NotifyType = AENotifyEventType.CLOCK_OFFLINE;
                        notify.Message = notify.EventTime.ToString() + " IxnoNor Clock " + notify.ClockName + " is Offline.";
                        notify.SendNotifyTime = notify.EventTime.AddMinutes(m_notifySettings.ClockOffLineTime);
                        notify.AutoRemove = false;

                        AddNotification(notify);
                    }
                }
                else if (clkStatusArg.ClockStatus == GALVEFEN.AEClocks.ClockStatus.ONLINE)
                {
                    IxnoNorNotification nf = FindNotification(clkStatusArg.ClockID, AENotifyEventType.CLOCK_OFFLINE);
                    if (nf != null)
                    {
                        this.RemoveNotification(nf);

                        // An Online message is queued only when the matching Offline message
                        // actually went out.
                        if (nf.NotifySent == true)
                        {
                            IxnoNorNotification notify = new IxnoNorNotification();
                            notify.ClockName = clkStatusArg.ClockName;
                            notify.ClockID = clkStatusArg.ClockID;
                            notify.EventTime = DateTime.Now;
                            notify.NotifyType = AENotifyEventType.CLOCK_ONLINE;
                            notify.Message = notify.EventTime.ToString() + " IxnoNor Clock " + notify.ClockName + " is Online.";
                            notify.SendNotifyTime = DateTime.Now;
                            notify.AutoRemove = true;

                            AddNotification(notify);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Drops every notification for the clock, of any type, including a pending Offline mail.
        /// </summary>
        protected void ProcessClockRemoved(ClockDetails clkDetails)
        {
            this.RemoveNotification(clkDetails.ClockID);
        }

        /// <summary>
        /// Called for clocks that are offline when added. It queues the same delayed Offline entry
        /// as a status change, unless one already exists.
        /// </summary>
        protected void ProcessClockAdded(ClockDetails clkDetails)
        {
            try
            {
                IxnoNorNotification nf = FindNotification(clkDetails.ClockID, AENotifyEventType.CLOCK_OFFLINE);
                if (nf == null)
                {
                    IxnoNorNotification notify = new IxnoNorNotification();
                    notify.ClockName = clkDetails.Name;
                    notify.ClockID = clkDetails.ClockID;
                    notify.EventTime = DateTime.Now;
                    notify.NotifyType = AENotifyEventType.CLOCK_OFFLINE;
                    notify.Message = notify.EventTime.ToString() + " IxnoNor Clock " + notify.ClockName + " is Offline.";
                    notify.SendNotifyTime = notify.EventTime.AddMinutes(m_notifySettings.ClockOffLineTime);
                    notify.AutoRemove = false;

                    AddNotification(notify);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        protected void HandleEngineEvent(object sender, IxnoNorEventArg arg)
        {
        }

        /// <summary>
        /// The three checks are independent. AddClock reaches ProcessClockAdded only for clocks
        /// reported offline, while online additions queue nothing.
        /// </summary>
        protected void HandleEngineClockEvent(object sender, IxnoNorClockEventArg arg)
        {
            try
            {
                if ((arg.EngineEvent == EngineEventType.AddClockStatus) && (arg.ClockStatusInfo != null))
                {
                    ProcessClockStatusChange(arg.ClockStatusInfo);
                }

                if ((arg.EngineEvent == EngineEventType.RemoveClock) && (arg.ClockDetailsInfo != null))
                {
                    ProcessClockRemoved(arg.ClockDetailsInfo);
                }

                if ((arg.EngineEvent == EngineEventType.AddClock) &&
                    (arg.ClockDetailsInfo != null) && (arg.ClockDetailsInfo.ClockStatus == GALVEFEN.AEClocks.ClockStatus.OFFLINE))
                {
                    ProcessClockAdded(arg.ClockDetailsInfo);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Detaches from every engine and empties both lists, discarding unsent notifications; the
        /// worker thread keeps running.
        /// </summary>
        public void RemoveAll()
        {
            try
            {
                // Must unsubscribe all events!!
                foreach (IxnoNor entry in m_engineList)
                {
                    // A new delegate to the same method and instance compares equal, so this
                    // removes the handler AddEngine attached.
                    entry.IxnoNorClockEvent -= new EventHandler<IxnoNorClockEventArg>(this.HandleEngineClockEvent);
                    entry.IxnoNorEvent -= new EventHandler<IxnoNorEventArg>(this.HandleEngineEvent);
                }

                m_engineList.Clear();
                m_notifyList.Clear();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        public void RemoveAllNotifications()
        {
            try
            {
                m_notifyList.Clear();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        public void AddEngine(IxnoNor ae)
        {
            try
            {
                // The membership check keeps an engine from being subscribed twice, which would
                // deliver each of its events to this manager twice.
                int i = m_engineList.IndexOf(ae);
                if (i < 0)
                {
                    m_engineList.Add(ae);
                    ae.IxnoNorClockEvent += this.HandleEngineClockEvent;
                    ae.IxnoNorEvent += this.HandleEngineEvent;
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        public void RemoveEngine(IxnoNor ae)
        {
            try
            {
                int i = m_engineList.IndexOf(ae);
                if (i >= 0)
                {
                    m_engineList.Remove(ae);
                    ae.IxnoNorClockEvent -= this.HandleEngineClockEvent;
                    ae.IxnoNorEvent -= this.HandleEngineEvent;
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// The collection locks its SyncRoot on Add, so while the worker is mid-pass (possibly
        /// waiting on SMTP) this call waits.
        /// </summary>
        internal void AddNotification(IxnoNorNotification c)
        {
            try
            {
                m_notifyList.Add(c);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        internal void RemoveNotification(IxnoNorNotification c)
        {
            try
            {
                m_notifyList.Remove(c);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Collects matches first and removes them afterwards, since removing from the collection
        /// while enumerating it would break the enumeration. A null or empty ID removes nothing, so
        /// entries without a clock ID are untouched.
        /// </summary>
        internal void RemoveNotification(string clockID, AENotifyEventType NotifyType)
        {
            try
            {
                if (string.IsNullOrEmpty(clockID)) return;

                List<IxnoNorNotification> list = new List<IxnoNorNotification>();

                foreach (IxnoNorNotification entry in m_notifyList)
                {
                    if ((entry.ClockID == clockID) && (entry.NotifyType == NotifyType))
                    {
                        list.Add(entry);
                    }
                }

                foreach (IxnoNorNotification entry in list)
                {
                    m_notifyList.Remove(entry);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }

        }

        /// <summary>
        /// Same two-step removal as the overload above, but for every notification type of the
        /// clock.
        /// </summary>
        internal void RemoveNotification(string clockID)
        {
            try
            {
                if (string.IsNullOrEmpty(clockID)) return;

                List<IxnoNorNotification> list = new List<IxnoNorNotification>();

                foreach (IxnoNorNotification entry in m_notifyList)
                {
                    if (entry.ClockID == clockID)
                    {
                        list.Add(entry);
                    }
                }

                foreach (IxnoNorNotification entry in list)
                {
                    m_notifyList.Remove(entry);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Returns the first entry matching both clock ID and type. It returns null when there is
        /// none, when the ID is null or empty, or when enumeration fails.
        /// </summary>
        internal IxnoNorNotification FindNotification(string clockID, AENotifyEventType NotifyType)
        {
            try
            {
                if (string.IsNullOrEmpty(clockID)) return null;

                foreach (IxnoNorNotification entry in m_notifyList)
                {
                    if ((entry.ClockID == clockID) && (entry.NotifyType == NotifyType))
                    {
                        return entry;
                    }
                }

                return null;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return null;
            }
        }

        /// <summary>
        /// Mails one notification and reports the outcome to the worker. A missing server counts as
        /// a failure, while no recipients returns true without sending or setting NotifySent. After
        /// a successful send, NotifySent is set even if some addresses were rejected, in which case
        /// false is returned. Failures increment FailureCount, which the worker uses to decide on
        /// retries.
        /// </summary>
        private bool SendNotification(IxnoNorNotification n)
        {
            bool allAddressesValid = true;

            try
            {
                if (string.IsNullOrEmpty(m_notifySettings.EmailServer))
                {
                    n.FailureCount++;
                    return false;
                }

                string[] recipients = m_notifySettings.Recipients;
                if ((recipients == null) || (recipients.Length < 1))
                {
                    return true;
                }

                // SMTP server
                SmtpClient smtp = new SmtpClient(m_notifySettings.EmailServer);
                // In milliseconds, so a send gives up after about 10 seconds; the worker holds the
                // list lock meanwhile.
                smtp.Timeout = 10000;

                // Credentials
                if (string.IsNullOrEmpty(m_notifySettings.UserName) ||
                    string.IsNullOrEmpty(m_notifySettings.Password))
                {
                    // What UseDefaultCredentials = true sets; Mono's setter throws NotImplementedException.
                    smtp.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                }
                else
                {
                    smtp.UseDefaultCredentials = false;
                    smtp.Credentials = new System.Net.NetworkCredential(m_notifySettings.UserName,
                        m_notifySettings.Password, m_notifySettings.DomainName);
                }

                MailMessage msg = new MailMessage();
                // For example, a machine named PC01 gives GalveLor@PC01.
                msg.From = new MailAddress("GalveLor@" + Environment.MachineName);

                msg.Subject = "IxnoNor Event Notification";
                msg.Body = n.Message;

                MailAddressCollection mc = msg.To;

                // Each address is parsed on its own, so one malformed entry is skipped and logged
                // instead of stopping delivery to the rest.
                foreach (string s in recipients)
                {
                    try
                    {
                        mc.Add(new MailAddress(s));
                    }
                    catch (Exception e)
                    {
                        Console.WriteLine(e.Message);
                        allAddressesValid = false;
                    }
                }

                try
                {
                    smtp.Send(msg);
                    Console.WriteLine("Notification: " + n.Message);
                    smtp.Dispose();

                    n.NotifySent = true;
                    return allAddressesValid;

                }
                catch (Exception e)
                {
                    Console.WriteLine("Error sending email notification message: " + n.Message);
                    Console.WriteLine(e.Message);

                    n.FailureCount++;
                    return false;
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);

                n.FailureCount++;
                return false;
            }
        }

        // Delegate for the Notification thread
        private void NotifyThreadWorker()
        {
            try
            {
                // One pass per loop. With the list locked, each due unsent entry is mailed:
                // successes with AutoRemove are dropped, and failures are retried or dropped. The
                // loop then waits 60 seconds, or until Stop signals.
                bool StopRequest = false;

                while (StopRequest == false)
                {
                    DateTime now = DateTime.Now;

                    List<IxnoNorNotification> removalList = new List<IxnoNorNotification>();

                    bool lockTaken=false;
                    object syncRoot=null;

                    try
                    {
                        // Holding SyncRoot for the whole pass keeps event handlers from changing
                        // the list during the foreach; their Add and Remove calls wait until it is
                        // released.
                        Monitor.Enter(syncRoot=m_notifyList.SyncRoot, ref lockTaken);

                        foreach (IxnoNorNotification entry in m_notifyList)
                        {
                            // Time to send the notification
                            if ((now > entry.SendNotifyTime) && (entry.NotifySent == false))
                            {
                                bool ok = this.SendNotification(entry);

                                if ((ok == true) && (entry.AutoRemove == true))
                                {
                                    removalList.Add(entry);
                                }

                                if (ok == false)
                                {
                                    // Retry timing: an entry due at 10:15 that fails once moves to
                                    // 10:20, then 10:25, and the third failure (FailureCount 3)
                                    // removes it. Because the worker wakes every minute, each
                                    // retry happens in the first pass after the new time.
                                    if (entry.FailureCount < 3)
                                    {
                                        entry.SendNotifyTime = entry.SendNotifyTime.AddMinutes(5.0);
                                    }
                                    else
                                    {
                                        removalList.Add(entry);
                                    }
                                }
                            }
                        }

                        // Removal happens after the scan for the same enumeration reason. This
                        // thread already owns SyncRoot, so the collection's own lock re-enters.
                        foreach (IxnoNorNotification entry in removalList)
                        {
                            m_notifyList.Remove(entry);
                        }
                    }
                    finally
                    {
                        if (lockTaken) Monitor.Exit(syncRoot);
                    }

                    // Returns true as soon as Stop sets the event, ending the loop; otherwise it
                    // returns false after 60 seconds and another pass runs.
                    StopRequest = StopThreadEvent.WaitOne(60000);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                // Clearing the reference lets Start create a new worker after this one has died.
                m_notifyThread = null;
            }
        }

    }
}
