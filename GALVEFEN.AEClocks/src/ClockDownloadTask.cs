using System;
using System.IO;
using GALVEFEN.AEComm;

namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Class definition for the clock file download task
    /// This type of task is used in clock script programs to load and parse a script program
    /// file form local or remote drives via clock comm task control.
    /// </summary>
    public class ClockDownloadTask : ClockArgTaskBase<ClockDownloadTaskArgs>
    {
        /// <summary>
        /// Sets the default name "Download". The constructor that takes arguments then replaces it
        /// with a name that includes the file name.
        /// </summary>
        protected override void Initialize()
        {
            base.Initialize();

            m_name = "Download";
            Description = "Download File Task";
        }

        public ClockDownloadTask() : base()
        {
            Initialize();
            m_taskParams = new ClockDownloadTaskArgs();
        }

        /// <summary>
        /// Constructor for clock download task object. 
        /// </summary>
        public ClockDownloadTask(ClockDownloadTaskArgs args) : base()
        {
            Initialize();
            SetTaskParams(args);

            // If args or its FileInfo is null, the exception is swallowed and the name stays
            // "Download". A missing parameter is reported later by DoTask.
            try
            { 
               m_name = "Download " + args.FileInfo.FileName;
            }
            catch(Exception)
            {
            }
        }

        /// <summary>
        /// Overridden base class method to run the download task 
        /// </summary>
        protected override void DoTask(object oRunArgs)
        {
            string readLine = null;                                     // Line read from download file
            // nBytesToTx stays -1 when the stream cannot seek. The percent computed from it is
            // then negative, and it is still reported as progress.
            long nBytesTx, nBytesTxTotal, nBytesToTx = -1;              // Number of bytes sent and sent total and bytes to transmit
            int prevPercent, currPercent;                               // Previuos, current percent complete; used for status update
            bool taskCanceled = false;                                  // Flag to show task cancelled
            string clockScriptFile;
            IAEClockCommChan pcc = null;

            try
            {
                clockScriptFile = null;
                SetStatusStart();

                // Check for missing clock download task parameters
                if (this.m_taskParams == null)
                {
                    throw new ArgumentException("Task parameters not set for clock download task");
                }

                // Check for missing task control arguments
                if (oRunArgs == null)
                {
                    throw new ArgumentException("Task control arguments not set for download task");
                }



                // Check control arguments for validity
                ClockTaskCtrl.ClockTaskCtrlArgs runArgs = (ClockTaskCtrl.ClockTaskCtrlArgs)oRunArgs;
                if (runArgs.clock == null)
                {
                    throw new ArgumentException("No clock specified for download task");
                }

                // Verify download parameters
                clockScriptFile = m_taskParams.FileInfo.FullPath;
                if (clockScriptFile == null)
                {
                    throw new Exception("Invalid or missing file name in download task.");
                }

                // Get a clock comm channel
                pcc = runArgs.clock.GetClockCommChannel();
                if (pcc == null)
                {
                    throw new ArgumentException("Clock communication channel not specified for download task");
                }

                // Open the download stream
                Stream dlStream = runArgs.clock.GetDownloadStream(clockScriptFile);

                // The using block accepts a null stream, so the null check inside it raises the
                // open-failure error and the stream is still disposed on every path.
                using (dlStream)
                {
                    prevPercent = 0;
                    if (dlStream == null)
                    {
                        throw new Exception("Cannot open download file: " + clockScriptFile);
                    }

                    // Send the file
                    StreamReader dl = new StreamReader(dlStream);

                    using (dl)
                    {
                        taskCanceled = false;
                        nBytesToTx = -1;    // Unkown at this point

                        if (dl.BaseStream.CanSeek)
                        {
                            nBytesToTx = dl.BaseStream.Length;
                        }

                        nBytesTxTotal = 0;
                        // The cancel event is tested without waiting before each line. The
                        // assignment inside the condition records why the loop ended, so
                        // cancellation can be told apart from end of file.
                        while (!dl.EndOfStream && !(taskCanceled = runArgs.cancelEvent.WaitOne(0)))
                        {
                            // Read line from file
                            readLine = dl.ReadLine();

                            // Clear receive buffer of stale or unexpected data
                            pcc.ClearBuffer();

                            // Send binary data block
                             nBytesTx = runArgs.clock.SendClockData(readLine,
                                                                   runArgs.cancelEvent,
                                                                   m_taskParams.TerminalAppID,
                                                                        m_taskParams.TerminalAddr,
                                                                        m_taskParams.TerminalCtrlAddr);
                            // A negative count means the send failed. Each line gets exactly one
                            // retry; a second failure aborts the whole download.
                            if (nBytesTx < 0)
                            {
                                // Retry after a communications failure
                                nBytesTx = runArgs.clock.SendClockData(readLine, 
                                                                     runArgs.cancelEvent,
                                                                        m_taskParams.TerminalAppID,
                                                                        m_taskParams.TerminalAddr,
                                                                        m_taskParams.TerminalCtrlAddr);

                            }

                            if (nBytesTx < 0)
                            {
                                throw new Exception("Error: Unable to complete file download");
                            }


                            // Update status and percent complete
                            nBytesTxTotal += readLine.Length;
                            currPercent = (int)(((double)nBytesTxTotal / (double)nBytesToTx) * 100.0);
                            // A status event is raised only when the whole-number percent changes,
                            // which limits events on large files.
                            if (currPercent != prevPercent)
                            {
                                string msg = String.Format("Downloading File ({0}%)", currPercent);

                                SetStatus(ClockTaskStatus.TASK_RUNNING,
                                          ClockTaskResult.TASK_UNKNOWN,
                                          msg,
                                          currPercent);

                                prevPercent = currPercent;
                            }
                        }
                    }
                }

                if (taskCanceled) 
                {
                    SetStatusDone(ClockTaskResult.TASK_CANCELED, null);
                }
                else
                {
                    SetStatusDone(ClockTaskResult.TASK_SUCCESS, null);
                }
            }

            catch(Exception ex)
            {
                // Any failure, including missing parameters, is reported as TASK_FAIL with the
                // message only. The exception is not rethrown, so RunTask's catch blocks never see
                // it.
                SetStatusDone(ClockTaskResult.TASK_FAIL, ex.Message);
            }
        }

    }
}
