/*
 * Drives a clock over a clock communication channel by exchanging UCS records: it opens the
 * channel, sends EOT, SELECT, POLL and ACK codes, and turns incoming records into output written
 * through the clock engine and the registered data writers. Outgoing traffic goes through SendCode
 * and SendDataRecord. Incoming traffic goes through GetNextDataRecord, ReceiveClockReply and
 * ProcessDataRecord, which writes data records and acknowledges them. Connect has to succeed
 * first, because ProcessReceivedClockData refuses to run while the status is DISCONNECTED or
 * OFFLINE. Script command characters from a shared static table become clock tasks through
 * CreateClockTask.
 */
using System;
using System.Text;
using System.Threading;

using NodaTime;

using GALVEFEN.AEIntDef;
using GALVEFEN.AEEngine;
using GALVEFEN.AEComm;
using GALVEFEN.Instrument;
using GALVEFEN.LogFile;

namespace GALVEFEN.AEClocks
{
    public class AESerialClock  :   AEClock, IDisposable
    {  
        /// <summary>
        /// Set by Dispose(bool); nothing else in this class reads it.
        /// </summary>
        private bool m_disposed;
        /// <summary>
        /// Seeds ClockLocalTime as a "yyMMddHHmmss" string 120 minutes behind the local time, and
        /// records the moment it was taken in ClockLocalTimeReceived. For example, a local time of
        /// 14:05:30 gives an HHmmss part of 120530 in the string.
        /// </summary>
        protected void InitClockSetTime()
        {
            DateTime now = DateTime.Now;
            ClockLocalTime = now.AddMinutes(-120).ToString("yyMMddHHmmss");
            ClockLocalTimeReceived = now;
        }
        public AESerialClock()    :     base()
        {
            // Both of the shorter constructors fix the connect mode to HOST, so Connect opens the
            // channel itself and clears its buffer.
            ConnectMode = ClockConnectMode.HOST;
            InitClockSetTime();
        }
        public AESerialClock( IAEEngine iEngine ):   base(iEngine)
        {
            ConnectMode = ClockConnectMode.HOST; 
            InitClockSetTime();
        }
        public AESerialClock( IAEEngine iEngine, ClockDetails details)
            : base(iEngine)
        {
            // This constructor does not set ConnectMode itself; it takes its settings from
            // SetClockDetails and the base class.
            SetClockDetails(details, false);
            InitClockSetTime();
        }

        //
        // IDisposable..
        //
        public void Dispose()
        {
            // Dispose(true) runs the shared cleanup, and suppressing finalization stops the
            // finalizer from running Dispose(false) later for the same object.
            this.Dispose(true );
			GC.SuppressFinalize(this );
        }
        protected override void Dispose(bool bdisposing )
        {
            // Only the reference to the channel is dropped here; the channel object itself is not
            // disconnected or disposed by this method.
            m_IClockCommChannel = null;
            m_disposed = true;
			base.Dispose(bdisposing );
        }
        ~AESerialClock()
        {
            // The finalizer path runs the same cleanup as explicit disposal, with bdisposing false
            // passed on to the base class.
            Dispose(false );
        }
                

        //
        // IAEClock...
        //

        #region Script Functions

        // script functions
        public override char[] ScriptCommands
        {
            // Returns the shared static array, not a copy, so a caller that changes an element
            // changes it for every instance.
            get { return m_scriptCommands; }
        }

        public override bool PollDataEnabled
        {
            get
            {
                // Polling is reported as available for every serial clock, whatever its settings.
                return true;
            }
        }

