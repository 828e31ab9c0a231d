using System;
using System.Linq;
using GALVEFEN.AEComm;

namespace GALVEFEN.AEClocks
{
    #region Task Arguments

    /// <summary>
    /// Arguments for clock dial modem task
    /// </summary>
    public class ClockDialModemTaskArgs : ClockTaskArgs
    {
        #region Fields

        /// <summary>
        /// Phone number to dial
        /// </summary>
        protected string m_phoneNumber;

        #endregion

        #region Properties

        public ClockDialModemTaskArgs()
        { }

        /// <summary>
        /// Get the phone number
        /// </summary>
        public string PhoneNumber
        {
            get { return m_phoneNumber; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Parse task arguments from a string
        /// </summary>
        /// <param name="cmdArgs">string containing the arguments</param>
        /// <returns>true if arguments successfully parsed</returns>
        public override Boolean ParseTaskArguments(String cmdArgs)
        {
            // A null cmdArgs throws on Trim and is caught below, so the method returns false
            // instead of throwing.
            try
            {
                // Trim off leading and trailing blanks
                String sTrimmedArgs = cmdArgs.Trim();

                // Split on spaces and commas
                String[] argSplit = sTrimmedArgs.Split(new char[] {' ', ','});

                // See if there are any non-numeric parts in the phone number string
                Boolean foundNonNumber = false;
                long v;
                foreach(String s in argSplit)
                {
                    // Each part must parse as an Int64, so a single part above 9223372036854775807
                    // or with a sign other than a leading plus or minus fails.
                    if (!Int64.TryParse(s, out v))
                    {
                        foundNonNumber = true;
                    }
                }

                // If phone number has non-numeric parts, task fails
                if (foundNonNumber)
                {
                    return false;
                }

                // Store the phone number
                m_phoneNumber = sTrimmedArgs;

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        #endregion
    }
    #endregion

    /// <summary>
    /// Clock dial modem task
    /// </summary>
    public class ClockDialModemTask : ClockArgTaskBase<ClockDialModemTaskArgs>
    {
        #region Abstract method implementations

        protected override void Initialize()
        {
            base.Initialize();
            m_name = "Dial Modem";
            Description = "Dial Modem Task";
        }

        public ClockDialModemTask()
        {
            Initialize();
        }

        public ClockDialModemTask(ClockDialModemTaskArgs args)
        {
            Initialize();
            SetTaskParams(args);
        }

        /// <summary>
        /// Dial modem
        /// </summary>
        /// <param name="oRunArgs">clock control arguments</param>
        protected override void DoTask(object oRunArgs)
        {
            try
            {
                SetStatusStart();

                if (oRunArgs == null)
                {
                    throw new ArgumentException("Task control arguments not set for dial modem task");
                }

                // The controller arguments and the channel cast both throw InvalidCastException
                // when the types do not match, which is reported as TASK_FAIL.
                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;
                if (runArgs.clock == null)
                {
                    throw new ArgumentException("No clock specified for dial modem task");
                }
                if (m_taskParams == null)
                {
                    throw new ArgumentException("Task parameters not set for dial modem task");
                }

                IAEClockSerialComm clockComm = 
                    (IAEClockSerialComm)runArgs.clock.GetClockCommChannel();
                if (clockComm == null)
                {
                    throw new Exception("Error: Clock communication channel has not been set");
                }

                CAECommChanSerialArgs serialParams = clockComm.GetCommParams();

                // Dialing only applies to a channel set up as a modem. Any other comm type fails
                // the task before any settings change.
                if (serialParams.CommType != CommType.MODEM)
                {
                    throw new Exception("Comm channel is not configured Modem operation");
                }

                // Set the modem phone number
                if ((m_taskParams.PhoneNumber == null) || (m_taskParams.PhoneNumber.Length == 0))
                {
                    throw new Exception("Missing or invalid phone number");
                }

                // The number has to be written into the channel parameters before Dial, because
                // Dial takes no number of its own.
                serialParams.PhoneNumber = m_taskParams.PhoneNumber;
                
                // The second argument is passed as false here as it is in the reset task. A false
                // return fails the task before dialing.
                if (!clockComm.SetCommParams(serialParams, false))
                {
                    throw new Exception("Error: Unable to set phone number. Comm channel may be in use");
                }
                
                // Dial the modem
                if (!clockComm.Dial())
                {
                    throw new Exception("Error: Unable to successfully dial " + m_taskParams.PhoneNumber);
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
