/*
 * Runs clock task sequences one at a time on a dedicated thread, with pause, resume, cancel and
 * timed retries. Callers queue sequences with AppendSequence and start them with RunNextSequence
 * or RunSequence. The thread runs ProcessSequence, which makes one or more attempts, each calling
 * ProcessSequenceTasks to start the sequence's tasks in order as .NET Tasks. Pause, Resume and
 * Cancel only set or clear three ManualResetEvents that the worker waits on, and they act only in
 * the states the worker has published through Status. Each state change is reported synchronously
 * through ClockTaskCtrlEvent on the thread that made it.
 */
using System;
using System.Threading;
using System.Collections.Concurrent;
using System.Threading.Tasks;

namespace GALVEFEN.AEClocks
{
    public class ClockTaskCtrl
    {
        /// <summary>
        /// The worker reaches these through ClockTaskCtrlArgs. RunSequence puts them back to run
        /// set, pause and cancel cleared before each start.
        /// </summary>
        protected ManualResetEvent   m_runEvent;
        protected ManualResetEvent   m_pauseEvent;
        protected ManualResetEvent   m_cancelEvent; 

        /// <summary>
        /// Sequences waiting for RunNextSequence; a sequence leaves this queue when it is dequeued
        /// to run.
        /// </summary>
        protected ConcurrentQueue<ClockTaskSequence> m_sequences;
        protected ClockTaskSequence  m_activeSequence;

        /// <summary>
        /// Non-null while a worker thread exists. RunSequence refuses to start while it is set, and
        /// ProcessSequence clears it as the thread ends.
        /// </summary>
        protected Thread             m_taskCtrlThread;

        protected  ClockTaskCtrlStatus m_ctrlStatus;
        protected string             m_statusMessage;

        /// <summary>
        /// One lock for status, message and active sequence, so FireUpdateEvent can read all three
        /// as one snapshot. Monitor locks are re-entrant, which the nested locks in FireUpdateEvent
        /// and OnClockTaskStatusEvent rely on.
        /// </summary>
        protected object m_propLock;
        
        protected AEClock            m_parentClock;

        /// <summary>
        /// Zero-based: the 1-based task number minus one, written when a task finishes or a cancel
        /// arrives while a task runs; -1 from each start until then.
        /// </summary>
        protected int                m_lastRunTaskIndex;

        /// <summary>
        /// Data and keep-alive records counted by OnClockDataRecordEvent during the current
        /// attempt. They are zeroed at the start of each attempt and copied into the sequence when
        /// the thread ends.
        /// </summary>
        protected int m_dataRecordCount; 
        protected int m_kAliveCount; 

        protected bool               bVerboseMessages;

        public event EventHandler<ClockTaskCtrlEventArgs>     ClockTaskCtrlEvent;

        // intialize member variables
        private void Initialize()
        {
            // The pause and cancel events start cleared. The run event starts set, and pause works
            // by setting the pause event and clearing the run event.
            m_pauseEvent        = new ManualResetEvent(false);
            m_cancelEvent       = new ManualResetEvent(false);
            // Pause resets the run event, so while paused, the wait on the run event and cancel
            // event blocks until resume or cancel.
            m_runEvent          = new ManualResetEvent(true);
            m_ctrlStatus        = ClockTaskCtrlStatus.TASK_CTRL_STOPPED;
            m_propLock          = new object();
            m_lastRunTaskIndex  = -1;
            m_sequences         = new ConcurrentQueue<ClockTaskSequence>();
        }

        public ClockTaskCtrl()
        {
            Initialize();
        }

        /// <summary>
        /// Without a clock, as with the parameterless constructor, ProcessSequence skips the comm
        /// channel lock and record counting.
        /// </summary>
        public ClockTaskCtrl( AEClock oClock )
        {
            m_parentClock = oClock;
            Initialize();
        }
        protected object GetLockObject() { return m_propLock; }
        
        public int SequenceCount
        {
            get { return m_sequences.Count; }
        }

        // accessors to tell status or status message
        public ClockTaskCtrlStatus  Status 
        { 
            get 
            { 
                lock (GetLockObject())
                {
                    return m_ctrlStatus;
                }
            }
            protected set
            {    
                lock(GetLockObject())
                { 
                    m_ctrlStatus = value; 
                }
            }
        }
        public string   StatusMessage 
        { 
            get 
            { 
                lock (GetLockObject())
                {
                    return m_statusMessage;
                }
            }
            set
            {    
                lock(GetLockObject())
                { 
                    m_statusMessage = value; 
                }
            }
        }