        public override ClockTaskBase CreateClockTask(char cmd, string cmdArgs)
        {
            try
            {
                // Command characters that fail the validity check produce no task at all, before
                // the base class is consulted.
                if (!IsValidScriptCommand(cmd))
                {
                    return null;
                }

                // The base class gets the first chance to build a task. The switch below only
                // handles commands for which the base returned null.
                ClockTaskBase iClockTask = base.CreateClockTask(cmd, cmdArgs);
                if (iClockTask == null)
                {
                    switch (cmd)
                    {
                        case (char)AEClockScriptCommands.CMD_POLLDATA:
                            ClockPollDataTaskArgs pollDataArgs = new ClockPollDataTaskArgs();
                            // When the argument string fails to parse, iClockTask stays null and
                            // the caller gets no task. The same holds for the three cases below.
                            if (pollDataArgs.ParseTaskArguments(cmdArgs))
                            {
                                iClockTask = new ClockPollDataTask(pollDataArgs);
                            }
                            break;

                        case (char)AEClockScriptCommands.CMD_DIAL_MODEM:
                            ClockDialModemTaskArgs dialModemArgs = new ClockDialModemTaskArgs();
                            if (dialModemArgs.ParseTaskArguments(cmdArgs))
                            {
                                iClockTask = new ClockDialModemTask(dialModemArgs);
                            }
                            break;

                        case (char)AEClockScriptCommands.CMD_RESETSERIALCOMM:
                            ClockResetSerialCommTaskArgs resetSerialCommArgs = new ClockResetSerialCommTaskArgs();
                            if (resetSerialCommArgs.ParseTaskArguments(cmdArgs))
                            {
                                iClockTask = new ClockResetSerialCommTask(resetSerialCommArgs);
                            }
                            break;

                        case (char)AEClockScriptCommands.CMD_HANGUPMODEM:
                            ClockHangUpModemTaskArgs hangUpModemArgs = new ClockHangUpModemTaskArgs();
                            if (hangUpModemArgs.ParseTaskArguments(cmdArgs))
                            {
                                iClockTask = new ClockHangUpModemTask(hangUpModemArgs);
                            }
                            break;
                        default:
                            // Any other valid command that the base class did not handle falls
                            // through to a null result.
                            break;
                    }
                }
                return iClockTask;
            } 
            catch (Exception)
            {
                // Any exception thrown while parsing or constructing a task is swallowed and
                // reported as a null task.
                return null;
            }
        }
        protected override void OnTaskCtrlEvent(object src, ClockTaskCtrlEventArgs args)
        {
            ClockTaskCtrl ctrl = src as ClockTaskCtrl;
            if (ctrl != null)
            {
                // When a task controller reports that it is starting, an EOT is sent first with no
                // reply read and no cancel handle. The controller then proceeds, but
                // SendNoReplyCode's status is not checked.
                if (args.TaskControllerStatus == ClockTaskCtrlStatus.TASK_CTRL_STARTING)
                {
                    SendNoReplyCode((int)ClockUCSDataRecord.MessageCodes.EOT, null);
                }
            }
            // The base handler always runs, whether or not an EOT was sent.
            base.OnTaskCtrlEvent(src, args);        // Default behavior..
        }
        #endregion

