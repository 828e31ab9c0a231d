using System;
using System.IO;
using GALVEFEN.AEEngine;

namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Class definition for the set data log task arguments
    /// The arguments hold the path of the file the clock data is logged to.
    /// </summary>
    public class ClockSetDataLogTaskArgs : ClockTaskArgs
    {
        /// <summary>
        /// Path of the file clock data is logged to. The set data log task resolves a bare file
        /// name against the engine's data directory.
        /// </summary>
        public ClockFilePath FileInfo;
         public ClockSetDataLogTaskArgs()
            : base()
        {
            FileInfo = new ClockFilePath();
        }
      
       public ClockSetDataLogTaskArgs(string filePath)
            : base()
        {
            FileInfo = new ClockFilePath(filePath);
        }

        /// <summary>
        /// Returns false on any failure instead of throwing. A trailing terminal ID suffix is
        /// removed from the path by ExtractTerminalID.
        /// </summary>
        public override bool ParseTaskArguments(string cmdArgs)
        {
            try
            {
                if (String.IsNullOrEmpty(cmdArgs))
                {
                    throw new ArgumentException("Missing or invalid task arguments for set data log task");
                }

                // Pull the data log file path from the command argument string
                string arg = cmdArgs.Trim();
                  
                // Look for ending terminal ID add on string
                int nEnd = ExtractTerminalID(arg);

                // See if there are additional parameters and remove them from the file path
                if (nEnd > 0)
                {
                    arg = arg.Substring(0, nEnd);
                    // Trim so trailing spaces before the terminal ID do not
                    // stay in the path.
                    arg = arg.Trim();
                }

                FileInfo = new ClockFilePath(arg);
                if (FileInfo.FileName == null)
                {
                    throw new ArgumentException("Invalid file name specified in for data log file name");
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }

        }
     }

    public class ClockSetDataLogTask : ClockArgTaskBase<ClockSetDataLogTaskArgs>
    {
        protected override void Initialize()
        {
            base.Initialize();

            m_name = "SetDataLog";
            Description = "Set Data LogTask";
        }

        public ClockSetDataLogTask()
            : base()
        {
            Initialize();
            m_taskParams = new ClockSetDataLogTaskArgs();
        }

        public ClockSetDataLogTask(ClockSetDataLogTaskArgs args)
        {
            Initialize();
            SetTaskParams(args);
        }


        /// <summary>
        /// Overridden base class method to run the set data log task 
        /// </summary>
        protected override void DoTask(object oRunArgs)
        {
            try
            {
                SetStatusStart();

                // Check control arguments for validity
                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;

                if (String.IsNullOrEmpty(m_taskParams.FileInfo.FileName))
                {
                    throw new Exception("Missing or invalid clock data log file name");
                }

                string dirName = Path.GetDirectoryName(m_taskParams.FileInfo.FileName);

                // A file name with no directory part is placed in the engine storage's data
                // directory. If there is no engine, ScriptDataFileName is left unchanged, but the
                // task still reports success.
                if(String.IsNullOrEmpty(dirName))
                {
                    IAEEngine engine = runArgs.clock.GetClockEngine();
                    if (engine != null)
                    {
                        IAEClockDataStorage clockStorage = engine.GetEngineClockStorage();
                        dirName = clockStorage.DataDirectory;
                        runArgs.clock.ScriptDataFileName = Path.Combine(dirName, m_taskParams.FileInfo.FileName);
                    }
                }
                else
                { 
                    runArgs.clock.ScriptDataFileName = m_taskParams.FileInfo.FullPath;
                }
                SetStatusDone(ClockTaskResult.TASK_SUCCESS, "Clock data log file set to: " + runArgs.clock.ScriptDataFileName);
            }
            catch (Exception ex)
            {
                SetStatusDone(ClockTaskResult.TASK_FAIL, ex.Message);
            }
        }
    }

}
