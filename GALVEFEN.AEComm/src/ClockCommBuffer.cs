/*
 * Implements a fixed-size byte ring buffer that the channels fill from the socket and that callers
 * drain in order. Write appends at the write index and Read consumes from the read index, and each
 * splits its copy in two when it crosses the end of the array. Peek, the indexer and Find address
 * bytes by logical position, counted from the oldest unread byte rather than by array index. Every
 * member locks the instance through Monitor, which is re-entrant, so a locked method can call
 * DataCount or FreeSpace without deadlocking.
 */
using System;
using System.Threading;
using System.Diagnostics;
using System.Text;

namespace GALVEFEN.AEComm
{
    /// <summary>
    /// Class ClockCommBuffer
    /// - used for Serial and Ethernet communications , provides a simple port to 'GoldClock'
    /// - a simple ring buffer, to provide a linear interface to user
    /// - doesn't provide overwrite detection for simplicity sake
    /// </summary>
    public class ClockCommBuffer
    {
        private byte[] m_buffer;
        /// <summary>
        /// m_rdIndex is the array index of the oldest unread byte, and m_wrtIndex is where the next
        /// written byte goes. The two are equal both when the buffer is empty and when it is full,
        /// so m_dataCount is what tells those states apart.
        /// </summary>
        private int m_rdIndex;
        private int m_wrtIndex;
        private int m_buffSize;
        private int m_dataCount;

        #region Construction
        public ClockCommBuffer()
        {
            m_buffer = new byte[1024];
            m_buffSize = m_buffer.Length;
            m_rdIndex = m_wrtIndex = 0;
        }
        public ClockCommBuffer(int size)
        {
            m_buffer = new byte[size];
            m_buffSize = m_buffer.Length;
            m_rdIndex = m_wrtIndex = 0;
            m_dataCount = 0;
        }
        #endregion construction

