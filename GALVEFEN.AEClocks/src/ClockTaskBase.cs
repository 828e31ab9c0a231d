using System;
using System.Text;
using System.Threading;

namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Base class for every clock script task. It holds the name, status, result, retry counters
    /// and percent complete, and raises ClockTaskStatusEvent on every status change. Derived tasks
    /// override Initialize and DoTask.
    /// </summary>
    public class ClockTaskBase
    {
        public const int ClockMaxTaskRetry = 3;            // Number of times to retry a task before giving up

        protected string m_name;                                    // Friendly task name
        protected string m_description;                             // Task description
        protected string m_statusMessage;                           // Status message
        protected ClockTaskStatus m_taskStatus;                     // Task status
        protected ClockTaskResult m_taskResult;                     // Task result
        protected int m_maxRetry;                                   // Maximum number of allowable retries for this task
        protected int m_retryCount;                                 // Number of task retries attempted
        protected int m_taskID;                                     // Task ID
        protected int m_percentComplete;                            // Percent complete
        protected object m_propLock;                                // Lock object for property accessors

        // Define task status event and args
        public event EventHandler<ClockTaskStatusEventArgs> ClockTaskStatusEvent;

        /// <summary>
        /// The method initializes the task object private data and protected values.
        /// This method is virtual so it can be overridden in the derived class
        /// </summary>
        protected virtual void Initialize()
        {
            // The lock object is created first because every property accessor below locks on it.
            // If a derived Initialize ran before this, its accessor calls would fail.
            m_propLock = new object();
            // The retry limit starts at ClockMaxTaskRetry (3). The class shown only exposes it
            // through a getter, so it keeps that value.
            m_maxRetry = ClockMaxTaskRetry;
            m_retryCount = 0;
            m_taskStatus = ClockTaskStatus.TASK_NOTRUN;
            m_taskID = 0;
            m_percentComplete = 0;
        }

        /// <summary>
        /// The constructor for a clock task object calls the 
        /// initialize method to initialize the task properties
        /// </summary>
        public ClockTaskBase()
        {
            Initialize();
        }

        /// <summary>
        /// The method is used reset the task status so the task operation can be started over
        /// </summary>
        public void Reset()
        {
            // Reset clears the retry count, status and percent but leaves the last result and
            // status message in place until the next SetStatus.
            m_retryCount = 0;
            m_taskStatus = ClockTaskStatus.TASK_NOTRUN;
            m_percentComplete = 0;
        }

        /// <summary>
        /// Property for the task description text
        /// </summary>
        public string Description
        {
            get
            {
                string desc;

                lock (m_propLock)
                {
                    desc = m_description;
                }

                return desc;
            }

            set
            {
                lock (m_propLock)
                {
                    m_description = value;
                }
            }
        }

       /// <summary>
        /// Property for task status
        /// </summary>
        public ClockTaskStatus TaskStatus
        {
            get
            {
                ClockTaskStatus status;

                lock (m_propLock)
                {
                    status = m_taskStatus;
                }

                return status;
            }
        }

        /// <summary>
        /// Property for task result
        /// </summary>
        public ClockTaskResult TaskResult
        {
            get
            {
                ClockTaskResult result;

                lock (m_propLock)
                {
                    result = m_taskResult;
                }

                return result;
            }
            protected set
            {
                lock (m_propLock)
                {
                    m_taskResult = value;
                }
            }
        }
         /// <summary>
        /// Property for task ID
        /// </summary>
        public int TaskID
        {
            get
            {
                int nID;

                lock (m_propLock)
                {
                    nID = m_taskID;
                }

                return nID;
            }

            set
            {
                lock (m_propLock)
                {
                    m_taskID = value;
                }
            }
         }
         /// <summary>
        /// Property for task name
        /// </summary>
        public string TaskName
        {
            get
            {
                string name;

                lock (m_propLock)
                {
                    name = m_name;
                }

                return name;
            }

            set
            {
                lock (m_propLock)
                {
                    m_name = value;
                }
            }
        }

        /// <summary>
        /// The method sets the task status and task result and the event args and 
        /// fires an event informing any subscribers that the task status has changed.
        /// </summary>
        /// <param name="status">Status of the task</param>
        /// <param name="result">Results of the task</param>
        /// <param name="msg">Status message</param>
        /// <param name="pc">Percent complete</param>
        protected void SetStatus(ClockTaskStatus status, ClockTaskResult result, string msg, int pc)
        {

            // The event args are built inside the lock so the message, status, result and percent
            // in one notification always belong together.
            ClockTaskStatusEventArgs statusEventArgs;
            EventHandler<ClockTaskStatusEventArgs> statusEvent;

            // Set the status and result
            lock (m_propLock)
            {
               m_statusMessage = msg;
                m_taskStatus = status;
                m_taskResult = result;
                m_percentComplete = pc;

                // Get current status event args
                statusEventArgs = new ClockTaskStatusEventArgs(m_taskID, m_statusMessage, 
                                        m_taskStatus, m_taskResult, m_percentComplete);
                
                // If there are any subscribers, fire the event to inform them of the task's new status
                statusEvent = ClockTaskStatusEvent;
            }
            // The handler is copied to a local before the null test, so a subscriber removed
            // between the test and the call cannot cause a null invocation.
            if (statusEvent != null)
            {
                // Subscribers run after m_propLock is released, so a handler may wait for another
                // thread that reads these properties.
                statusEvent(this, statusEventArgs);
            }
        }

        protected void SetStatusStart()
        {
            StringBuilder sbStatus = new StringBuilder();

            sbStatus.AppendFormat("Task {0} Started", TaskName);
            SetStatus(ClockTaskStatus.TASK_RUNNING, ClockTaskResult.TASK_UNKNOWN, sbStatus.ToString(), 0);

        }

        protected void SetStatusDone(ClockTaskResult result, string info)
        {
            StringBuilder sbStatus = new StringBuilder();

            // If building the message throws (for example a TaskName getter failing), the catch
            // still marks the task complete with a fixed text, so subscribers always see an end
            // state.
            try
            {
                switch (result)
                {
                case ClockTaskResult.TASK_CANCELED:
                    sbStatus.AppendFormat("Task {0} Canceled. ", TaskName);
                    break;

                case ClockTaskResult.TASK_FAIL:
                    sbStatus.AppendFormat("Task {0} Failed. ", TaskName);
                    break;

                case ClockTaskResult.TASK_SUCCESS:
                    sbStatus.AppendFormat("Task {0} Complete. ", TaskName);
                    break;

                case ClockTaskResult.TASK_UNKNOWN:
                    sbStatus.AppendFormat("Task {0} ended. Unknown result. ", TaskName);
                    break;

                default:
                    sbStatus.AppendFormat("Task {0} ended. Unknown result. ", TaskName);
                    break;
                }

                // info is appended directly after the status phrase. That phrase ends with ". ",
                // so a result reads like "Task X Failed. <info>".
                if(!String.IsNullOrEmpty(info))
                {
                    sbStatus.Append(info);
                }
                SetStatus(ClockTaskStatus.TASK_COMPLETE, result, sbStatus.ToString(), 100);
        }
            catch (Exception)
            {
                SetStatus(ClockTaskStatus.TASK_COMPLETE, result, "Task <Unknown> Complete", 100);
            }
        }
        public string StatusMessage
        {
            get
            {
                string status;

                lock (m_propLock)
                {
                    status = m_statusMessage;
                }

                return status;
            }
        }
        /// <summary>
        /// RetryCount is not guarded by m_propLock, unlike the other properties. Negative values
        /// are ignored, so the count stays at 0 or above.
        /// </summary>
        public int RetryCount
        {
            get
            {
                return m_retryCount;
            }
            set
            {
                if (value >= 0)
                {
                    m_retryCount = value;
                }
            }
        }

        /// <summary>
        /// Property for number of retries we will do for this task
        /// </summary>
        public int MaxRetryCount
        {
            get
            {
                return m_maxRetry;
            }

        }

        protected virtual void DoTask(object oRunArgs)
        {
            // No separator is added, so a task named "Wait" reports "WaitDone".
            string msg = m_name + "Done";

            // Set the status and result to success
            SetStatus(ClockTaskStatus.TASK_COMPLETE, ClockTaskResult.TASK_SUCCESS, msg, 100);
            this.TaskResult = ClockTaskResult.TASK_SUCCESS;
       }

        /// <summary>
        /// The method runs the task with the given task control arguments
        /// </summary>
        public virtual void RunTask(object oRunArgs)
        {
            // Both catch blocks record the outcome and then rethrow, so the caller of RunTask
            // still sees the exception. A cancellation leaves the status as TASK_UNKNOWN with 0
            // percent. Any other exception leaves it TASK_COMPLETE with the full exception text as
            // the message.
            try
            {

                // Do the task
               DoTask(oRunArgs);
            }
            catch (OperationCanceledException)
            {
                SetStatus(ClockTaskStatus.TASK_UNKNOWN, ClockTaskResult.TASK_CANCELED, "Cancelled", 0);
                this.TaskResult = ClockTaskResult.TASK_CANCELED;
                throw;
            }
            catch (Exception ex)
            {
                SetStatus(ClockTaskStatus.TASK_COMPLETE, ClockTaskResult.TASK_FAIL, ex.ToString(), 0);
                this.TaskResult = ClockTaskResult.TASK_FAIL;
                throw;
            }
        }
    }
}
