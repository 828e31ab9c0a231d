using System;
using GALVEFEN.AEComm;

namespace GALVEFEN.AEClocks
{
    #region Task Arguments

    /// <summary>
    /// Arguments for clock reset serial comm task
    /// </summary>
    public class ClockResetSerialCommTaskArgs : ClockTaskArgs
    {
        #region Fields

        /// <summary>
        /// New serial port baud rate
        /// </summary>
        protected SerialBaud m_baudRate;

        /// <summary>
        /// New serial port data bits
        /// </summary>
        protected int m_dataBits;

        /// <summary>
        /// New serial port stop bits
        /// </summary>
        protected int m_stopBits;

        /// <summary>
        /// New serial port parity
        /// </summary>
        protected int m_parity;
        #endregion

        #region Properties

        /// <summary>
        /// These defaults stay in effect for any field that parsing does not assign.
        /// </summary>
        public ClockResetSerialCommTaskArgs()
        {
            // Set sensible defaults
            m_baudRate = SerialBaud.BAUD_57600;
            m_dataBits = 7;
            m_stopBits = 1;
            m_parity = 1;
        }

        /// <summary>
        /// Get the baud rate
        /// </summary>
        public SerialBaud BaudRate
        {
            get { return m_baudRate; }
        }

        /// <summary>
        /// Get the data bits
        /// </summary>
        public int DataBits
        {
            get { return m_dataBits; }
        }

        /// <summary>
        /// Get the stop bits
        /// </summary>
        public int StopBits
        {
            get { return m_stopBits; }
        }

        /// <summary>
        /// Get the parity
        /// </summary>
        public int Parity
        {
            get { return m_parity; }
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
            // Valid serial port parameters
            int[] validBaudRates = { 110, 150, 300, 1200, 2400, 4800, 9600, 19200, 38400, 57600, 115200, 230400, 460800, 921600 };

            try
            {
                // A null or empty string is rejected before Trim, so it cannot throw a
                // NullReferenceException.
                if (String.IsNullOrEmpty(cmdArgs))
                {
                    throw new ArgumentException("Missing or invalid task arguments for reset comm task");
                }

                // Trim off leading and trailing blanks
                String sTrimmedArgs = cmdArgs.Trim();

                // Split on / delimiter
                String[] splitString = sTrimmedArgs.Split(new char[] {'/'},
                    StringSplitOptions.RemoveEmptyEntries);
                // Parts beyond the fifth are not checked.
                if ((splitString == null) || (splitString.Length < 5))
                {
                    throw new ArgumentException("Invalid task arguments for reset comm task");
                }
                try
                {
                    // First string is the COM port. Ignoring it since cannot set via task
                    // Need to check it though
                    String sComPort = splitString[0].ToUpper();

                    // Second string is the baud rate
                    int selectedBaudRate = Int32.Parse(splitString[1]);
                    int iNdx = Array.IndexOf(validBaudRates, selectedBaudRate);
                    if (iNdx < 0)
                    {
                        throw new Exception("Invalid baud rate specified for reset comm task");
                    }

                    // Third string is the parity
                    char parity = Char.ToLower(splitString[2][0]);
                    if ((parity != 'o') && (parity != 'e') && (parity != 'n'))
                    {
                        throw new Exception("Invalid parity specified for reset comm task");
                    }

                    // Fourth string is the data bits
                    int dataBits = Int32.Parse(splitString[3]);
                    if ((dataBits != 7) && (dataBits != 8))
                    {
                        throw new Exception("Invalid number of data bits specified for reset comm task");
                    }

                    // Fifth string is the stop bits
                    int stopBits = Int32.Parse(splitString[4]);
                    if ((stopBits != 1) && (stopBits != 2))
                    {
                        throw new Exception("Invalid number of stop bits specified for reset comm task");
                    }

                    // Store the validated settings
                    m_baudRate = (SerialBaud)selectedBaudRate;
                    m_parity = (parity == 'n') ? (int)System.IO.Ports.Parity.None :
                        ((parity == 'o') ? (int)System.IO.Ports.Parity.Odd : (int)System.IO.Ports.Parity.Even);
                    m_dataBits = dataBits;
                    m_stopBits = stopBits;
                    return true;
                }
                catch (Exception)
                {
                    // Every validation or parse error inside is rethrown as one ArgumentException,
                    // which the outer catch turns into false.
                    throw new ArgumentException("Invalid task arguments for reset comm task");
                }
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
    /// Clock change serial communication settings
    /// </summary>
    public class ClockResetSerialCommTask : ClockArgTaskBase<ClockResetSerialCommTaskArgs>
    {
        #region Abstract method implementations

        protected override void Initialize()
        {
            base.Initialize();
            m_name = "Reset Comm";
            Description = "Reset serial communication task";
        }

        public ClockResetSerialCommTask()
        {
            Initialize();
        }

        public ClockResetSerialCommTask(ClockResetSerialCommTaskArgs args)
        {
            Initialize();
            SetTaskParams(args);
        }

        /// <summary>
        /// Perform reset serial comm task
        /// </summary>
        /// <param name="oRunArgs">clock control arguments</param>
        protected override void DoTask(object oRunArgs)
        {
            try
            {
                SetStatusStart();

                if (oRunArgs == null)
                {
                    throw new ArgumentException("Task control arguments not set for reset comm task");
                }

                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;
                if (runArgs.clock == null)
                {
                    throw new ArgumentException("No clock specified for reset comm task");
                }
                if (m_taskParams == null)
                {
                    throw new ArgumentException("Task parameters not set for reset comm task");
                }

                // The channel must be serial. A different implementation makes the cast throw, and
                // the task fails through the outer catch.
                IAEClockCommChan clockCommIfc = runArgs.clock.GetClockCommChannel();
                if (clockCommIfc != null)
                {
                    IAEClockSerialComm clkSerialComm = (IAEClockSerialComm)clockCommIfc;
                    // The current parameters are read first, so fields not set below, such as the
                    // phone number and comm type, keep their values.
                    CAECommChanSerialArgs serialArgs = clkSerialComm.GetCommParams();

                    // Change the serial parameters
                    serialArgs.BaudRate = m_taskParams.BaudRate;
                    serialArgs.DataBits = m_taskParams.DataBits;
                    serialArgs.StopBits = m_taskParams.StopBits;
                    serialArgs.Parity = m_taskParams.Parity;

                    // Set new comm parameters
                    if (clkSerialComm.SetCommParams(serialArgs, false))
                    {
                        // Task successful
                        SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
                    }
                    else
                    {
                        SetStatusDone(ClockTaskResult.TASK_FAIL, "Error: Unable to set parameters for reset comm task");
                    }
                }
                else
                {
                    throw new Exception("Communication interface for clock has not been set");
                }
            }
            catch (Exception e)
            {
                SetStatusDone(ClockTaskResult.TASK_FAIL, e.Message);
            }
        }

        #endregion
    }
}