        // fire an update event using information about the control
        protected void FireUpdateEvent()
        {
            EventHandler<ClockTaskCtrlEventArgs> handler = ClockTaskCtrlEvent;

            if ( handler != null )
            {
                ClockTaskCtrlEventArgs args = new ClockTaskCtrlEventArgs();
                lock (this.GetLockObject())
                {
                    args.ActiveSequence = this.ActiveSequence;
                    args.TaskControllerStatus = Status;
                    args.TaskControllerMessage = StatusMessage;
                } 

                handler( this, args );
            }
        }

        // accessors for the active sequence
        protected ClockTaskSequence ActiveSequence
        {
            get
            {
                lock(GetLockObject())
                {
                    return m_activeSequence;
                }
            }
            set
            {
                lock(GetLockObject())
                {
                    m_activeSequence = value;
                }
            }
        }

        // pause, resume and cancel command
        public void Pause()
        {
            // Ignored unless RUNNING, so a pause during STARTING or STOPPING has no effect. The
            // run event is cleared before the pause event is set, so a worker woken by the pause
            // already finds the run event cleared when it waits to resume.
            if (this.Status == ClockTaskCtrlStatus.TASK_CTRL_RUNNING){
                m_runEvent.Reset();
                m_pauseEvent.Set();
            }
        }

        public void Resume()
        {
           // Clearing the pause event unblocks a pause that happened during a retry wait. A
           // pause during a task is released by setting the run event.
           if (this.Status == ClockTaskCtrlStatus.TASK_CTRL_PAUSED) 
           {
                m_pauseEvent.Reset();
                m_runEvent.Set();
           }
        }

        public void Cancel()
        {
            // Only signals. The worker notices at its next wait or its next one-second retry tick
            // and publishes STOPPING, then STOPPED, itself. The event stays set until the next
            // RunSequence.
            if (this.Status == ClockTaskCtrlStatus.TASK_CTRL_RUNNING || this.Status == ClockTaskCtrlStatus.TASK_CTRL_PAUSED) 
                m_cancelEvent.Set();
        }
 
        public void AppendSequence(ClockTaskSequence seq)
        {
            // Starts nothing; RunNextSequence takes sequences in the order they were appended.
            m_sequences.Enqueue(seq);
        }


        // used to run a sequence of tasks ( non-blocking)
        public bool RunNextSequence(  )
        {
            // Dequeues only when STOPPED. Once a sequence is dequeued it returns true, whatever
            // RunSequence returns, and the sequence is not put back. It returns false when busy or
            // when the queue is empty.
            if( this.Status == ClockTaskCtrlStatus.TASK_CTRL_STOPPED)
            {
                ClockTaskSequence seq;

                if(m_sequences.Count > 0 && m_sequences.TryDequeue(out seq))
                {
                    RunSequence(seq);
                    return true;
                }
            }
            return false;
        }

        // used to run a specific task sequence
        public bool RunSequence( ClockTaskSequence seq )
        {
            try
            {
                // Starts only when there is no worker thread and the status is STOPPED; otherwise
                // it returns false at once. STARTING is published before the thread starts, so a
                // second call in the meantime fails the STOPPED check. Returns without waiting for
                // the run to finish.
                if( m_taskCtrlThread == null && this.Status == ClockTaskCtrlStatus.TASK_CTRL_STOPPED)
                {
                    m_taskCtrlThread = new  Thread(this.ProcessSequence);
                    m_taskCtrlThread.Name = "Clock Task Control Sequence";

                    m_pauseEvent.Reset();
                    m_cancelEvent.Reset();
                    m_runEvent.Set();
                    m_lastRunTaskIndex = -1;

                    ClockTaskCtrlArgs  args = new ClockTaskCtrlArgs(m_parentClock, seq, m_runEvent, m_pauseEvent, m_cancelEvent );

                    this.StatusMessage = "Starting " + seq.Name;
                    this.Status        = ClockTaskCtrlStatus.TASK_CTRL_STARTING;
                    FireUpdateEvent();

                    m_taskCtrlThread.Start(args);

                    return true;
                }
                return false;
            }
            catch(System.Threading.ThreadStartException )
            {
                // If the thread did start, the cancel event asks it to stop, and it publishes its
                // own final status.
                if (m_taskCtrlThread != null && m_taskCtrlThread.IsAlive)
                    m_cancelEvent.Set();

                this.Status = ClockTaskCtrlStatus.TASK_CTRL_STOPPED;
                FireUpdateEvent();
                return false;
            }
            catch(Exception )
            {
                // When no thread is running, dropping the reference lets a later call start one. A
                // null seq ends up here, through seq.Name, and the call returns false.
                if (m_taskCtrlThread != null && m_taskCtrlThread.IsAlive)
                    m_cancelEvent.Set();
                else
                    m_taskCtrlThread = null;

                this.Status = ClockTaskCtrlStatus.TASK_CTRL_STOPPED;
                FireUpdateEvent();
                return false;
            }
        }

