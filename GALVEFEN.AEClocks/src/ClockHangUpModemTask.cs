/*
 * Runs a modem hang-up for one clock as a task. The argument class accepts any argument string.
 * DoTask checks the run arguments and the clock, then takes the clock's comm channel as a serial
 * channel. It hangs up only when the channel's parameters say it is a modem, and any other channel
 * type still ends in success. Every failure, including a bad cast, is caught and reported through
 * SetStatusDone as TASK_FAIL with the exception message, so nothing is thrown to the caller.
 */
using System;
using GALVEFEN.AEComm;

namespace GALVEFEN.AEClocks
{
    #region Task Arguments

    /// <summary>
    /// Arguments for clock hang up modem task
    /// </summary>
    public class ClockHangUpModemTaskArgs : ClockTaskArgs
    {
        public ClockHangUpModemTaskArgs()
        { }

        /// <summary>
        /// Parse task arguments from a string
        /// </summary>
        /// <param name="cmdArgs">string containing the arguments</param>
        /// <returns>true if arguments successfully parsed</returns>
        public override Boolean ParseTaskArguments(String cmdArgs)
        {
            try
            {
                // Hang-up needs no parameters, so any input is accepted without the string being
                // read, null included.
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
    #endregion

    /// <summary>
    /// Clock hang up modem task
    /// </summary>
    public class ClockHangUpModemTask : ClockArgTaskBase<ClockHangUpModemTaskArgs>
    {
        #region Abstract method implementations

        /// <summary>
        /// Both constructors call this before anything else, so the name and description are set
        /// once base initialization has run.
        /// </summary>
        protected override void Initialize()
        {
            base.Initialize();
            m_name = "Hang Up Modem";
            Description = "Hang Up Modem Task";
        }

        public ClockHangUpModemTask()
        {
            Initialize();
        }

        public ClockHangUpModemTask(ClockHangUpModemTaskArgs args)
        {
            Initialize();
            // Initialize runs before the parameters are stored, so base state is in place first.
            SetTaskParams(args);
        }

        /// <summary>
        /// Perform modem hang up task
        /// </summary>
        /// <param name="oRunArgs">clock control arguments</param>
        protected override void DoTask(object oRunArgs)
        {
            try
            {
                SetStatusStart();

                if (oRunArgs == null)
                {
                    throw new ArgumentException("Task control arguments not set for hang up modem task");
                }

                // If oRunArgs is some other type, this cast throws InvalidCastException, which is
                // caught below and reported as TASK_FAIL.
                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;
                if (runArgs.clock == null)
                {
                    throw new ArgumentException("No clock specified for hang up modem task");
                }

                // A null channel casts to null and is caught by the check below, while a
                // non-serial channel throws InvalidCastException. Task parameters are not checked,
                // because this task never reads them.
                IAEClockSerialComm clockComm =
                    (IAEClockSerialComm)runArgs.clock.GetClockCommChannel();

                if (clockComm == null)
                {
                    throw new Exception("Error: Clock communication channel has not been set");
                }

                CAECommChanSerialArgs serialParams = clockComm.GetCommParams();

                // Only a modem channel has a call to end; for any other comm type nothing is done
                // and the task reports success.
                if (serialParams.CommType == CommType.MODEM)
                {
                    if (!clockComm.HangUp())
                    {
                        throw new Exception("Error: Unable to hang up modem");
                    }
                }

                // Task complete
                SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
            }
            catch (InvalidCastException e)
            {
                SetStatusDone(ClockTaskResult.TASK_FAIL, e.Message);
            }
            catch (Exception e)
            {
                SetStatusDone(ClockTaskResult.TASK_FAIL, e.Message);
            }
        }

        #endregion
    }
}