        /// <summary>
        /// Process all the data that is waiting from the clock.   If no data is available
        /// then return 
        /// </summary>
        /// <param name="hCancel"></param>
        /// <returns></returns>
        public override int ProcessReceivedClockData(WaitHandle hCancel )
        {
            try 
            {
                ClockUCSSerialDataRecord dataRecord;
                IAEClockCommChan iComm = GetClockCommChannel();
                // Without a channel, or while disconnected or offline, nothing is read and -1 is
                // returned with LastErrorMessage set.
                if (iComm == null)
                {
                    LastErrorMessage = "Function ProcessReceivedClockData: " + "Clock Comm Channel not set";
                    return -1;
                }
                if (Status == ClockStatus.DISCONNECTED || Status == ClockStatus.OFFLINE)
                {
                    LastErrorMessage = "Clock not connected";
                    return -1;
                }
                int status = 0;
                bool bdone = false;
                // Keeps reading and processing whole records while the channel reports waiting
                // bytes. The loop stops on no bytes, a null record, or a negative processing
                // status.
                while (!bdone)
                {
                    // Cancellation is checked at the top of each pass, but that same pass still
                    // reads one more record if bytes are waiting. Its status then becomes the
                    // return value.
                    if (hCancel.WaitOne(0))
                    {
                        bdone = true;
                        status = 0;
                    }
                    if (iComm.BytesAvailable > 0)
                    {
                        // The cast throws if the record returned is not a
                        // ClockUCSSerialDataRecord; the catch below turns that into -1.
                        dataRecord = (ClockUCSSerialDataRecord)GetNextDataRecord(hCancel, false);
                        if (dataRecord != null)
                        {
                            // Status is overwritten by each record, so the result is the last
                            // record's count, not a total. For example, three data records that
                            // each return 1 give 1, and a final failure gives -1.
                            status = ProcessDataRecord(iComm, dataRecord);
                            if (status < 0)
                            {
                                bdone = true;
                            }
                        }
                        else
                        {
                            bdone = true;
                        }
                    }
                    else
                    {
                        bdone = true;
                    }
                }
                // Returns 0 when no bytes were waiting on the first pass.
                return status;
            }
            catch (Exception)
            {
                LastErrorMessage = "Exception in function ProcessReceivedClockData";
                return -1;
            }
        }
        /// <summary>
        /// In accord with the AE/UCS record definition, process all the data that we have previously
        /// received (or sent, being echoed).   Separary handle the handshake and control
        /// records that AE uses.
        /// </summary>
        /// <param name="iComm">communication channel on which the data was received</param>
        /// <param name="dr"></param>
        /// <returns>number of whole data records processed. </returns>
        public override int ProcessDataRecord(IAEClockCommChan iComm , ClockUCSDataRecord dr )
        {
            try 
            {
                int recordsProcessed = 0;

                // An invalid record is rejected before any admin or data handling, so nothing is
                // written or acknowledged.
                if (dr.IsValidData == false )
                {
                    LastErrorMessage = "Attempt to process invalid data record";
                    return -1;
                }
                // Admin records return here, before the length and engine checks. Control records
                // are therefore never acknowledged by this method.
                if ( dr.IsAdminData )
                {
                    switch ( dr.CommRecordType )
                    {
				        case ClockUCSDataRecord.RecordType.Ack:
                        case ClockUCSDataRecord.RecordType.Nak:
                        case ClockUCSDataRecord.RecordType.EOT:
                        case ClockUCSDataRecord.RecordType.TwoWay:
                        case ClockUCSDataRecord.RecordType.OneWay:
                        case ClockUCSDataRecord.RecordType.WEM:
                            // The handshake types Ack, Nak, EOT, TwoWay, OneWay and WEM count as
                            // one processed record but produce no output.
                            recordsProcessed = 1;       // control, counts as processed, but doesn't get written out..
                            break;
                        default:
                            // Other admin record types are formatted and written like data. A null
                            // format result gives -1, and here the engine is not checked for null.
                            string outputString = FormatDataRecordOutput(dr);
                            if (outputString != null)
                            {
                                recordsProcessed = GetClockEngine().WriteClockData(ClockName, DataFileName, outputString);
                            }
                            else
                            {
                                recordsProcessed = -1;
                            }
                            break;
                    }
                    return recordsProcessed;
                }
  
                // Data records must carry at least one byte; an empty one fails with -1 before the
                // engine is touched.
                if ( dr.Length <= 0 )
                {
                    LastErrorMessage = "Attempt to process zero length data record";
                    return -1;
                }
                IAEEngine iEngine = GetClockEngine();
                if ( iEngine == null )
                {
                    LastErrorMessage = "Cannot access clock engine while processing data record";  
                    return -1;
                }
                string outputText = FormatDataRecordOutput(dr);
                if (outputText != null)
                {
                    // The engine's return value is taken as the number of records written. Only a
                    // positive count lets the registered data writers see the record.
                    recordsProcessed = GetClockEngine().WriteClockData(ClockName, DataFileName, outputText);
                    if ( recordsProcessed > 0 )
                    {
                        // Every writer runs even after one fails. A failure sets the result to -1
                        // and LastErrorMessage to that writer's message, so after several failures
                        // the message is from the last one.
                        foreach ( IAEClockDataWriter iWriter in m_IDataWriters )
                        {
                            if ( iWriter.Write( this , dr ) < 0 )
                            {
                                recordsProcessed = -1;
                                LastErrorMessage = iWriter.LastErrorMessage;
                            }
                        }
                    }
                }
                else
                {
                    recordsProcessed = -1;
                }
                // The ACK is sent only for a successful write and only when a channel was passed
                // in. SendRcvClockCommand passes null and does its own acknowledging.
                if ( recordsProcessed > 0 && iComm != null )
                {
                     SendAck( null );     
                }
                return recordsProcessed;
            }
            catch ( Exception  )
            {
                // Any exception, including one from formatting, writing or sending the ACK, is
                // reported as -1 without a message.
                return -1;
            }
        }
        /// <summary>
        /// Read one data record or wait until a reply code is received.   If timeout <= 0 we 
        /// don't wait and return immediately.
        /// </summary>
        /// <param name="iComm"></param>
        /// <param name="hCancel"></param>
        /// <param name="timeout"></param>
        /// <returns></returns>
        protected ClockUCSDataRecord.RecordType ReceiveClockReply(IAEClockCommChan iComm, WaitHandle hCancel, int timeout )
        {
            try
            {
                ClockUCSSerialDataRecord dataRecord;
                ClockUCSDataRecord.RecordType recordType = ClockUCSDataRecord.RecordType.None;

                // With a positive timeout, the deadline is that many milliseconds from now; for
                // example 45000 gives a deadline 45 seconds ahead. With zero or less, the deadline
                // check below never fires, and the loop ends only on a record or on cancellation.
                DateTime doneTime = DateTime.Now;
                if (timeout > 0)
                {
                    doneTime = DateTime.Now.AddMilliseconds((double)timeout);
                }

                bool bdone = false; 
                while ( !bdone )
                {
                    if (hCancel != null)
                    {
                        // A null cancel handle is allowed here and simply means the wait cannot be
                        // cancelled.
                        bdone = hCancel.WaitOne(0);
                    }
                    if (!bdone)
                    {
                        // Each pass asks for one record. The caller waits through
                        // GetNextDataRecord, and the deadline is only checked after it returns.
                        dataRecord = (ClockUCSSerialDataRecord)GetNextDataRecord(hCancel, true);
                    }
                    else
                    {
                        dataRecord = null;
                    }
                    if (dataRecord != null)
                    {
                        // Every record received is passed through ProcessDataRecord, so data
                        // records are written and acknowledged as a side effect of waiting for a
                        // reply.
                        if (ProcessDataRecord(iComm, dataRecord) < 0)
                        {
                            // A record that fails processing is reported as Unknown rather than
                            // its real type, which callers treat differently from None.
                            recordType = ClockUCSDataRecord.RecordType.Unknown;
                            bdone = true;
                        }
                        else
                        {
                            // A successfully processed record ends the wait, and its type is the
                            // result. For example, an Ack returns Ack and a data record returns
                            // Data.
                            recordType = dataRecord.CommRecordType;
                            bdone = true;
                        }
                    }
                    if ( !bdone )
                    {
                        if (timeout > 0 && doneTime.CompareTo(DateTime.Now) <= 0)
                        {
                            bdone = true;
                            // A timeout and a cancellation both end with None, so callers cannot
                            // tell the two apart by the return value.
                            recordType = ClockUCSDataRecord.RecordType.None ;
                        }
                    }
                }
                return recordType;
            }
            catch (Exception)
            {
                // Exceptions, including a record that is not a ClockUCSSerialDataRecord, are
                // reported as Unknown.
                return ClockUCSDataRecord.RecordType.Unknown;
            }
        }       
        
