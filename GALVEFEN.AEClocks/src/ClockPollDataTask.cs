/*
 * Parses poll-data arguments and runs a task that polls a serial clock for pending data. The
 * arguments read the terminal ID from a command string and hold a poll attempt count. DoTask
 * checks the run arguments, accepts only an AESerialClock, then calls SendPollData with the
 * terminal addresses, attempt count and cancel event. Errors are caught inside DoTask and reported
 * as a TASK_FAIL status instead of being thrown.
 */
using System;

namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Class definition for the clock poll data task arguments
    /// The arguments hold the terminal and the number of poll attempts
    /// </summary>
    public class ClockPollDataTaskArgs : ClockTaskArgs
    {
        /// <summary>
        /// Starts at 3; the PollDataAttempts setter only replaces it with a positive value.
        /// </summary>
        protected Int32 m_nPollAttempts = 3;      // Number of attempts to poll clock for data

        public ClockPollDataTaskArgs()
            : base()
        {
        }

        public override bool ParseTaskArguments(string cmdArgs)
        {
            try
            {
                if (String.IsNullOrEmpty(cmdArgs))
                {
                    throw new ArgumentException("Missing or invalid task arguments for poll data");
                }

                // Parse terminal ID
                string arg = cmdArgs.Trim();

                // The returned end index is discarded because the argument string carries nothing
                // besides the terminal ID.
                ExtractTerminalID(arg);

                return true;
            }
            catch (Exception)
            {
                // Any exception, including the one for null or empty input, turns into a false
                // result.
                return false;
            }

        }

        public Int32 PollDataAttempts
        {
            get
            {
                return m_nPollAttempts;
            }
            set
            {
                // Zero or negative values are ignored, so setting 0 after construction leaves the
                // count at 3.
                if (value > 0)
                {
                    m_nPollAttempts = value;
                }
            }
        }
    };

    public class ClockPollDataTask : ClockArgTaskBase<ClockPollDataTaskArgs>
    {
        protected override void Initialize()
        {
            base.Initialize();

            m_name = "Poll Data";
            Description = "Poll Clock Data Task";
        }

        public ClockPollDataTask()
            : base()
        {
            Initialize();
        }
        public ClockPollDataTask(ClockPollDataTaskArgs args)
            : base()
        {
            Initialize();
            // This replaces the parameter object the base constructor created; passing null leaves
            // no parameters, which DoTask reports as a failure.
            SetTaskParams(args);
        }

        /// <summary>
        /// Overridden base class method to poll data from the clock
        /// </summary>
        protected override void DoTask(object oRunArgs)
        {
            try
            {
                SetStatusStart();

                // Check for missing task control arguments
                if (oRunArgs == null)
                {
                    throw new ArgumentException("Task control arguments not set for poll data task");
                }

                // Check control arguments for validity
                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;
                if (runArgs.clock == null)
                {
                    throw new ArgumentException("No clock specified for poll data task");
                }

                // This compares exact types, so a clock of a class derived from AESerialClock is
                // also rejected.
                if (runArgs.clock.GetType() != typeof(AESerialClock))
                {
                    throw new ArgumentException("Poll task only valid for serial clocks");
                }
                if (m_taskParams == null)
                {
                    throw new ArgumentException("Task parameters not set for poll data task");
                }
  
                // Send the poll clock command to get any available data
                if (runArgs.clock.
                        SendPollData(m_taskParams.TerminalAppID,
                                    m_taskParams.TerminalAddr,
                                    m_taskParams.TerminalCtrlAddr,
                                    m_taskParams.PollDataAttempts,
                                    runArgs.cancelEvent) < 0)
                {
                    // A negative return from SendPollData is treated as a failed poll.
                    throw new Exception("Error: Unable to send poll data command to clock");
                }
                

                SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
            }

            catch (Exception ex)
            {
                // Because the exception is handled here, RunTask's own failure handler does not
                // run for these errors.
                SetStatusDone(ClockTaskResult.TASK_FAIL, ex.Message);
            }
        }
    }

}
