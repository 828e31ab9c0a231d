/*
 * Keeps an ordered first-in first-out list of clock tasks, together with the name, status, retry
 * settings and record counts of one run. The task controller reads tasks by 1-based position
 * through GetTaskAt, which also records that task as CurrentTask. The controller writes Status and
 * StatusMessage as the run proceeds and calls ResetSequence before each retry. Name, description,
 * status, message, retry count and current task are read and written under one lock object; the
 * other settings are plain fields.
 */
using System;
using System.Linq;
using System.Collections.Concurrent;

namespace GALVEFEN.AEClocks
{
    public delegate void TaskStatusDelagate();
    /// <summary>
    /// Appended tasks stay in the queue and running them never removes them, so the same sequence
    /// can be reset and run again.
    /// </summary>
    public class  ClockTaskSequence
    {
        protected ConcurrentQueue<ClockTaskBase> m_tasks;
        protected Guid   m_ID;
        protected string m_name;
        protected string m_description;
        ClockSequencesStatus   m_status;
        protected string m_statusMessage;


        /// <summary>
        /// Guards the members that both the controller thread and callers touch; GetLockObject
        /// hands it out so derived classes lock on the same object.
        /// </summary>
        protected object m_propLock;

        /// <summary>
        /// m_retryCount counts retries already made, and the controller retries while it is below
        /// m_maxRetry, so a max of 0 means a single attempt. m_retryInterval is in seconds, counted
        /// down one per second by the controller.
        /// </summary>
        protected int  m_retryCount;
        protected int  m_maxRetry;
        protected int  m_retryInterval;
        protected ClockTaskSequeceType m_sequenceType;
        protected string m_sourceUrl;
        protected ClockTaskBase    m_currentTask;

        /// <summary>
        /// Defaults are: not run, no retries, a 60-second retry interval, type NONE and a freshly
        /// generated ID.
        /// </summary>
        public ClockTaskSequence()
        {
            m_tasks = new ConcurrentQueue<ClockTaskBase>();
            m_propLock    = new object();
            m_status      = ClockSequencesStatus.TASK_SEQUENCE_NOTRUN;
            m_retryCount  = 0;
            m_retryInterval = 60;
            m_maxRetry    = 0;
            m_name        = "<No Name>";
            m_sequenceType = ClockTaskSequeceType.NONE;
            m_ID = Guid.NewGuid();
            m_currentTask = null;
        }

        // create a sequence with a type
        public ClockTaskSequence( ClockTaskSequeceType st )
        {
            m_tasks = new ConcurrentQueue<ClockTaskBase>();
            m_propLock    = new object();
            m_status      = ClockSequencesStatus.TASK_SEQUENCE_NOTRUN;
            m_retryCount  = 0;
            m_retryInterval = 60;
            m_maxRetry    = 0;
            m_name        = "<No Name>";
            m_sequenceType = st;
            m_ID = Guid.NewGuid();
            m_currentTask = null;
        }
        protected object GetLockObject() 
        { 
            return m_propLock; 
        }
        
        /// <summary>
        /// Set as a side effect of GetTaskAt and cleared by ResetSequence, so it is the last task
        /// looked up, not necessarily one that is running.
        /// </summary>
        public ClockTaskBase   CurrentTask
        {
            get
            {
                lock(GetLockObject())
                {
                    return m_currentTask;
                }
            }
        }
        // number of tasks in the sequence
        public int Count 
        { 
            get
            {
                return m_tasks.Count();
            }
        }

        // append tasks to the sequencew
        public void Append( ClockTaskBase t )
        {
            m_tasks.Enqueue(t);
        }

        // append another task sequece to this sequence
        public void Append( ClockTaskSequence seq )
        {
            // Appending null or the sequence to itself does nothing. Each task of seq is reset and
            // queued here as the same object, so both sequences share it and a later reset through
            // either one affects both.
            if (seq == null) 
                return;
            else if ( this == seq )
                return;
            else
            {
                // GetTaskAt is 1-based and returns null for 0, so the first pass is dropped by the
                // null check and tasks 1..Count are copied, e.g. 1, 2, 3 for three tasks. Each
                // lookup also moves seq's CurrentTask.
                for( int n = 0; n <= seq.Count; n++)
                {
                    ClockTaskBase tb = seq.GetTaskAt(n);
                    if (tb != null)
                    {
                        tb.Reset();
                        this.Append(tb);
                    }
                }
            }
        }

