/*
 * Carries one progress report for a clock task as public fields (task ID, percent complete, status
 * message, status and result), all set once through the constructor.
 */
using System;
using GALVEFEN.AEComm;
using NodaTime;

namespace GALVEFEN.AEClocks
{
    // event argument for a task status event
    public class ClockTaskStatusEventArgs : System.EventArgs
    {
        public int TaskID;
        public int PercentComplete;
        public String StatusMessage;
        public ClockTaskStatus TaskStatus;
        public ClockTaskResult TaskResult;
        public ClockTaskStatusEventArgs(int id, String statusMsg, ClockTaskStatus taskStatus, ClockTaskResult taskResult, int pc)
        {
            TaskID = id;
            StatusMessage = statusMsg;
            TaskStatus = taskStatus;
            TaskResult = taskResult;
            PercentComplete = pc;
        }
    }
}
