/*
 * Ethernet clock channel that works over whatever socket is held in CAECommChanEnetArgs. For
 * reads, GetData moves bytes from the socket into the inherited ring buffer and raises
 * CommChanDataEvent with a copy, then ReadData drains the buffer into the caller's array.
 * WriteData sends straight to the socket and raises the event marked as output. Timeouts live in
 * the arguments object and are copied onto the socket whenever they change. Disconnect, which the
 * finalizer also runs, shuts the socket down and clears it from the arguments, so later calls see
 * no connection.
 */
using System;
using System.Threading;
using System.Net.Sockets;
using System.Text;

namespace GALVEFEN.AEComm
{
    public class ClockEnetCommChan : ClockCommChan, IAEClockEnetComm, IAEClockCommChan
    {

        protected CAECommChanEnetArgs m_chanParams;

        public ClockEnetCommChan()
        {
            m_chanParams = new CAECommChanEnetArgs();
        
            
        }
        /// <summary>
        /// The arguments object is kept by reference, not copied, so a later SetSocket on it
        /// changes the socket this channel uses.
        /// </summary>
        public ClockEnetCommChan(CAECommChanEnetArgs chArgs)
        {
            m_chanParams = chArgs;

            // Setup the timeout for reads and writes...
            //
            Socket s = m_chanParams.GetSocket();
            // Timeouts are applied only if a socket is already present. A socket supplied later
            // through SetSocket keeps its own timeouts until ReadTimeOut or WriteTimeOut is set,
            // except that WriteData applies the write timeout itself when the socket has none.
            if (s != null)
            {
                s.ReceiveTimeout = m_chanParams.ReadTimeOut;
                s.SendTimeout = m_chanParams.WriteTimeOut;
            }
              
        }

        public override CAECommChanBaseArgs GetCommChanParms()
        {
            return m_chanParams;
        }
        #region properties

        public override string ToString()
        {
            try
            {
                if (this.IsConnected)
                {
                    if (m_chanParams.GetSocket() != null)
                    {
                        return m_chanParams.GetSocket().RemoteEndPoint.ToString();
                    }
                }
                return "Not Connected";
            }
            catch (Exception )
            {
                return "Not Connected";
            }
        }

        public bool IsConnected
        {
            get
            {
                try
                {
                    if (m_chanParams == null)
                    {
                        return false;
                    }
                    Socket s = m_chanParams.GetSocket();
                    if (s == null)
                    {
                        return false;
                    }
                    // Poll in read mode is true both when data is waiting and when the peer has
                    // closed or reset the connection. A true result with no bytes available is
                    // therefore taken as a lost connection and reported as false.
                    return (!(s.Poll(0, SelectMode.SelectRead) && (s.Available == 0)));
                }
                catch (SocketException /*e*/)
                {
                    return false;
                }
            }
        }

        #endregion properties
        #region Connection
        ~ClockEnetCommChan()
        {
            this.Disconnect();
        }
        /// <summary>
        /// Connect to be doen by the GW class
        /// </summary>
        /// <param name="chanArgs"></param>
        /// <returns></returns>
        public bool Connect(CAECommChanBaseArgs chanArgs)
        {
            try
            {
              

                return true;
            }
            catch (Exception /*e*/)
            {
                return false;
            }
        }
        public bool Connect()
        {
            try
            {

                return true;
            }
            catch (Exception /*e*/)
            {
                return false;
            }
        }
        public bool Disconnect()
        {
            try
            {
                // If any step throws, the catch below still clears the socket reference and
                // reports false.
                Socket s = m_chanParams.GetSocket();
                if (s != null)
                {
                    Console.WriteLine("Disconnecting Socket " + s.RemoteEndPoint.ToString());
                    s.Shutdown(SocketShutdown.Both);
                    s.Close();
                    s.Dispose();

                    m_chanParams.SetSocket(null);
                }
                return true;
            }
            catch (Exception /*e*/)
            {
                if (m_chanParams != null)
                {
                    m_chanParams.SetSocket(null);
                }
                return false;
            }
        }
        #endregion properties