        #region Inspectors
        public int DataCount
        {
            get
            {
                bool acquire = false;
                try
                {
                    Monitor.Enter(this, ref acquire);

                    return m_dataCount;
                }
                finally
                {
                    if (acquire)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }
        public int FreeSpace()
        {
            bool acquire = false;
            try
            {
                Monitor.Enter(this, ref acquire);

                return m_buffSize - m_dataCount;
            }
            finally
            {
                if (acquire)
                {
                    Monitor.Exit(this);
                }
            }

        }
        public void Reset()
        {
            bool acquire = false;
            try
            {
                Monitor.Enter(this, ref acquire);
                // Rewinds both indices and zeroes the storage, discarding any unread bytes. Read
                // and Write also call this when a copy throws.
                m_rdIndex = m_wrtIndex = 0;

                m_dataCount = 0;
                Array.Clear(m_buffer, 0, m_buffer.Length);
            }
            finally
            {
                if (acquire)
                {
                    Monitor.Exit(this);
                }
            }
        }
        #endregion inspectors

        #region Data Access
        public byte this[int i]
        {
            get
            {
                bool acquire = false;
                try
                {
                    Monitor.Enter(this, ref acquire);

                    // An index outside 0 to DataCount-1 returns 0, which cannot be told apart from
                    // a stored zero byte. For example, index 5 of a buffer holding 3 bytes yields
                    // 0.
                    if (i < 0 || i >= this.DataCount)
                    {
                        return 0;
                    }
                    else
                    {
                        return m_buffer[(m_rdIndex + i) % m_buffSize];
                    }
                }
                finally
                {
                    if (acquire)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }
        public int Find(char c, int start)
        {
            try
            {
                // A character above 255 makes Convert.ToByte throw OverflowException, which is
                // reported as -1, the same as not found.
                byte b = System.Convert.ToByte(c);

                return Find(b, start);

            }
            catch (System.OverflowException /*e*/)
            {
                return -1;
            }
            catch (Exception /*e*/)
            {
                return -1;
            }
        }
        public int Find(byte d, int start)
        {
            bool acquire = false;
            try
            {
                Monitor.Enter(this, ref acquire);
                int rpos, i;
                // The result is the logical position of the first match at or after start, so
                // position + 1 is the count to Read to include the match. For example, with
                // m_buffSize 2048, m_rdIndex 2046 and the byte at logical position 3, the scan
                // checks slots 2046, 2047, 0 and 1 and returns 3.
                if (start >= 0 && start < this.DataCount)
                {
                    rpos = (m_rdIndex + start) % m_buffSize;

                    for (i = start; i < this.DataCount; i++)
                    {
                        if (m_buffer[rpos] == d)
                        {
                            return i;
                        }
                        if (++rpos >= m_buffSize)
                        {
                            rpos = 0;
                        }
                    }
                }
                return -1;
            }
            catch (Exception /*e*/)
            {
                return -1;
            }
            finally
            {
                if (acquire)
                {
                    Monitor.Exit(this);
                }
            }
        }
        public byte Peek(int pos)
        {
            bool acquire = false;
            try
            {
                Monitor.Enter(this, ref acquire);

                if (pos >= 0 && pos < this.DataCount)
                {
                    return (m_buffer[(m_rdIndex + pos) % m_buffSize]);
                }
                return 0;
            }
            finally
            {
                if (acquire)
                {
                    Monitor.Exit(this);
                }
            }
        }
        public int Read(ref byte[] data, int bytestoRead)
        {
            int bytesRead = 0, nFirst, avail, rettot, n;
            bool acquire = false;

            try
            {
                rettot = 0;
                // The request is clamped to both the unread count and the length of data. A null
                // data array throws at the length check, and the outer catch turns that into a
                // Reset that discards everything buffered.
                avail = this.DataCount;
                bytesRead = (bytestoRead <= avail) ? bytestoRead : avail;

                if (bytesRead > data.Length)
                {
                    bytesRead = data.Length;
                }
                try
                {
                    Monitor.Enter(this, ref acquire);

                    // The first copy runs from m_rdIndex up to the end of the array, and the
                    // second step copies whatever is left from index 0. For example, with
                    // m_buffSize 2048, m_rdIndex 2000 and 100 bytes requested, 48 bytes come from
                    // the end and 52 from the start, and m_rdIndex ends at 52.
                    if ((m_buffSize - m_rdIndex) >= bytesRead)
                    {
                        n = bytesRead;
                    }
                    else
                    {
                        n = m_buffSize - m_rdIndex;
                    }
                    Array.Copy(m_buffer, m_rdIndex, data, 0, n);
                    // adjust data since we read it
                    m_rdIndex = (m_rdIndex + n) % m_buffSize;
                    rettot = n;
                    if (rettot < bytesRead)
                    {
                        n = bytesRead - rettot;
                        Array.Copy(m_buffer, m_rdIndex, data, rettot, n);
                        // adjust data since we read it
                        m_rdIndex = (m_rdIndex + n) % m_buffSize;
                        rettot += n;
                    }
                    // Free up space that we just read off
                    m_dataCount -= rettot;
                }
                finally
                {
                    if (acquire)
                    {
                        Monitor.Exit(this);
                    }
                }

                return rettot;
            }
            catch (Exception /*e*/)
            {
                this.Reset();
                return 0;
            }
        }

        public int Write(byte[] data, int bytestoWrite = 0)
        {
            bool acquire = false;
            int n, retTot, spaceAvail, AmtWrite;

            try
            {
                try
                {
                    Monitor.Enter(this, ref acquire);

                    spaceAvail = this.FreeSpace();
                    if (spaceAvail == 0)
                    {
                        return 0;
                    }
                    retTot = 0;
                    // A count of zero or less means the whole data array.
                    if (bytestoWrite <= 0)
                    {
                        bytestoWrite = data.Length;
                    }

                    // Writes are all or nothing: if the count exceeds the free space, nothing is
                    // stored and 0 is returned. A caller can therefore compare the return value
                    // with the count it asked for.
                    if ((bytestoWrite > spaceAvail))
                    {
                        return 0;
                    }
                    retTot = bytestoWrite;
                    // When the write index is behind the read index, the free region is one
                    // unbroken run ending at m_rdIndex, and the space check above guarantees the
                    // data fits. Otherwise the free region runs to the end of the array and wraps
                    // to the start. For example, with m_buffSize 2048, m_wrtIndex 2040 and 20
                    // bytes, 8 go at the end and 12 at index 0, and m_wrtIndex becomes 12.
                    if (m_wrtIndex < m_rdIndex)
                    {
                        //copy all
                        n = retTot;
                    }
                    else if ((m_buffSize - m_wrtIndex) >= retTot)
                    {
                        //copy all 
                        n = retTot;
                    }
                    else
                    {
                        n = (m_buffSize - m_wrtIndex);
                    }
                    Array.Copy(data, 0, m_buffer, m_wrtIndex, n);
                    m_wrtIndex = (m_wrtIndex + n) % m_buffSize;
                    AmtWrite = n;
                    if (AmtWrite < retTot)
                    {
                        n = retTot - AmtWrite;
                        Array.Copy(data, AmtWrite, m_buffer, m_wrtIndex, n);
                        m_wrtIndex = (m_wrtIndex + n) % m_buffSize;
                        AmtWrite = AmtWrite + n;
                    }
                    m_dataCount += AmtWrite;
                    retTot = AmtWrite;
                    return retTot;
                }
                finally
                {
                    if (acquire)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
            catch (Exception /*e*/)
            {
                // Any failure resets the buffer, such as a count larger than the data array making
                // Array.Copy throw. Unread bytes that were buffered earlier are lost as well.
                this.Reset();
                return 0;
            }
        }
        #endregion data access

        #region Debug Code
        /// <summary>
        /// A simple routine to print the buffer, to see if there is an inerstion of data
        /// </summary>
        public void DisplayData()
        {
            bool acquire = false;
            try
            {
                Monitor.Enter(this, ref acquire);
                Encoding.ASCII.GetString(m_buffer);
            }
            finally
            {
                if (acquire)
                {
                    Monitor.Exit(this);
                }
            }
        }
        #endregion Debug
    }
}
