using System;

namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Class definition for the clock message task
    /// This task sends a message
    /// </summary>
    public class ClockMessageTaskArgs : ClockTaskArgs
    {
        /// <summary>
        /// The message text after the terminal suffix has been removed. The Message setter goes
        /// through parsing, so it is never stored raw.
        /// </summary>
        protected string m_message;

        public ClockMessageTaskArgs()
            : base()
        {
        }

        public ClockMessageTaskArgs(string msg)
            : base()
        {
            ParseTaskArguments(msg);
        }

        public string Message
        {
            get
            {
                return m_message;
            }
            set
            {
                ParseTaskArguments(value);
            }
        }

        public override bool ParseTaskArguments(string cmdArgs)
        {
            try
            {
                // On empty input the message is cleared and the terminal address and app ID are
                // reset to 33 and 65 before returning false. The message task then fails on the
                // null message.
                if (String.IsNullOrEmpty(cmdArgs))
                {
                    m_message = null;
                    this.TerminalAddr = AEClock.DEFAULT_TERMINAL_ADDR;
                    this.TerminalAppID = AEClock.DEFAULT_TERMINAL_APPID;
                    throw new Exception("Missing message command arguments");
                }

                string arg = cmdArgs.Trim();

                // Look for ending terminal ID add on string
                int nEnd = ExtractTerminalID(arg);

                // See if there are additional parameters and remove them from the message
                if (nEnd > 0)
                {
                    arg = arg.Substring(0, nEnd);
                    // Remove any spaces left between the message and the suffix.
                    arg = arg.Trim();
                }

                m_message = arg;
                return true;
            }
            catch(Exception)
            {
                return false;
            }

        }

    };

    /// <summary>
    /// Parses user-entered messages. The bare time commands T00, TS00 and TS01 get the current time
    /// appended as yyMMddHHmmss: host local time for T00 and TS00, UTC for TS01. For example, TS00
    /// at 2024-03-05 14:07:09 becomes TS00240305140709.
    /// </summary>
    public class ClockUserMessageTaskArgs : ClockMessageTaskArgs
    {
        public override bool ParseTaskArguments(string cmdArgs)
        {
            try
            {
                if (base.ParseTaskArguments(cmdArgs) == true)
                {
                    // Add time and date if user requests set time command
                    if (m_message == "T00")
                    {
                        m_message += DateTime.Now.ToString("yyMMddHHmmss");
                    }
                    if (m_message == "TS00")
                    {
                        m_message += DateTime.Now.ToString("yyMMddHHmmss");
                    }
                    if (m_message == "TS01")
                    {
                        m_message += DateTime.UtcNow.ToString("yyMMddHHmmss");
                    }

                    // Replace any ^ with RS control character
                    m_message = m_message.Replace('^', (char)ClockUCSDataRecord.nRS);

                    return (true);
                }
                else
                {
                    return (false);
                }
            }
            catch (Exception)
            {
                return (false);
            }
        }
   }


    /// <summary>
    /// Sends one message string to the clock's terminal. The text comes from ClockMessageTaskArgs,
    /// already stripped of its terminal suffix.
    /// </summary>
    public class ClockMessageTask : ClockArgTaskBase<ClockMessageTaskArgs>
    {
        protected override void Initialize()
        {
            base.Initialize();

            m_name = "Message";
            Description = "Clock Message Task";
        }

        public ClockMessageTask() : base()
        {
            Initialize();
            m_taskParams = new ClockMessageTaskArgs();
         }

        public ClockMessageTask(ClockMessageTaskArgs args) : base()
        {
            Initialize();

            SetTaskParams(args);
       }
        /// <summary>
        /// Overridden base class method to run the set clock message task on a separate thread
        /// wait for a command thread message to indicate the end of the process
        /// </summary>
        protected override void DoTask(object oRunArgs)
        {
            try
            {
                SetStatusStart();

                // Check for missing task control arguments
                if (oRunArgs == null)
                {
                    throw new ArgumentException("Task control arguments not set for message task");
                }

                // Check control arguments for validity
                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;
                if (runArgs.clock == null)
                {
                    throw new ArgumentException("No clock specified for messasge task");
                }

                if (m_taskParams == null)
                {
                    throw new ArgumentException("Task parameters not set for message task");
                }

                // Validate the  message
                if ((m_taskParams.Message == null) || (m_taskParams.Message.Length == 0))
                {
                    throw new Exception("Missing or invalid message data");
                }

                // Send the message
                if (runArgs.clock.SendClockData(m_taskParams.Message,
                                                 runArgs.cancelEvent,
                                                m_taskParams.TerminalAppID,
                                               m_taskParams.TerminalAddr, 
                                                m_taskParams.TerminalCtrlAddr) < 0)
                {
                    throw new Exception("Error: Unable to send message to clock");
                }
 
                SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
            }

            catch(Exception ex)
            {
                SetStatusDone(ClockTaskResult.TASK_FAIL, ex.Message);
            }
        }
    }

}