        #region Read_Write
 
        public int ReadTimeOut
        {
            get
            {
                return (m_chanParams.ReadTimeOut);
            }
            set
            {
                // A negative value is ignored. Otherwise the value is stored and pushed onto the
                // current socket, where 0 means no timeout.
                if (value >= 0)
                {
                    m_chanParams.ReadTimeOut = value;
                    Socket s;
                    s = m_chanParams.GetSocket();
                    if (s != null)
                    {
                        s.ReceiveTimeout = m_chanParams.ReadTimeOut;
                    }
                }
            }
        }
        public int WriteTimeOut
        {
            get
            {
                return (m_chanParams.WriteTimeOut);
            }
            set
            {
                if (value >= 0)
                {
                    m_chanParams.WriteTimeOut = value;
                    Socket s;
                    s = m_chanParams.GetSocket();
                    if (s != null)
                    {
                        s.SendTimeout = m_chanParams.WriteTimeOut;
                    }
                }
            }
        }
        /// <summary>
        /// Returns the number of bytes ready on the socket to read...
        /// </summary>
        /// <param name="bWait"></param>
        /// <returns>number of bytes pending</returns>
        protected int GetData(bool bWait)
        {
            // Returns the number of bytes moved into the buffer. It returns 0 when there is no
            // socket, nothing was read or a blocking receive timed out, and -1 on any other socket
            // error or when the buffer refused the data.
            try
            {
                int readable, readlen = 0, freespace, readSize;
                int nBuffered;

                Socket s;
                s = m_chanParams.GetSocket();

                if (s != null)
                {
                    // See how many bytes are ready to be read
                    readable = s.Available;
                    // Non-blocking path: only bytes already waiting are taken, capped at the
                    // buffer's free space. For example, with 500 waiting and 200 free, 200 are
                    // read now and 300 stay on the socket.
                    if (readable > 0)
                    {
                        freespace = m_dataBuffer.FreeSpace();
                        readSize = (freespace >= readable) ? readable : freespace;
                        // When the buffer is full, readSize is 0 and Receive reads nothing.
                        byte[] dataBuf = new byte[readSize];
                        readlen = s.Receive(dataBuf);

                        if (readlen > 0)
                        {
                            if (this.HaveDataListeners)
                            {
                                // Listeners get the whole array, which is sized to readSize. It can
                                // be larger than readlen if Receive returns fewer bytes.
                                this.FireCommDataEvent(new CommChanDataEventArgs(dataBuf, false));
                            }
                            Console.WriteLine("Received: {0}", Encoding.ASCII.GetString(dataBuf));
                            // The buffer's Write is all or nothing, so any count other than
                            // readlen means nothing was stored. The exception thrown here is
                            // caught below and reported as -1, after listeners have already seen
                            // the bytes.
                            if (readlen != (nBuffered = m_dataBuffer.Write(dataBuf, readlen)))
                            {
                                throw new Exception("Error occured attempting to buffer clock data");
                            }
                        }
                    }
                    else if (bWait)
                    {
                        // no data ready, but we want to wait for some.
                        freespace = m_dataBuffer.FreeSpace();
                        // Blocking path: Receive waits up to the socket's ReceiveTimeout for at
                        // most the smaller of 1000 and the free space, so with 300 free it asks
                        // for 300. A timeout comes back as 0 through the SocketException handler,
                        // and a graceful close by the peer also returns 0.
                        readSize = (TMP_RDBUFF_SIZE >= freespace) ? freespace : TMP_RDBUFF_SIZE;

                        readlen = s.Receive(m_tmpRdBuff, readSize, SocketFlags.None);


                        if (readlen > 0)
                        {
                            if (this.HaveDataListeners)
                            {
                                this.FireCommDataEvent(new CommChanDataEventArgs(m_tmpRdBuff, 0, readlen, false));
                            }
                            Console.WriteLine("Received: {0}", Encoding.ASCII.GetString(m_tmpRdBuff, 0, readlen));
                            if (readlen != (nBuffered = m_dataBuffer.Write(m_tmpRdBuff, readlen)))
                            {
                                throw new Exception("Error occured attempting to buffer clock data");
                            }
                        }
                    }
                }
                return readlen;
            }
            catch (SocketException e)
            {
                // ConnectionAborted and every other socket error both map to -1; only a timeout is
                // treated as no data.
                if (e.SocketErrorCode == SocketError.TimedOut)
                {
                    return 0;
                }
                else if (e.SocketErrorCode == SocketError.ConnectionAborted)
                {
                    return (-1);
                }
                else
                {
                    return -1;
                }
            }

            catch (Exception /*e*/)
            {
                return (-1);
            }
        }

