/*
 * Reads data arriving from a clock in a polling loop until the line goes quiet, the task is
 * cancelled, or a read fails. On each pass it checks the cancel event without blocking, then
 * decides from the pause event whether to read. The read goes through ProcessReceivedClockData,
 * with the cancel event passed along. The returned character count drives the outcome: a negative
 * count is a failure, a positive count restarts the quiet timer, and zero lets the timer run. The
 * task ends in success once the time since the last data is longer than WaitTime, or after a
 * single read when WaitTime is not positive.
 */
using System;

namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Clock process input data task
    /// </summary>
    public class ClockProcessInputTask : ClockArgTaskBase<ClockProcessInputTaskArgs>
    {
        #region Abstract method implementations

        protected override void Initialize()
        {
            base.Initialize();
            m_name = "Data Input";
            Description = "Processing Received Clock Data Task";
        }

        public ClockProcessInputTask()
        {
            Initialize();
        }

        public ClockProcessInputTask(ClockProcessInputTaskArgs args)
        {
            Initialize();
            SetTaskParams(args);
        }

        /// <summary>
        /// Perform clock process receive task
        /// </summary>
        /// <param name="oRunArgs">clock control arguments</param>
        protected override void DoTask(object oRunArgs)
        {
            try
            {
                // Status is set to started before any check, so every exit path, even a failed
                // argument check, reports a done status.
                SetStatusStart();
                if (oRunArgs == null)
                {
                    throw new ArgumentException("Task control arguments not set for process input data task");
                }
                Boolean bDone, bProceed;

                int iNewChars;
                DateTime lastRecTime;

                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;
                if (runArgs.clock == null)
                {
                    throw new ArgumentException("No clock specified for process input data task");
                }
                if (m_taskParams == null)
                {
                    throw new ArgumentException("Task parameters not set for process input data task");
                }

                bDone = false;

                bProceed = true;
                // The quiet timer starts at task start, so if no data ever arrives the task
                // succeeds once WaitTime has passed.
                lastRecTime = DateTime.Now;
                while (!bDone)
                {
                    // Check for STOP TASK event
                    if ((runArgs.cancelEvent != null) && runArgs.cancelEvent.WaitOne(0))
                    {
                        bDone = true;
                        SetStatusDone(ClockTaskResult.TASK_CANCELED, null);
                        // Returning here skips the rest of the loop, so no other status can
                        // overwrite TASK_CANCELED.
                        return;
                    }
                    // Check if we're paused
                    if ((runArgs.pauseEvent != null) && runArgs.pauseEvent.WaitOne(0))
                    {
                        // This waits up to 5000 ms for the pause event. The result decides whether
                        // this pass reads. When the event is not signalled, the pass reads.
                        if (!runArgs.pauseEvent.WaitOne(5000))
                        {
                            // A pass that skips the read loops back to the cancel check without
                            // touching lastRecTime, so time spent paused counts toward WaitTime.
                            bProceed = false;
                        }
                        else
                        {
                            bProceed = true;
                        }
                    }
                    else
                    {
                        bProceed = true;
                    }

                    if (bProceed && !bDone)
                    {
                        // Process receipt of clock data
                        iNewChars = runArgs.clock.ProcessReceivedClockData(runArgs.cancelEvent);

                        // A negative count means the read failed; the clock's own last error
                        // becomes the task message.
                        if (iNewChars < 0)
                        {
                            bDone = true;
                            SetStatusDone(ClockTaskResult.TASK_FAIL, runArgs.clock.LastErrorMessage);
                        }
                        else
                        {
                            if (iNewChars > 0)
                            {
                                // Update last received character time
                                lastRecTime = DateTime.Now;
                            }

                            // Check if done receiving data
                            if (m_taskParams.WaitTime > 0)
                            {
                                TimeSpan ts = DateTime.Now - lastRecTime;
                                // For example, with WaitTime 2000 and data last seen at
                                // 10:00:00.000, passes that return zero characters keep looping
                                // until a pass after 10:00:02.000 finds more than 2000 ms have
                                // elapsed.
                                if (ts.TotalMilliseconds > m_taskParams.WaitTime)
                                {
                                    SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
                                    bDone = true;
                                }
                            }
                            else
                            {
                                // A WaitTime of zero or less means one read pass and no wait for
                                // more data.
                                SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
                                bDone = true;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // This also catches the InvalidCastException from the run-argument cast and any
                // exception thrown while reading.
                SetStatusDone(ClockTaskResult.TASK_FAIL, e.Message);
            }
        }

        #endregion
    }
}