        // task processing function
        private void ProcessSequence(object oArgs) 
        {
            ClockSequencesStatus result;
            ClockTaskSequence seq = null;
            ClockTaskCtrlArgs cArgs = null;
            int sTime;
            bool bDone = false;
            bool bOwnsLock = false;
 
            try 
            {
                bDone = false;
                cArgs = (ClockTaskCtrlArgs)oArgs;
                seq = cArgs.taskSeq;
                if( seq == null) return;
                this.ActiveSequence = seq;
                if (cArgs.clock != null) 
                { 
                    if( cArgs.clock.GetClockCommChannel() != null )
                        bOwnsLock = cArgs.clock.GetClockCommChannel().AcquireLock(-1); 

                    // The finally block removes this with a new delegate instance. That works
                    // because delegates for the same method and target compare equal.
                    cArgs.clock.ClockDataRecordEvent += new EventHandler<ClockDataRecordEventArgs>(OnClockDataRecordEvent);
                }

                // Each pass is one attempt at the whole sequence. bDone is cleared only when a
                // retry is scheduled.
                while (!bDone)
                {
                    this.StatusMessage = "Processing task " + seq.Name;
                    this.Status   = ClockTaskCtrlStatus.TASK_CTRL_RUNNING;
                    FireUpdateEvent();
                    bDone = true;
                    // Counts restart each attempt, so the sequence ends up with the counts of its
                    // last attempt.
                    seq.DataRecordCount = 0;
                    seq.KeepAliveCount = 0;
                    m_dataRecordCount= m_kAliveCount = 0;

                    result = this.ProcessSequenceTasks( oArgs );

                    if (result == ClockSequencesStatus.TASK_SEQUENCE_ERROR)
                    {
                        this.StatusMessage = "Error processing task " + seq.Name;
                        // Only ERROR can lead to a retry; a cancelled result never does.
                        if ( seq.MaxRetry > 0 && (seq.RetryCount  < seq.MaxRetry) )
                        {
                            bDone = false;
                            bool bWaiting = true;
                            seq.RetryCount ++;
                            // false keeps RetryCount, which was just raised, so the limit is
                            // eventually reached.
                            seq.ResetSequence( false );

                            // With RetryInterval 0 the next attempt starts immediately.
                            if ( seq.RetryInterval > 0 )
                            {
                                sTime = seq.RetryInterval;
                                // Each pass sleeps one second, and sTime drops only on passes
                                // where the previous check found no pause, so the countdown holds
                                // while paused. With RetryInterval 3 and no pause, the messages
                                // show 003, 002, 001 and the wait lasts about three seconds.
                                while (sTime > 0)
                                {
                                    if( bWaiting)
                                    {
                                        this.StatusMessage = String.Format("Waiting {0} secs. to retry task {1}", sTime.ToString("D3") , seq.Name );
                                        this.Status   = ClockTaskCtrlStatus.TASK_CTRL_RUNNING;
                                        sTime--;
                                        FireUpdateEvent();
                                    }

                                    Thread.Sleep(1000);

                                    // Cancel is checked before pause, so cancelling while paused
                                    // ends the wait. The return leaves the loop, but finally still
                                    // runs.
                                    if (cArgs.cancelEvent.WaitOne(0) )
                                    {
                                        seq.StatusMessage = String.Format("Task {0} cancelled", seq.Name);
                                        this.StatusMessage = "";
                                        seq.Status = ClockSequencesStatus.TASK_SEQUENCE_CANCELED;
                                        this.Status   = ClockTaskCtrlStatus.TASK_CTRL_STOPPING;
                                        FireUpdateEvent();
                                        return;
                                    }
                                    else if (cArgs.pauseEvent.WaitOne(0) )
                                    {
                                        this.StatusMessage = String.Format("Task {0} paused", seq.Name);
                                        this.Status   = ClockTaskCtrlStatus.TASK_CTRL_PAUSED;
                                        bWaiting = false;
                                        FireUpdateEvent();
                                    }
                                    else {
                                        bWaiting = true;
                                    }
                                }
                            }
                        }
                        else  // exceeded retry count else -- stop
                        {
                            // Retries are used up; the loop ends because bDone is still true.
                            this.Status   = ClockTaskCtrlStatus.TASK_CTRL_STOPPING;
                            this.StatusMessage = "";
                            FireUpdateEvent();
                        }
                    }
                    else // task were successful cancelled or successful
                    {
                        // A result such as RUNNING or NOTRUN matches no case and also ends the
                        // loop with no status change.
                        switch (result)
                        {
                            case ClockSequencesStatus.TASK_SEQUENCE_CANCELED:
                                {
                                    this.Status   = ClockTaskCtrlStatus.TASK_CTRL_STOPPING;
                                    this.StatusMessage = "Task " + seq.Name + " cancelled";
                                    FireUpdateEvent();
                                }
                                break;
                            case ClockSequencesStatus.TASK_SEQUENCE_SUCCESS:
                                {
                                    this.Status   = ClockTaskCtrlStatus.TASK_CTRL_STOPPING;
                                    this.StatusMessage = "";
                                    FireUpdateEvent();
                                }
                                break;
                        }
                    }
                }
            }
            catch( Exception e)
            {
                // Any exception ends the run with the sequence marked ERROR, without a retry.
                this.Status   = ClockTaskCtrlStatus.TASK_CTRL_STOPPING;
                if ( seq != null ) 
                {
                    seq.Status        = ClockSequencesStatus.TASK_SEQUENCE_ERROR;
                    seq.StatusMessage = "Error. An exception occurred while processing the sequence" ;
                }
                this.StatusMessage = "";
            }
            finally
            {
                this.Status   = ClockTaskCtrlStatus.TASK_CTRL_STOPPED;
                if ( cArgs != null && cArgs.clock != null ) 
                {
                    // The clock's script data file name is cleared whenever a run ends, whatever
                    // the outcome.
                    cArgs.clock.ScriptDataFileName = null;
                    cArgs.clock.ClockDataRecordEvent -= new EventHandler<ClockDataRecordEventArgs>(OnClockDataRecordEvent);

                    if( bOwnsLock && cArgs.clock.GetClockCommChannel() != null )
                        cArgs.clock.GetClockCommChannel().ReleaseLock();
                }

                seq.DataRecordCount = m_dataRecordCount;
                seq.KeepAliveCount = m_kAliveCount;
                // Cleared before the STOPPED event below, so a listener can start the next sequence from it.
                m_taskCtrlThread = null;

                
                FireUpdateEvent();

                // Cleared only if it still holds this sequence, so a newer sequence already set by
                // another worker thread is kept.
                lock (GetLockObject())
                {
                    if (m_activeSequence == seq)
                        m_activeSequence = null;
                }
            }
        }