        /// <summary>
        /// Send the poll data command and process all the data that was returned.
        /// This is synchronous routine - we send the poll data command to the clock
        /// wait for a reply and then process all the records that are returned.   When no 
        /// records come back, this routine returns.... 
        /// </summary>
        /// <param name="appID"></param>
        /// <param name="termID"></param>
        /// <param name="ctrlID"></param>
        /// <param name="nAttempts"></param>
        /// <param name="hCancel"></param>
        /// <returns></returns>
        /// 
        public override int SendPollData(int appID, int termID, int ctrlID, int nAttempts, WaitHandle hCancel )
        {
            try 
            {
                IAEClockCommChan iComm;
                int status = 0;
                int noActivity = 0;
                int records = 0;
                int RetryCount = 0;
                ClockUCSDataRecord.RecordType rtype;
                bool bdone = false;

                iComm = GetClockCommChannel();
                if (iComm != null)
                {
                    ClockUCSSerialDataRecord clockResponse = new ClockUCSSerialDataRecord();
                    // An EOT is sent before the first poll. Only a send error aborts the poll, and
                    // that returns -1 through the catch below.
                    int rStatus = SendNoReplyCode((int)ClockUCSDataRecord.MessageCodes.EOT, hCancel);
                    if (rStatus < 0)
                    {
                        throw (new Exception("Error sending EOT comand for Poll data"));
                    }
                    // The POLL record uses the caller's application, terminal and control IDs
                    // rather than the terminal properties. The same record object is resent on
                    // each pass.
                    ClockUCSSerialDataRecord dataRecord = new ClockUCSSerialDataRecord(
                          appID, termID, ctrlID, (int)ClockUCSDataRecord.MessageCodes.POLL);
                    while (!bdone)
                    {
                        // Each pass sends POLL again and waits up to 45 seconds for one reply. A
                        // data reply is written and acknowledged inside ReceiveClockReply before
                        // it is counted here.
                        status = SendDataRecord(dataRecord, hCancel);
                        if (status >= 0)
                        {
                            if (hCancel != null && hCancel.WaitOne(0))
                            {
                                bdone = true;
                                status = 0;
                            }
                            rtype = ReceiveClockReply(iComm, hCancel, 45000);
                            switch (rtype)
                            { 
                                case ClockUCSDataRecord.RecordType.Ack :
                                case ClockUCSDataRecord.RecordType.EOT :
                                case ClockUCSDataRecord.RecordType.Nak :
                                    // Consecutive Ack, EOT or Nak replies count as no activity.
                                    // With nAttempts 3, the third in a row ends the poll, with a
                                    // 500 ms pause after each of the first two.
                                    ++noActivity;
                                    if (noActivity >= nAttempts)
                                    {
                                        bdone = true;
                                    }
                                    else
                                    {
                                        Thread.Sleep(500);
                                    }
                                    break;
                                default :
                                    // A data reply adds to the record count and resets both
                                    // counters, so the clock can keep sending records for as long
                                    // as it has them.
                                    if (rtype == ClockUCSDataRecord.RecordType.Data)
                                    {
                                        // Got some data - reset the inactivity count...
                                        ++records;
                                        noActivity = 0;
                                        RetryCount = 0;
                                    }
                                    else 
                                    {
                                        // None means no reply arrived within the 45-second wait.
                                        // None or Error aborts the whole poll, so the method
                                        // returns -1 and discards any records already counted.
                                        if ( rtype == ClockUCSDataRecord.RecordType.None || 
                                             rtype == ClockUCSDataRecord.RecordType.Error )
                                        {
                                            throw (new Exception("Error: Clock did not respond to poll data command"));
                                        }
                                        // Other replies, such as Unknown from a failed
                                        // ProcessDataRecord, are retried after flushing the
                                        // channel and sleeping one second. With nAttempts 3, the
                                        // fourth such reply in a row ends the poll.
                                        ++RetryCount;
                                        if (RetryCount > nAttempts)
                                        {
                                            bdone = true;
                                        }
                                        else
                                        {
                                            iComm.ClearBuffer();
                                            Thread.Sleep(1000);
                                        }
                                    }
                                    break;
                            }
                        }
                        else
                        {
                            throw (new Exception("Error sending Poll data command"));
                        }
                    }
                    // 
                    // return #of data records read...
                    //
                    return records;
                }
                else
                {
                    throw (new Exception("Clock communication channel not set"));
                }
            }
            catch (Exception)
            {
                return -1;
            }
        }
        /// <summary>
        /// Send an ACK to the clock
        /// </summary>
        /// <param name="hCancel"></param>
        /// <returns></returns>
        public int SendAck(WaitHandle hCancel)
        {
            try
            {
                // The ACK carries the terminal's own application, terminal and control addresses,
                // not the addresses of the record being acknowledged.
                ClockUCSSerialDataRecord dataRecord = new ClockUCSSerialDataRecord(TerminalAppID, TerminalAddress,
                    TerminalCtrlAddress, (int)ClockUCSDataRecord.MessageCodes.ACK);
                // This overwrites any default encode flags with ENCODE_NO_EXTENDED for ACK records
                // only.
                dataRecord.EncodeFlags = (int)ClockUCSDataRecord.EncodeMasks.ENCODE_NO_EXTENDED;
                // Returns SendDataRecord's status unchanged, or -1 if building or sending throws.
                return SendDataRecord(dataRecord, hCancel);
            }
            catch (Exception)
            {
                return -1;
            }
        }
        /// <summary>
        /// Send a simple command, one that just needs an ACK with no data.
        /// </summary>
        /// <param name="code"></param>
        /// <param name="hCancel"></param>
        /// <param name="response"></param>
        /// <returns></returns>
        public int SendCode(int code, WaitHandle hCancel, ref ClockUCSSerialDataRecord response)
        {
            try
            {
                int status;
                IAEClockCommChan iComm = GetClockCommChannel();
                status = -1;
                // The response record is cleared before anything is sent, so a failed send leaves
                // it empty rather than holding an older reply.
                if (response != null)
                {
                    response.Clear();
                }
                if (iComm == null)
                {
                    LastErrorMessage = "Function SendCode: " + "Clock Communication channel not set";
                    return status;
                }
                // The code is sent with the terminal addresses, not with the addresses stored in
                // the response record.
                ClockUCSSerialDataRecord dataRecord = new ClockUCSSerialDataRecord(TerminalAppID, TerminalAddress,
                    TerminalCtrlAddress, code);
                status = SendDataRecord(dataRecord, hCancel);
                if (status >= 0)
                {
                    // A reply is read only when the caller supplied a response record. Its read
                    // status then replaces the send status as the result.
                    if (response != null)
                    {
                        status = response.Read(iComm, hCancel, true);
                    }
                }
                return status;
            }
            catch (Exception)
            {
                return -1;
            }
        }
		/// <summary>
		/// Sends a single code with no response record, so nothing is read back and the result is
		/// just the send status.
		/// </summary>
		public int SendNoReplyCode(int code, WaitHandle hCancel  )
		{
			ClockUCSSerialDataRecord ret = null;
			return SendCode(code, hCancel, ref ret);
		}
        #region Send and receive data to and from a clock.