        public override int BytesReceived
        {
            get
            {
                try
                {
                    // Reports the socket's pending byte count only while IsConnected holds. A
                    // missing or closed connection gives 0 and an exception gives -1, which
                    // BytesAvailable passes through unchanged.
                    if (this.IsConnected)
                    {
                        return (m_chanParams.GetSocket().Available);
                    }
                }
                catch (Exception /*e*/)
                {
                    return -1;
                }
                return 0;
            }
        }
        public int ReadData(WaitHandle hCancel, bool bWait)
        {
            // hCancel is not used. The return value is the buffered count, or -1 on a read
            // error.
            if (this.GetData(bWait) < 0)
            {
                return -1;
            }
            return this.Buffer.DataCount;
        }

        /* non-blocking read
         * 
         */
        public int ReadData(ref byte[] dataBuf, int nBytes, bool bWait)
        {

            try
            {
                // Socket data is drained into the buffer first, so the copy below sees both
                // earlier and newly received bytes. A negative result returns before anything is
                // consumed.
                if (this.GetData(bWait) < 0)
                {
                    return -1;
                }

                // An empty destination or a zero count still pulls socket data into the buffer but
                // consumes nothing, and returns the buffered count rather than a byte count.
                if (dataBuf.Length == 0 || nBytes == 0)
                {
                    return this.Buffer.DataCount;
                }
                int bytestoRead;
                // A negative count asks for everything buffered, clamped to the array length. For
                // example, with 50 bytes buffered and a 32-byte array, 32 are returned and 18 stay
                // buffered.
                if (nBytes < 0)
                {
                    bytestoRead = this.BufferCount;
                }
                else
                {
                    bytestoRead = nBytes;
                }


                if (bytestoRead > dataBuf.Length)
                {
                    bytestoRead = dataBuf.Length;
                }
                return this.Buffer.Read(ref dataBuf, (bytestoRead));
            }
            catch (Exception /*e*/)
            {
                return -1;
            }
        }
        /// <summary>
        /// Write data. Can be used in a blocking or non blocking manner.
        /// Using the cancel wait handle and a TimeOut property for the write operations
        /// </summary>
        /// <param name="dataBuf"></param>
        /// <param name="hCancel"></param>
        /// <returns></returns>
        public int WriteData(byte[] dataBuf, WaitHandle hCancel)
        {
            try
            {
                int bytesSent;

                Socket s = m_chanParams.GetSocket();
                if (s == null)
                {
                    return -1;
                }
                // A SendTimeout of 0 lets the send block with no limit, so the channel's
                // WriteTimeOut is applied first.
                if ( s.SendTimeout <= 0 )
                {
                    s.SendTimeout = this.WriteTimeOut;
                }
                bytesSent = s.Send(dataBuf);

                // success
                if (this.HaveDataListeners)
                {
                    // Listeners get a copy of the whole dataBuf marked as output, whatever count
                    // Send returned.
                    this.FireCommDataEvent(new CommChanDataEventArgs(dataBuf, true));
                }
                
				/* Code for debugging purposes only */
				Console.WriteLine("Sent: {0}", Encoding.ASCII.GetString(dataBuf));
                                
                // A null dataBuf, a send failure or a timeout is reported as -1 through the
                // handlers below.
                return bytesSent;

            }
            catch (SocketException /*e*/)
            {
                // error
                return -1;
            }
            catch (Exception /*e*/)
            {
                return -1;
            }
        }

        #endregion Read_Write
    }
}