        // accessors for the sequence name
        public string Name 
        { 
            get
            {  
                lock( GetLockObject() )
                {
                   return m_name;
                }
            }
            set
            {       
                lock( GetLockObject() )
                {
                    m_name = value;
                }
            }
        }

        // accessors for the sequence description
        public string Description 
        { 
            get
            {  
                lock( GetLockObject() )
                {
                   return m_description;
                }
            }
            set
            {  
                lock( GetLockObject() )
                { 
                    m_description = value;
                }
            }
        }


        // accessors for the sequence status
        public ClockSequencesStatus Status 
        { 
            get
            {  
                lock( GetLockObject() )
                {
                    return m_status;
                }
            }
            set
            {  
                lock(  GetLockObject() )
                {
                    m_status = value;
                }
            }
        }


        // accessors for the sequence status message
        public string StatusMessage 
        { 
            get
            {  
                lock( GetLockObject() )
                {
                    return m_statusMessage;
                }
            }
            set
            {  
                lock(  GetLockObject() )
                {
                    m_statusMessage = value;
                }
            }
        }


        public Guid SequenceID   
        { 
            get { return m_ID; }  
            set { m_ID=value; }
        }


        public string SourceUrl
        { 
            get { return m_sourceUrl; } 
            set { m_sourceUrl = value; } 
        }
    
        /// <summary>
        /// Fixed by the constructor; there is no setter.
        /// </summary>
        public  ClockTaskSequeceType SequenceType 
        {
            get { return m_sequenceType; }
        }

        public int RetryCount 
        { 
            get 
            {
                lock( GetLockObject() )
                {
                    return m_retryCount; 
                }
            }
            set 
            { 
                lock( GetLockObject() )
                {
                    m_retryCount = value; 
                }
            }
        }

        /// <summary>
        /// Filled in by the controller when a run ends, with the data and keep-alive records
        /// counted during the last attempt only.
        /// </summary>
        public int DataRecordCount { get; set; }
        public int KeepAliveCount { get; set; }

        /// <summary>
        /// Negative values are ignored and the old value kept. With 2, an erroring sequence gets up
        /// to two retries, three attempts in all.
        /// </summary>
        public int MaxRetry         
        { 
            get 
            {
                return m_maxRetry; 
            }
            set 
            { 
                if ( value >= 0 ) 
                    m_maxRetry = value; 
            }
        }
        /// <summary>
        /// Seconds to wait between attempts; 0 starts the next attempt at once. Negative values are
        /// ignored.
        /// </summary>
        public int RetryInterval  
        { 
            get 
            { 
                return m_retryInterval; 
            }
            set 
            { 
                if (value >= 0) 
                    m_retryInterval = value; 
            }
        }

        /// <summary>
        /// Position n is 1-based, so 1 is the first task appended. Out of range returns null
        /// without touching CurrentTask. ElementAt walks the queue, so a lookup takes up to n
        /// steps.
        /// </summary>
        public ClockTaskBase GetTaskAt( int n )
        {
            if ( n < 1 || n > Count )
            {
                return null;
            }
            lock( GetLockObject() )
            {
                m_currentTask = m_tasks.ElementAt(n-1);
                return m_currentTask;
            }
        }

        /// <summary>
        /// Puts every task back to its initial state and clears CurrentTask. The controller passes
        /// false between retries so RetryCount keeps growing toward MaxRetry; the default true
        /// starts the count again.
        /// </summary>
        public void ResetSequence( bool bResetRetry = true )
        {
            m_currentTask = null;

            if(bResetRetry) this.RetryCount = 0;

            foreach( ClockTaskBase tb in m_tasks )
            {
                tb.Reset();
            }
        }
    } // end Clock task sequeence

}
