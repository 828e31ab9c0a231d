using System;
using System.Threading;

namespace GALVEFEN.AEClocks 
{
    /// <summary>
    /// Class definition for the clock sleep delay task
    /// This object allows you to Sleep in the middle of running of a clock script
    /// Parameters are the number of milliseconds to sleep
    /// </summary>
    public class ClockSleepTask : ClockArgTaskBase<ClockSleepTaskArgs>
    {
        /// <summary>
        /// Initialize runs twice for each sleep task: once from the base constructor through
        /// virtual dispatch, and again from this class's constructor. Both runs set the same
        /// values.
        /// </summary>
        protected override void Initialize()
        {
            base.Initialize();

            m_name = "Wait";
            Description = "Clock Wait Task";
        }

        public ClockSleepTask() : base()
        {
            Initialize();
            m_taskParams = new ClockSleepTaskArgs();
        }
        public ClockSleepTask(ClockSleepTaskArgs args) : base()
        {
            Initialize();
            m_taskParams = args;
        }

        /// <summary>
        /// Overridden base class method to run the clock sleep task on a separate thread for waiting
        /// </summary>
        protected override void DoTask(object oRunArgs)
        {
            SetStatusStart();
            
            // The cast throws InvalidCastException for any other run-argument type. For a null
            // argument, the first use of ctrlArgs throws NullReferenceException instead. Either
            // exception reaches RunTask's failure handling.
            ClockTaskCtrl.ClockTaskCtrlArgs ctrlArgs = (ClockTaskCtrl.ClockTaskCtrlArgs) oRunArgs;

            // Set a time off into the future equal to sleep time
            DateTime waitTimeOff            = DateTime.Now + TimeSpan.FromMilliseconds(m_taskParams.SleepTime);
            // A zero or negative SleepTime still runs the loop body once, so a done or canceled
            // status is always reported.
            TimeSpan waitTime               = TimeSpan.FromMilliseconds(m_taskParams.SleepTime);
        
            // Loop waiting for sleep time to run out
            do
            {
                // Recalculate the wait time
                waitTime = waitTimeOff - DateTime.Now;

                 // Cancel condition
                if(ctrlArgs.cancelEvent.WaitOne(0))
                {
                    SetStatusDone(ClockTaskResult.TASK_CANCELED, null);
                    return;         // Bail out
                }


                // The countdown is truncated to whole seconds. For example, 2.7 s left is shown as
                // "Waiting: 2".
                string msg = "Waiting: " + ((int) waitTime.TotalSeconds).ToString();
                SetStatus(ClockTaskStatus.TASK_RUNNING, ClockTaskResult.TASK_UNKNOWN, msg, 0);

                // Check to see if we are done waiting
                if (waitTime.TotalSeconds <= 0d)
                {
                    SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
                }
                else
                {
                    // Polling every 500 ms bounds cancel latency to about half a second. The wait
                    // can overshoot the requested time by up to that much.
                    Thread.Sleep(500);
                }
            } while(waitTime.TotalSeconds > 0d);
        }
    }

}