       private void OnClockDataRecordEvent(object sender, ClockDataRecordEventArgs args)
       {
           // Record types other than data and keep-alive are not counted.
           switch (args.DataRecord.CommRecordType )
           {
               case ClockUCSDataRecord.RecordType.Data: m_dataRecordCount++;
                   break;

               case ClockUCSDataRecord.RecordType.KeepAlive: m_kAliveCount++;
                   break;
           }
       }
        // handle status messages from the clock ( passes the messages on to thereceiving object)
        private void OnClockTaskStatusEvent(object sender, ClockTaskStatusEventArgs args)
        {
            lock (this.GetLockObject())
            {
                this.ActiveSequence.StatusMessage =  args.StatusMessage;
            }
            FireUpdateEvent();
        }

        // process a sequence
        private ClockSequencesStatus ProcessSequenceTasks( object oArgs )
        {
            bool    bDone;
            bool    bTaskMissing;
            int     nTotalTasks;
            int     nCurTask;
            int     nWhichEvent;
            int     nWhichResumeEvent;
            Task    oTask;
            ClockTaskBase    oCurrTask;
            // WaitAny returns the lowest index among signalled handles. In the running set, a
            // pause therefore wins over a cancel, and both win over task completion; in the paused
            // set, resume wins over cancel.
            WaitHandle[] oRunningWaitHandles = new WaitHandle[3]; 
            WaitHandle[] oPausedWaitHandles = new WaitHandle[2]; 

            ClockTaskCtrlArgs cArgs  = (ClockTaskCtrlArgs)oArgs;
            ClockTaskSequence taskSeq = cArgs.taskSeq;
            // Its token is given only to each Task's constructor, where cancelling stops a Task
            // that has not started yet.
            CancellationTokenSource cancelSource  = new CancellationTokenSource();

            bDone = false;
            bTaskMissing  = true;
            oCurrTask = null;
            oTask   = null;
            nCurTask = 1;

            try 
            {
                nTotalTasks = taskSeq.Count;
                if (nTotalTasks < 1 ) {
                    taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_SUCCESS;
                    taskSeq.StatusMessage = "No tasks found";
                    return taskSeq.Status;
                }
                
                oRunningWaitHandles[0] = cArgs.pauseEvent;
                oRunningWaitHandles[1] = cArgs.cancelEvent;

                oPausedWaitHandles[0]  = cArgs.runEvent;
                oPausedWaitHandles[1]  = cArgs.cancelEvent;

                taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_RUNNING;

                while (!bDone)
                {
                    // if no task has been started ( one was not passed), start it
                    if  (bTaskMissing )
                    {
                        oCurrTask = taskSeq.GetTaskAt( nCurTask );
                        // Subscribed for each task and removed when that task completes or in
                        // finally, so only the current task feeds OnClockTaskStatusEvent.
                        oCurrTask.ClockTaskStatusEvent += new EventHandler<ClockTaskStatusEventArgs>(OnClockTaskStatusEvent);

                        oTask = new Task( oCurrTask.RunTask, oArgs, cancelSource.Token );
                        bTaskMissing = false;
                        // Slot 2 is replaced for each new task. Its handle is signalled when the
                        // Task finishes in any way, including by an exception.
                        oRunningWaitHandles[2] = ((IAsyncResult)oTask).AsyncWaitHandle;
                        oTask.Start();

                        taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_RUNNING;
                        taskSeq.StatusMessage = "Executing " + oCurrTask.TaskName;
                        FireUpdateEvent();
                    }

                    nWhichEvent = WaitHandle.WaitAny( oRunningWaitHandles );

                    switch ( nWhichEvent )
                    {
                        case 0: // check for a pause
                            {
                                this.StatusMessage = "Paused";
                                taskSeq.StatusMessage = "Paused";
                                this.Status =  ClockTaskCtrlStatus.TASK_CTRL_PAUSED;
                                FireUpdateEvent();

                                // wait for the next event - cancel or continue
                                nWhichResumeEvent = WaitHandle.WaitAny( oPausedWaitHandles );

                                switch ( nWhichResumeEvent )
                                {
                                    // Resume has already cleared the pause event, so the next
                                    // WaitAny does not see the pause again.
                                    case 0 : // the run event was signaled,  continue processing
                                        this.StatusMessage = "Processing Sequence " + taskSeq.Name;
                                        taskSeq.StatusMessage = "Executing " + oCurrTask.TaskName;
                                        FireUpdateEvent();
                                        break;
                                    case 1 : // the cancel event was signaled,  stop processing
                                        // Ends without waiting for the running Task to finish.
                                        bDone = true;
                                        taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_CANCELED;
                                        cancelSource.Cancel();
                                        break;
                                }
                            }
                            break;

                        case 1 : // cancel received, stop the thread
                            // As with a cancel while paused, the method returns without waiting
                            // for the running Task.
                            m_lastRunTaskIndex = nCurTask - 1;

                            bDone = true;
                            taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_CANCELED;
                            System.Diagnostics.Debug.WriteLine("Sequence Cancelled\n");
                            cancelSource.Cancel();
                            break;

                        case 2: // task has completed
                            m_lastRunTaskIndex = nCurTask - 1;
                            oCurrTask.ClockTaskStatusEvent -= new EventHandler<ClockTaskStatusEventArgs>(OnClockTaskStatusEvent);

                            if ( oCurrTask.TaskResult == ClockTaskResult.TASK_SUCCESS)
                            {
                                if ( nCurTask < taskSeq.Count )
                                {
                                    nCurTask++;
                                    bTaskMissing = true;
                                }
                                else 
                                {
                                    bDone = true;
                                    taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_SUCCESS;
                                    taskSeq.StatusMessage = taskSeq.Name + " Completed";
                                    System.Diagnostics.Debug.WriteLine("Sequence complete\n");
                                }
                            } // task was not successful, end processing
                            else
                            {
                                // A faulted Task or TASK_FAIL gives ERROR with the task's own
                                // message, which lets ProcessSequence retry. TASK_CANCELED gives
                                // CANCELED, which does not retry. Any other result, such as
                                // TASK_UNKNOWN, counts as an error.
                                if (oTask.IsFaulted ||  oCurrTask.TaskResult == ClockTaskResult.TASK_FAIL )
                                {
                                    taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_ERROR;
                                    taskSeq.StatusMessage = oCurrTask.StatusMessage;
                                } 
                                else if ( oCurrTask.TaskResult == ClockTaskResult.TASK_CANCELED )
                                {
                                    taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_CANCELED;
                                    taskSeq.StatusMessage = "Cancelled";
                                }
                                else
                                {
                                    taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_ERROR;
                                    taskSeq.StatusMessage = "Error";
                                }
                                
                                bDone = true;
                            }
                            break;
                    } 


                } // while (!bDone)
                
            }
            // if running the task was cancelled
            catch(AggregateException  ae)
            {               
                // Classified by the exact type of the first inner exception only. An
                // AggregateException with no inner exceptions leaves the status as it was.
                if ( ae.InnerExceptions.Count > 0 )
                {
                    if( ae.InnerExceptions[0].GetType() == typeof(OperationCanceledException) )
                    {
                        taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_CANCELED;
                        taskSeq.StatusMessage = "Cancelled";
                        System.Console.WriteLine("Operation  Canceled");
                    }
                   else if ( ae.InnerExceptions[0].GetType() == typeof(TaskCanceledException) )
                    {
                        System.Console.WriteLine("Task Canceled");
                        taskSeq.StatusMessage = "Cancelled";
                        taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_CANCELED;
                    }
                    else
                    {
                        System.Console.Write("Exception ");
                        System.Console.WriteLine(ae.InnerExceptions[0].Message);
                        taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_ERROR;
                        taskSeq.StatusMessage = "An exception error occurred processing the task sequence";
                    }
                }
            }
            catch(OperationCanceledException oce)
            {
                // Reported as an error, not a cancel, and the status message is left unchanged.
                taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_ERROR;
            }
            catch(Exception e)
            {
                taskSeq.Status = ClockSequencesStatus.TASK_SEQUENCE_ERROR;
            }
            finally
            {
                // unhook the status handler
                if ( oCurrTask != null )
                {
                    oCurrTask.ClockTaskStatusEvent -= new EventHandler<ClockTaskStatusEventArgs>(OnClockTaskStatusEvent);
                }
            }
            
            // The sequence's own status is the result, so ProcessSequence sees whatever was last
            // written to it above.
            return taskSeq.Status;
        }
        // the variables that are passed into the call on the thread
        internal class ClockTaskCtrlArgs
        {
            public AEClock                  clock;

            public ManualResetEvent         runEvent;
            public ManualResetEvent         cancelEvent;
            public ManualResetEvent         pauseEvent;
            public ClockTaskSequence        taskSeq;

            public ClockTaskCtrlArgs(AEClock oC, 
                                    ClockTaskSequence seq,
                                    ManualResetEvent rEvent, 
                                    ManualResetEvent pEvent, 
                                    ManualResetEvent cEvent )
            {
                this.clock = oC;
                this.taskSeq = seq;
                this.runEvent = rEvent;
                this.pauseEvent = pEvent;
                this.cancelEvent = cEvent;
            }
        }
    }// end  ClockTaskCtrl class
}
