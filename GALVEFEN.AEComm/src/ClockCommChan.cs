/*
 * Abstract base for a clock communication channel. It owns a 2048-byte ClockCommBuffer that
 * subclasses fill from the transport and a 1000-byte scratch array for blocking reads. It also
 * owns a one-slot semaphore that callers take with AcquireLock and return with ReleaseLock to use
 * the channel exclusively. Subclasses report pending transport bytes through BytesReceived and can
 * raise CommChanDataEvent through FireCommDataEvent. The search and peek members here forward to
 * the buffer unchanged.
 */
using System;
using System.IO.Ports;



using System.Threading;

namespace GALVEFEN.AEComm
{
    /// <summary>
    /// abstract class defining interfaces for dealing with 'GoldClocks'
    /// Serial which is multi-dropped 0xFF can denote start of packet.
    /// WHereas, Ethernet we have Rx and Tx pairs.
    /// </summary>
    public abstract class ClockCommChan
    {
        protected const int TMP_RDBUFF_SIZE = 1000;

        protected bool m_bInuse;
        protected ClockCommBuffer m_dataBuffer;
        protected byte[] m_tmpRdBuff;

        protected Semaphore m_acquireLock;

        public event EventHandler<CommChanDataEventArgs> CommChanDataEvent;

        public abstract CAECommChanBaseArgs GetCommChanParms();
        #region properties

        /// <summary>
        /// Returns the count of bytes still pending in the comm port
        /// </summary>
        public abstract int BytesReceived { get; }

        public ClockCommChan()
        {
            m_bInuse = false;
            m_dataBuffer = new ClockCommBuffer(2048);
            m_tmpRdBuff = new byte[TMP_RDBUFF_SIZE];
            // The initial and maximum count are both 1, so the lock has only one holder at a time.
            // A semaphore is not tied to a thread, so any thread may release it.
            m_acquireLock = new Semaphore(1, 1);

        }
        /// <summary>
        /// Waits up to timeOut milliseconds for the channel and returns false if it is still held;
        /// -1 waits forever. Each true result must be paired with one ReleaseLock.
        /// </summary>
        public bool AcquireLock(int timeOut)
        {
            try
            {
                return m_acquireLock.WaitOne(timeOut);
            }
            catch (AbandonedMutexException /*e*/)
            {
                return true;
            }

        }
        public void ReleaseLock()
        {
            // Releasing when the count is already 1, such as a second release after one acquire,
            // throws SemaphoreFullException, which is swallowed here.
            try
            {
                m_acquireLock.Release();
            }
            catch (Exception /*e*/)
            {
            }
        }

        
        /// <summary>
        /// A flag guarded by the instance monitor. Nothing here ties it to the semaphore, so
        /// setting InUse and taking the lock are separate steps.
        /// </summary>
        public bool InUse
        {
            get
            {
                bool acquire = false;
                try
                {
                    Monitor.Enter(this, ref acquire);
                    return m_bInuse;
                }
                finally
                {
                    if ( acquire )
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            set
            {
                bool acquire = false;
                try
                {
                    Monitor.Enter(this, ref acquire);
                    m_bInuse = value;
                }
                finally
                {
                    if ( acquire )
                    {
                        Monitor.Exit(this);
                    }
                }
               
            }
        }


        public ClockCommBuffer Buffer
        {
            get
            {
                return m_dataBuffer;
            }
        }

        /// <summary>
        /// Gets and returns the number bytes available for reading
        /// </summary>
        public virtual int BufferCount
        {
            get
            {
                return this.Buffer.DataCount;
            }
        }

        public virtual int BytesAvailable
        {
            get
            {
                int avail = 0;
                try
                {
                    // Adds transport bytes not yet pulled to bytes already buffered; with 10
                    // pending on the socket and 25 in the buffer, the result is 35. A negative
                    // transport count is an error and is returned unchanged instead of being
                    // added.
                    avail = BytesReceived;
                    if (avail >= 0)
                    {
                        avail = avail + this.BufferCount;
                    }
                    return avail;
                }
                catch (Exception /*e*/)
                {
                    return -1;
                }
            }
        }
        public void ClearBuffer()
        {
            m_dataBuffer.Reset();
        }
        public int Find(char c, int start)
        {
            try
            {
                return m_dataBuffer.Find(c, start);
            }
            catch (Exception /*e*/)
            {
                return -1;
            }
        }
        public int Find(byte b, int start)
        {
            try
            {
                return m_dataBuffer.Find(b, start);
            }
            catch (Exception /*e*/)
            {
                return -1;
            }

        }
        public byte Peek(int pos)
        {
            return (m_dataBuffer.Peek(pos));
        }

        public void DisplayBuff()
        {
            m_dataBuffer.DisplayData();
        }
        #endregion

        #region Clock Events
        protected bool HaveDataListeners
        {
            get
            {
                return (CommChanDataEvent != null);
            }
        }
        /// <summary>
        /// Handlers run synchronously on the calling thread, so a slow handler delays the read or
        /// write that raised the event.
        /// </summary>
        public void FireCommDataEvent(CommChanDataEventArgs arg)
        {
            if (CommChanDataEvent != null)
            {
                CommChanDataEvent(this, arg);
            }
        }
        #endregion Events
    }
}
