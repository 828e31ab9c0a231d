using System;
using System.Text;
using NodaTime;
using NodaTime.Text;

namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Class definition for the clock set time task arguments
    /// The arguments hold the terminal, the time offset and the host sync option
    /// </summary>
    public class ClockSetTimeTaskArgs : ClockTaskArgs
    {
        /// <summary>
        /// Whole hours added to host local time when not syncing to host. Nothing in this class
        /// enforces the ±12 range.
        /// </summary>
        protected int m_timeOffset;                 // Hour offset +-12 used to set time
        protected bool m_bSyncToHost;                // Set the clock time using host time

        public ClockSetTimeTaskArgs()
            : base()
        {
            m_bSyncToHost = false;
            m_timeOffset = 0;
        }

        public int TimeOffset
        {
            get
            {
                return (m_timeOffset);
            }
            set
            {
                m_timeOffset = value;
            }
        }
        public bool SyncToHost
        {
            get
            {
                return (m_bSyncToHost);
            }
            set
            {
                m_bSyncToHost = value;
            }
        }

        public override bool ParseTaskArguments(string cmdArgs)
        {
            try
            {
                int nID;
                int timeOffset = 0;
                
                if (String.IsNullOrEmpty(cmdArgs))
                {
                    throw new ArgumentException("Missing or invalid task arguments for set time");
                }

                string arg = cmdArgs.Trim();

                // Separate the terminal ID from the time offset
                string[] args = arg.Split(' ');
                // Split always returns at least one element, so this check never fires. An empty
                // first token fails the ID parse instead.
                if (args.Length < 1)
                {
                    throw new ArgumentException("Missing or invalid task arguments for set time");
                }

                if (!int.TryParse(args[0], out nID))
                {
                    throw new ArgumentException("Invalid terminal ID parameter for set time");
                }

                // Terminal IDs are 1-based, and zero or negative IDs are rejected.
                if (nID <= 0)
                {
                    throw new ArgumentException("Invalid terminal ID parameter for set time");
                }

                // Parse a time offset if provide
                if (args.Length > 1)
                {
                    if (!int.TryParse(args[1], out timeOffset))
                    {
                        throw new ArgumentException("Invalid time offset parameter for set time");
                    }
                }

                // Terminal IDs 1 through 32 mapped to IDs 33 to 64
                this.TerminalAddr = ((nID - 1) % 32) + (int)ClockMsgFields.RA_BASE_FIRST;
                this.TimeOffset = timeOffset;
                
                return true;
            }
            catch (Exception)
            {
                return (false);
            }

        }
    };


    public class ClockSetTimeTask : ClockArgTaskBase<ClockSetTimeTaskArgs>
    {
        protected override void Initialize()
        {
            base.Initialize();

            m_name = "Set Time";
            Description = "Set Clock Time Task";
        }

        public ClockSetTimeTask() : base()
        {
            Initialize();
        }
        public ClockSetTimeTask(ClockSetTimeTaskArgs args) : base()
        {
            Initialize();
            SetTaskParams(args);
        }

        /// <summary>
        /// Builds a TS00 command carrying the current host time converted into the clock's zone and
        /// ended by RS (0x1E). For example, 14:07:09 on 2024-03-05 gives TS00240305140709 followed
        /// by RS.
        /// </summary>
        private string GetClockSyncToHostTimeString(AEClock clock)
        {
            
            DateTimeZone destTimeZone;
            DateTimeZone systemTimeZone = DateTimeZoneProviders.Tzdb.GetSystemDefault();
            LocalDateTime currentTime = LocalDateTime.FromDateTime(System.DateTime.Now);

            // Set the destination time zone to the current time zone
            if(String.IsNullOrEmpty(clock.TimeZone))
            {
                destTimeZone = DateTimeZoneProviders.Tzdb.GetSystemDefault();
            }
            else
            {
                // An unknown zone ID gives a null zone here. WithZone then throws, and DoTask
                // reports that as a failure. DoTask also checks the zone itself before calling
                // this method.
                destTimeZone = DateTimeZoneProviders.Tzdb.GetZoneOrNull(clock.TimeZone);
            }

            // AtLeniently maps a host time that is skipped or repeated by a DST change to a single
            // instant instead of throwing.
            ZonedDateTime currentZonedDate = systemTimeZone.AtLeniently(currentTime);
            ZonedDateTime destZonedDate = currentZonedDate.WithZone(destTimeZone);

            // Format the time string
            StringBuilder sb = new StringBuilder(20);
            sb.AppendFormat("TS00{0:D2}{1:D2}{2:D2}{3:D2}{4:D2}{5:D2}\x1E",
                    destZonedDate.Year % 100,
                    destZonedDate.Month,
                    destZonedDate.Day,
                    destZonedDate.Hour,
                    destZonedDate.Minute,
                    destZonedDate.Second);

            return sb.ToString();

        }
        protected override void DoTask(object oRunArgs)
        {
            
            try
            {
                SetStatusStart();

                // Check for missing clock set time task parameters
                if (this.m_taskParams == null)
                {
                    throw new ArgumentException("Task parameters not set for clock set time task");
                }

                // Check for missing task control arguments
                if (oRunArgs == null)
                {
                    throw new ArgumentException("Task control arguments not set for clock set time task");
                }

                // Check control arguments for validity
                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;
                if (runArgs.clock == null)
                {
                    throw new ArgumentException("No clock specified for set time task");
                }

                AEClock clock = runArgs.clock;
                string setTimeCmd=null;

                // See what method of time sync we are using
                if (m_taskParams.SyncToHost)
                {
                    Console.WriteLine("Start clock time sync for clock: " + clock.ClockName);

                    // Initialize variables used in time setting
                    string clockTimeZone = null;                    // Clock system time zone from the get clock zone command
                    // A cached clock time is used when present. Its capture time is assumed to be
                    // in ClockLocalTimeReceived.
                    string clockTimeStr = clock.ClockLocalTime;    // Clock time from get clock time command
                    ZonedDateTime destZonedDate;                    // Clock time converted to destination time zone
                    ZonedDateTime dataZonedDate;                    // Clock time as calibrated by host

                    // Request the divide time from the clock
                    if(String.IsNullOrEmpty(clockTimeStr))
                    { 
                        bool bDataSent = false;

                          // Sends TR00 and expects a reply record that also carries TR00, waiting
                          // up to 5000 ms, and cancellable through the task's cancel event.
                          ClockUCSDataRecord cRcvRec = clock.SendRcvClockCommand("TR00",
                                                                                       "TR00",
                                                                        runArgs.cancelEvent, 5000, null, null, 
                                                                        ref bDataSent);
                        if(cRcvRec == null)
                        {
                            throw new Exception("Error: No response to time request during clock time sync");
                        }
                        // Get the time string from the validated clock command 
                        clockTimeStr = cRcvRec.GetRecordDataString(2);
                        if (String.IsNullOrEmpty(clockTimeStr))
                        {
                            throw new Exception("Error: Invalid response to time request during clock time sync");
                        }
 
                        // Record the time the clock time was received
                        clock.ClockLocalTimeReceived = System.DateTime.Now;
                    }

                    // Parse the clock time and create a time instant the clock is sending time back in
                    LocalDateTimePattern destDatePattern = LocalDateTimePattern.CreateWithInvariantCulture("yyMMddHHmmss");
                    // Parse(...).Value throws on malformed clock text, and the task then fails.
                    LocalDateTime destDateTime = destDatePattern.Parse(clockTimeStr).Value;

                    // Get the desination time zone definition
                    IDateTimeZoneProvider tzdbProvider = DateTimeZoneProviders.Tzdb;
                    DateTimeZone currTimeZone = tzdbProvider.GetSystemDefault();

                    // Set the destination time zone to the current time zone
                    if (String.IsNullOrEmpty(clock.TimeZone))
                    {
                        // A clock with no zone configured is assumed to run in the host's zone.
                        clockTimeZone = tzdbProvider.GetSystemDefault().Id;
                    }
                    else
                    {
                        clockTimeZone = clock.TimeZone;
                    }

                    DateTimeZone destTimeZone = tzdbProvider.GetZoneOrNull(clockTimeZone);
                    if(destTimeZone == null)
                    { 
                        throw new Exception("Error: Invalid clock time zone specified during time sync for clock " + clock.ClockName);
                    }


                    // Create a ZonedDateTime instance from the clock time
                    // AT Lenienlty is used to correct clock errors resulting in times that dont match the zone provider data base rules.
                    // Example, clock time is just after time zone switches to daylight saving time, but the clock time was not updated.
                    destZonedDate = destTimeZone.AtLeniently(destDateTime);

                    // Convert that time to the clock's currently configured time zone
                    destZonedDate = destZonedDate.WithZone(currTimeZone);

                    // Create a zoned date time instance from the time that the clock data was captured in the system time zone 
                    LocalDateTime dataLocalDateTime = LocalDateTime.FromDateTime(clock.ClockLocalTimeReceived);
                    
                    dataZonedDate = currTimeZone.AtLeniently(dataLocalDateTime);

                    // Get the time difference between current, destination, and data capture time
                    Duration timeOffset = dataZonedDate.ToInstant() - destZonedDate.ToInstant();

                     // Convert to seconds for easy comparison
                    long offsetSeconds = timeOffset.BclCompatibleTicks / NodaConstants.TicksPerSecond;

                    // Get the difference in time and time sync if greater than threshold
                    if (Math.Abs(offsetSeconds) > 5)
                    {
                        Console.WriteLine("Syncronizing clock time to host for clock: " + clock.ClockName);
                        setTimeCmd = GetClockSyncToHostTimeString(clock);
                    }
                    else
                    {
                        Console.WriteLine("Time sync adjustment not needed for clock: " + clock.ClockName);

                        // A sync that needed no change still updates LastClockTimeSync, so the
                        // sync is recorded as done. The cached clock time is not cleared on this
                        // path.
                        clock.LastClockTimeSync = System.DateTime.Now;
                        SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
                        return;  // Exit the method
                    }
                }
                else
                {
                    // Set the time using a time offset
                    DateTime setTime = System.DateTime.Now;
                    // The offset mode always sends T00 with host local time shifted by whole
                    // hours. It ignores the clock's configured time zone.
                    if (m_taskParams.TimeOffset != 0)
                    {
                        setTime = setTime.AddHours(m_taskParams.TimeOffset);
                    }
                    setTimeCmd = "T00" + setTime.ToString("yyMMddHHmmss");

                }

                // Send the command message
                if (runArgs.clock.SendClockData(setTimeCmd,
                                                 runArgs.cancelEvent,
                                                 m_taskParams.TerminalAppID,
                                                 m_taskParams.TerminalAddr,
                                                 m_taskParams.TerminalCtrlAddr) < 0)
                {
                    throw new Exception("Error: Unable to send time set message to clock");
                }

                SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
                // After a successful sync the cached clock time is cleared, so the next sync reads
                // a fresh time from the clock.
                if(m_taskParams.SyncToHost)
                {
                    clock.LastClockTimeSync = System.DateTime.Now;
                    clock.ClockLocalTime = null;            // Clear the get clock time cache
                }
            }
 
            catch(Exception ex)
            {
                SetStatusDone(ClockTaskResult.TASK_FAIL, ex.Message);
            }
        }
    }

}