        /// <summary>
        /// This routine sends data to the clock - pauses until it gets a reply back
        /// or times out trying, then returns...
        /// </summary>
        /// <param name="str"></param>
        /// <param name="hCancel"></param>
        /// <param name="appID"></param>
        /// <param name="termAddr"></param>
        /// <param name="ctrlAddr"></param>
        /// <returns></returns>
        public override int SendClockData( string str, WaitHandle hCancel , 
            int appID, int termAddr, int ctrlAddr)
        {
            try
            {
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm == null)
                {
                    LastErrorMessage = "Function SendClockData: " + "Clock Communication channel not set";
                    return -1;
                }
                // An empty or null string is treated as nothing to send. It returns 0 before any
                // SELECT goes out.
                if (str == null || str.Length == 0)
                {
                    return 0;
                }
                // This record only receives the SELECT reply. The SELECT itself goes out with the
                // terminal addresses, and the reply is read but its content is not examined.
                ClockUCSSerialDataRecord responseRecord = new ClockUCSSerialDataRecord(appID,
                   termAddr, ctrlAddr, (int)ClockUCSDataRecord.MessageCodes.NOP);

                if (SendCode((int)ClockUCSDataRecord.MessageCodes.SELECT, hCancel, ref responseRecord) < 0)
                {
                    LastErrorMessage = "Function SendClockData: " + "Error sending select command";
                    return -1;
                }
                ClockUCSSerialDataRecord dataRecord = new ClockUCSSerialDataRecord(appID,
                    termAddr, ctrlAddr, (int)ClockUCSDataRecord.MessageCodes.NOP);

                // When AppendEOT is set, the data record is encoded with an EOT appended. This
                // replaces any encode flags set by the constructor.
                if (AppendEOT)
                {
                    dataRecord.EncodeFlags = (int)ClockUCSDataRecord.EncodeMasks.ENCODE_APPEND_EOT;
                }
                dataRecord.SetData(str);
                // Only a positive send status counts as sent; zero falls through to
                // ERROR_SEND_DATA just like a negative one.
                if ( SendDataRecord(dataRecord, hCancel) > 0 )
                {
                    // Ok, data has been sent - wait for an ACK back ...
                    bool bdone = false;
 					ClockUCSDataRecord.RecordType rtype = ClockUCSDataRecord.RecordType.Unknown;
                    DateTime deadline = DateTime.Now;
                    // The overall 45-second deadline caps how long data or keep-alive traffic can
                    // extend the wait. Each ReceiveClockReply call also has its own 45-second
                    // limit.
                    deadline = deadline.AddSeconds(45);
                    while (!bdone)
                    {
                        rtype = ReceiveClockReply(iComm, hCancel, 45000);
                        // Data and keep-alive replies do not end the wait. Data is written and
                        // acknowledged inside ReceiveClockReply while the loop keeps looking for
                        // the clock's answer to this send.
                        if (rtype == ClockUCSDataRecord.RecordType.Data ||
                             rtype == ClockUCSDataRecord.RecordType.KeepAlive)
                        {
                            if (DateTime.Now > deadline)
                            {
                                bdone = true;
                                // Past the deadline the result is forced to None, which is then
                                // reported as ERROR_RCV_DATA.
                                rtype = ClockUCSDataRecord.RecordType.None;
                            }
                        }
                        else
                        {
                            // Any other reply type ends the wait, including None from a timeout or
                            // cancel and Unknown from a processing failure.
                            bdone = true;
                        }
                    }
                    //
                    // send data- wait for ACK.  If we get some sort of response other than
                    // an ACK then return an error.
                    //
                    return (rtype == ClockUCSDataRecord.RecordType.Ack ? 1 : AEClock.ERROR_RCV_DATA);
                }
                return AEClock.ERROR_SEND_DATA;
            }
            catch (Exception)
            {
                return -1;
            }
        }
        /// <summary>
        /// Send data and then return immediately.  This routine is only used when the clock
        /// is something we are holding up for an external use (i.e. talk only).  The clock 
        /// is required NOT to respond..
        /// </summary>
        /// <param name="str"></param>
        /// <param name="hCancel"></param>
        /// <param name="appID"></param>
        /// <param name="termAddr"></param>
        /// <param name="ctrlAddr"></param>
        /// <returns></returns>
        public override int SendNoReplyData(string str, WaitHandle hCancel, int appID, 
            int termAddr, int ctrlAddr)
        {
            try
            {
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm == null)
                {
                    LastErrorMessage = "Function SendNoReplyData: " + "Clock Communication channel not set";
                    return -1;
                }
                // As in SendClockData, empty input returns 0 before the SELECT exchange.
                if (str == null || str.Length == 0)
                {
                    return 0;
                }
                ClockUCSSerialDataRecord responseRecord = new ClockUCSSerialDataRecord(appID,
                   termAddr, ctrlAddr, (int)ClockUCSDataRecord.MessageCodes.NOP);

                // The SELECT reply is still read here; only sending the data record skips waiting
                // for an answer.
                if (SendCode((int)ClockUCSDataRecord.MessageCodes.SELECT, hCancel, ref responseRecord) < 0)
                {
                    LastErrorMessage = "Function SendNoReplyData: " + "Error sending select command";
                    return -1;
                }
                ClockUCSSerialDataRecord dataRecord = new ClockUCSSerialDataRecord(appID,
                    termAddr, ctrlAddr, (int)ClockUCSDataRecord.MessageCodes.NOP);

                if (AppendEOT)
                {
                    dataRecord.EncodeFlags = (int)ClockUCSDataRecord.EncodeMasks.ENCODE_APPEND_EOT;
                }
                dataRecord.SetData(str);
                // A positive send status returns 1 right away; no ACK or other reply is read for
                // the data itself.
                if (SendDataRecord(dataRecord, hCancel) > 0)
                {
                    return 1;
                }
                return AEClock.ERROR_SEND_DATA;
            }
            catch (Exception)
            {
                return -1;
            }
         }
        public override ClockUCSDataRecord SendRcvClockCommand(string cmd, string respPattern,
             WaitHandle hCancel, int maxResponseWait,
            WriteClockDataDelegate writer, string dataFileName ,
            ref bool bDataSent  )
        {
            try
            {
                // Cleared first so that every early return reports the command as not sent.
                bDataSent = false;
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm == null)
                {
                    LastErrorMessage = "Function SendRcvClockCommand: " + "Clock Communication channel not set";
                    return null;
                }
                // A response pattern is required even when no command is sent, because it is the
                // only way the read loop below can succeed.
                if (respPattern == null || respPattern.Length == 0)
                {
                    LastErrorMessage = "Function SendRcvClockCommand: " + "Missing response pattern";
                    return null;
                }
                // A null or empty command skips the EOT, SELECT, command and ACK exchange. The
                // method then just polls for a response to something sent earlier.
                if ( cmd != null && cmd.Length > 0 )
                {
                    // Send the command, we must get an ACK....
                    ClockUCSSerialDataRecord dataRecord = new ClockUCSSerialDataRecord(TerminalAppID, TerminalAddress,
                      TerminalCtrlAddress, (int)ClockUCSDataRecord.MessageCodes.NOP);

                    //
                    // Always send an EOT first, then a select command, then finally our 
                    // command..
                    
                    int status = SendNoReplyCode((int)ClockUCSDataRecord.MessageCodes.EOT, hCancel);
                    // A failed EOT or command send is reported on the console and returns null,
                    // without setting LastErrorMessage.
                    if (status < 0)
                    {
                        System.Console.WriteLine("Function SendRcvClockCommand: "
                             + "Unable to send EOT to clock for command:" + cmd);
                        return null;
                    }
                    ClockUCSSerialDataRecord selectResponse = new ClockUCSSerialDataRecord(TerminalAppID, TerminalAddress,
                        TerminalCtrlAddress, (int)ClockUCSDataRecord.MessageCodes.NOP);
                    if (SendCode((int)ClockUCSDataRecord.MessageCodes.SELECT, hCancel, ref selectResponse) < 0)
                    {
                        LastErrorMessage = "Function SendRcvClockCommand: " + "Error sending select command";
                        return null;
                    }
                    if (AppendEOT)
                    {
                        dataRecord.EncodeFlags = (int)ClockUCSDataRecord.EncodeMasks.ENCODE_APPEND_EOT;
                    }
                    dataRecord.SetData(cmd);
                    if ( SendDataRecord(dataRecord, hCancel) <= 0 )
                    {
                        System.Console.WriteLine("Function SendRcvClockCommand: "
                                + "Unable to send command:" + cmd );
                        return null;
                    }
                    // Exactly one record is read after the command, and it must be an Ack. Any
                    // other record or none at all aborts with null, and the record read is not
                    // processed.
                    ClockUCSSerialDataRecord ack = (ClockUCSSerialDataRecord)GetNextDataRecord(hCancel , true);
                    if (ack == null || ack.CommRecordType != ClockUCSDataRecord.RecordType.Ack)
                    {
                        System.Console.WriteLine("Function SendRcvClockCommand: " + "Ack not received" + cmd);
                        return null;
                    }
                    bDataSent = true;
                }
                //
                //  Now, we try and read back a record - just the one, it doesn't send
                //  an EOT for a specific command response, just pauses..
                //
                //  We read the record - check the pattern - return the record and 
                //  send an ACK back..
                //
                bool bdone = false;
                //
                // Attempt reads of data for maxResponseWait milliseconds, then return....
                //
                ClockUCSSerialDataRecord recResponse = new ClockUCSSerialDataRecord();
                
                int resStatus;
                // maxResponseWait is in milliseconds. For example, 5000 keeps polling for up to
                // five seconds, checked before each poll.
                DateTime startTime = DateTime.Now;
                TimeSpan tmax = new TimeSpan(0, 0, 0, 0, maxResponseWait);
                while (DateTime.Now - startTime < tmax && !bdone)
                {
                    bool bProcessRecord = false;
                    // The same record object is cleared and reused for every poll, so the object
                    // returned on success is the last reply read.
                    recResponse.Clear();
                    // Each pass sends POLL and reads one reply into recResponse. A failed send or
                    // read throws, which the catch turns into null with LastErrorMessage set.
                    resStatus = SendCode((int)ClockUCSDataRecord.MessageCodes.POLL, hCancel, ref recResponse);
                    if ( resStatus < 0 )
                    {
                        throw ( new Exception("Function SendRcvClockCommand: " 
                                + "Error no response to poll data command"));
                    }
                    if (recResponse.CommRecordType == ClockUCSDataRecord.RecordType.Data )
                    {
                        bProcessRecord = true;
                        // The first byte of the record data is skipped before matching. The rest
                        // is decoded as ASCII and searched for the pattern ignoring case, so "ok"
                        // matches "OK" anywhere in it.
                        byte[] data = recResponse.GetRecordData(1);        // skip the first char - 'tran'
                        if ( data != null )
                        {
                            string s = Encoding.ASCII.GetString(data,0,data.Length);
                            if (s.IndexOf(respPattern,0,StringComparison.InvariantCultureIgnoreCase ) >= 0)
                            {
                                // A matching record ends the loop and is acknowledged here. It is
                                // neither written out nor passed to ProcessDataRecord.
                                bdone = true;
                                bProcessRecord = false;
                                SendAck(hCancel);
                            }
                        }
                    }
                    // Data records that do not match are stored and acknowledged, then polling
                    // continues until a match or the time limit.
                    if ( bProcessRecord )
                    {
                        if ( writer == null )
                        {
                            // No delegate for writing, then just process the record ourself...
                            int processed = ProcessDataRecord(null , recResponse);
                            if ( processed < 0 )
                            {
                                throw ( new Exception("Error processing data record during SendRcvClockCommand: " + respPattern));
                            }
                            if ( processed > 0 )
                            {
                                SendAck(hCancel);
                            }
                        }
                        else
                        {
                            if ( recResponse.CommRecordType ==  ClockUCSDataRecord.RecordType.Data )
                            {
                                // Let the delegate write the output.........
                                if ( writer( this , recResponse , dataFileName ) > 0 )
                                {
                                    // ..... and send an ACK...
                                    SendAck(hCancel);
                                }
                                else
                                {
                                    throw ( new Exception("Error calling write data delegate during SendRcvClockCommand: " + respPattern));
                                }
                            }
                        }
                    }
                }
                // Returns the matched record only if the pattern was seen. Running out of time
                // returns null without setting LastErrorMessage.
                if (bdone)
                {
                    return recResponse;
                }
                return null;
            }
            catch (Exception e)
            {
                LastErrorMessage = e.Message ;
                return null;
            }
        }
        #endregion        
        /// <summary>
        /// Records built here use the terminal's own application, terminal and control addresses
        /// with a NOP code.
        /// </summary>
        public override ClockUCSDataRecord CreateDataRecord( )
        {
            // Create a Serial data record....
            return new ClockUCSSerialDataRecord(TerminalAppID,TerminalAddress,TerminalCtrlAddress,
                (int)ClockUCSSerialDataRecord.MessageCodes.NOP);
        }
        public override int Connect( WaitHandle hCancel, int timeout )
        {
            // The channel is fetched outside the try block, so an exception from
            // GetClockCommChannel is not caught here.
            int status;
            IAEClockCommChan iComm = GetClockCommChannel();
            status = -1;
            try
            {
                if (iComm == null)
                {
                    // Without a channel, -1 is returned and the clock status is left as it was.
                    return status;
                }
                // In HOST mode the clock opens the channel if needed and clears its buffer. In
                // other modes it only checks whether the channel is already connected.
                if (ConnectMode == ClockConnectMode.HOST)
                {
                    SetClockStatus(ClockStatus.OFFLINE, "Attemping to connecting");
                    if (!iComm.IsConnected)
                    {
                        iComm.Connect();
                    }
                    iComm.ClearBuffer();
                }
                if ( !iComm.IsConnected )
                {
                    // A channel that is still closed marks the clock DISCONNECTED and returns -1.
                    // Success marks it ONLINE and returns 1.
                    SetClockStatus(ClockStatus.DISCONNECTED, "Unable to open communication channel");
                    return status;
                }
                if (iComm.IsConnected)
                {
                    SetClockStatus(ClockStatus.ONLINE);
                    status = 1;
                }
                return status;
            }
            catch (Exception)
            {
                // Any exception while connecting also marks the clock DISCONNECTED.
                SetClockStatus(ClockStatus.DISCONNECTED);
                return -1;
            }
        }

        /// <summary>
        /// These nine command characters are shared by all instances. CreateClockTask builds tasks
        /// for four of them directly; the other five get a task only if base.CreateClockTask
        /// returns one.
        /// </summary>
        private static char[] m_scriptCommands =  {
                                                      (char) AEClockScriptCommands.CMD_LOAD_MESSAGE,
                                                      (char) AEClockScriptCommands.CMD_LOAD_APLMESSAGE,
                                                      (char) AEClockScriptCommands.CMD_SEND_DATA,
                                                      (char) AEClockScriptCommands.CMD_SENDWAIT_DATA,
                                                      (char) AEClockScriptCommands.CMD_WAIT_DATA,
                                                      (char) AEClockScriptCommands.CMD_POLLDATA,
                                                      (char) AEClockScriptCommands.CMD_DIAL_MODEM,
                                                      (char) AEClockScriptCommands.CMD_RESETSERIALCOMM,
                                                      (char) AEClockScriptCommands.CMD_HANGUPMODEM 
                                                      
                                                  };

    }
}
