/*
 * Connects to a clock over a comm channel and exchanges UCS records with it, sending commands and
 * reading back what the clock returns. Incoming records come from the base class's record readers
 * and are all routed through ProcessDataRecord. That method re-enables events for admin replies,
 * stores the clock's local time from keep-alives, and writes data records to the engine's clock
 * data file and to every registered data writer before acking. The send methods build a
 * ClockUCSEnetDataRecord, set its EncodeFlags and pass it to SendDataRecord. SendClockData then
 * waits for an Ack, while SendRcvClockCommand reads replies until one contains a given text. Most
 * methods catch every exception and report failure as -1 or null rather than throwing.
 */
using System;
using System.Text;
using System.Threading;
using GALVEFEN.AEComm;
using NodaTime;
using System.Xml.Serialization;
using System.Net.Sockets;
using GALVEFEN.AEIntDef;
using GALVEFEN.AEEngine;

namespace GALVEFEN.AEClocks
{
    public class AEEthernetClock:AEClock,IDisposable
    {
        #region members
		
		
        /// <summary>
        /// The array returned by ScriptCommands; CreateClockTask checks each command with
        /// IsValidScriptCommand before handing it to the base class.
        /// </summary>
        static char[] m_scriptCommands = { 'l', 'm', 'd', 't', 'w' };
		#endregion
        /// <summary>
        /// Set to true by Dispose(bool), whichever path calls it: Dispose() or the finalizer.
        /// </summary>
        bool m_disposed = false;
		
        #region IDisposable Members

        public AEEthernetClock()
            : base()
        {
        }

        public AEEthernetClock(IAEEngine iEngine): base(iEngine)
        {
           
        }
        public AEEthernetClock(IAEEngine iEngine, ClockDetails details)
            : base(iEngine)
        {            
            // Applies the supplied details right after base construction, so the clock is
            // configured before the constructor returns.
            SetClockDetails(details, false);           
        }

        public void Dispose()
        {
            // Passes true for the explicit-dispose path, then suppresses finalization so the
            // finalizer does not run Dispose a second time.
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        override protected void Dispose(bool bdisposing)
        {
            m_disposed = true;
            base.Dispose(bdisposing);
        }

        ~AEEthernetClock()
        {
            // The finalizer path passes false to the base Dispose.
            this.Dispose(false);
        }

        #endregion

        #region ScriptProcessing
        public override char[] ScriptCommands
        {
            get
            {                
                return m_scriptCommands;
            }
        }
       
        /// <summary>
        /// Returns null both for a command letter that fails IsValidScriptCommand and for any
        /// exception thrown by the base task factory, so callers only see null, never an exception.
        /// </summary>
        public override ClockTaskBase CreateClockTask(char cmd, string cmdArgs)
        {
            try
            {
                if (!IsValidScriptCommand(cmd))
                    return null;                
                return base.CreateClockTask(cmd, cmdArgs);
            }
            catch (Exception)
            {
                return null;
            }
        }
        #endregion

        #region CommFunctions

        /// <summary>
        /// Returns 1 for handled admin replies and keep-alives, or the WriteClockData result for
        /// logged records, or -1 on invalid, empty or failed input. The iComm parameter is never
        /// read here, which lets SendRcvClockCommand pass null.
        /// </summary>
        public override int ProcessDataRecord(IAEClockCommChan iComm, ClockUCSDataRecord dr)
        {
            int iret = 0;
            try
            {                
                // if invalid data received, set events enable to restore status
                // then fail
                if (!dr.IsValidData)
                {
                    // EventsEnabled is turned back on even on failure, so a bad record does not
                    // leave events switched off.
                    EventsEnabled = true;
                    LastErrorMessage = "Attempt to process invalid data record";
                    return -1;
                }
                if (dr.IsAdminData)
                {
                    // Every admin type except KeepAlive turns events back on and returns 1.
                    // KeepAlive returns 1 without touching EventsEnabled.
                    switch (dr.CommRecordType)
                    {
                        case ClockUCSDataRecord.RecordType.Ack:
                            EventsEnabled = true;
                            iret = 1;
                            break;
                        case ClockUCSDataRecord.RecordType.Nak:
                            EventsEnabled = true;
                            iret = 1;
                            break;
                        case ClockUCSDataRecord.RecordType.KeepAlive:
                            string localTime;
                            iret = 1;
                            // Reads the record's data as a string from position 4. An empty or
                            // null result leaves the stored clock time unchanged but still returns
                            // 1.
                            localTime = dr.GetRecordDataString(4);
                            if (String.IsNullOrEmpty(localTime))
                                break;
                            ClockLocalTimeReceived = System.DateTime.Now;
                            ClockLocalTime = localTime;
                            // Resetting LastClockTimeSync to MinValue marks the last sync as
                            // never, right after a new clock local time is stored.
                            LastClockTimeSync = System.DateTime.MinValue;
                            break;
                        case ClockUCSDataRecord.RecordType.TwoWay:
                            EventsEnabled = true;
                            iret = 1;
                            break;
                        case ClockUCSDataRecord.RecordType.OneWay:
                            EventsEnabled = true;
                            iret = 1;
                            break;
                        case ClockUCSDataRecord.RecordType.WEM:
                            EventsEnabled = true;
                            iret = 1;
                            break;
                        // Any other admin type is formatted and written to the clock data file.
                        // Its WriteClockData result is returned as is, and no Ack is sent for it.
                        default:
                            EventsEnabled = true;
                            String logRec = FormatDataRecordOutput(dr);
                            if (logRec != null)
                                iret = GetClockEngine().WriteClockData(ClockName, DataFileName, logRec );
                            else
                                iret = -1;
                            break;
                    }
                    return iret;
                }              
                // For non-admin records, events are re-enabled before the length check, so a
                // zero-length record still restores them.
                EventsEnabled = true;
                if (dr.Length <= 0)
                {
                    LastErrorMessage = "Attempt to process zero length data record";
                    return -1;
                }
                    
                // log the msg to file
                IAEEngine iEngine =  GetClockEngine();
                // Checks the engine before formatting so a missing engine gives a clear message.
                // The write below fetches the engine again instead of reusing iEngine.
                if (iEngine == null)
                {
                    LastErrorMessage = "Cannot access clock engine while processing data record";
                    return -1;
                }
                String logRecord = FormatDataRecordOutput(dr);
                if (logRecord != null)
                {
                    iret = GetClockEngine().WriteClockData(ClockName, DataFileName, logRecord);
                    // The extra writers run only after a successful file write. Any writer failure
                    // sets iret to -1 and keeps only the last failing writer's message, but the
                    // loop still goes on to the remaining writers.
                    if (iret > 0)
                    {
                        foreach (IAEClockDataWriter writer in m_IDataWriters)
                        {
                            if (writer.Write(this, dr) < 0)
                            {
                                iret = -1;
                                LastErrorMessage = writer.LastErrorMessage;
                            }
                        }
                    }
                }
                else
                    iret = -1;
                // The Ack goes out only when the file write and every writer succeeded. A null
                // cancel handle is passed, so SendDataRecord gets no cancel handle for it.
                if (iret > 0)
                  SendAck(null);                    
            }
            catch (Exception)
            {
                return -1;
            }
            return iret;
        }
		
        /// <summary>
        /// Drains records already waiting on the channel and returns the last ProcessDataRecord
        /// result, or 0 when nothing was read. For example, two records processed with 1 and 1,
        /// then no bytes left, returns 1.
        /// </summary>
        public override int ProcessReceivedClockData(WaitHandle hCancel)
        {
            try
            {
                ClockUCSEnetDataRecord dr;
                bool done = false;
                int iret = 0;
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm == null)
                {
                    LastErrorMessage = "Function ProcessReceivedClockData: Clock Comm Channel not set";
                    return -1;
                }
                // Both Disconnected and Connecting count as not connected, so reading is refused
                // during a connect attempt.
                if (Status == ClockStatus.Disconnected || Status == ClockStatus.Connecting)
                {
                    LastErrorMessage = "Clock not connected";
                    return -1;
                }
                iret = 0;
                while (!done)
                {
                    //check to see if the job has been cancelled. quit if so
                    
                    if (hCancel.WaitOne(0))
                    {
                        // Cancel only marks the loop finished. If bytes are still available, the
                        // same pass still reads and processes one more record and its result
                        // replaces the 0.
                        done = true;
                        iret = 0;
                    }
                    if (iComm.BytesAvailable > 0)
                    {
                        // The cast assumes the base reader returns Ethernet records. Any other
                        // type throws InvalidCastException, which the catch turns into -1.
                        dr =  (ClockUCSEnetDataRecord)GetNextDataRecord(hCancel, false);
                        if (dr != null)
                        {
                            iret = ProcessDataRecord(iComm,dr);
                            // A negative result stops the drain at once. Records left in the
                            // channel wait for the next call.
                            if (iret < 0)
                                done = true;
                        }
                        else
                            done = true;
                    }
                    else
                        done = true;

                }
                return iret;
            }
            catch (Exception)
            {
                LastErrorMessage = "Exception in function ProcessReceivedClockData";
                return -1;
            }
            
        }
        
        /// <summary>
        /// Waits for one record, runs it through ProcessDataRecord and returns its CommRecordType.
        /// It returns Unknown if processing fails or throws, and None on cancel or timeout. A
        /// timeout of 0 or less sets no deadline, so only a record or the cancel handle ends the
        /// loop.
        /// </summary>
        protected ClockUCSDataRecord.RecordType ReceiveClockReply(IAEClockCommChan iComm, WaitHandle hCancel, int timeout)
        {            
            ClockUCSEnetDataRecord dr;
            ClockUCSDataRecord.RecordType iret;
            bool done;            
            DateTime exit_time;
            try
            {
                iret = ClockUCSDataRecord.RecordType.None;
                exit_time = System.DateTime.Now;
                if (timeout > 0)
                    exit_time = System.DateTime.Now.AddMilliseconds(timeout);
                done = false;
                while (!done)
                {
                    if (hCancel != null)
                    {
                        // A null handle is allowed here and simply means the wait cannot be
                        // cancelled.
                        done = hCancel.WaitOne(0);
                    }
                    if (!done)
                        dr = (ClockUCSEnetDataRecord)GetNextDataRecord(hCancel, true);
                    else
                        dr = null;
                    if (dr != null)
                    {
                        if (ProcessDataRecord(iComm,dr) < 0)
                        {
                            done = true;
                            iret = ClockUCSDataRecord.RecordType.Unknown;
                        }
                        else
                        {
                            done = true;
                            // The type is returned only after ProcessDataRecord has handled the
                            // record, so an Ack or KeepAlive has already updated state by the time
                            // the caller sees it.
                            iret = dr.CommRecordType;
                        }
                    }
                    if (!done && timeout > 0 && exit_time.CompareTo(System.DateTime.Now) <= 0)
                    {
                        done = true; // time out
                        iret = ClockUCSDataRecord.RecordType.None;
                    }
                }                
            }
            catch (Exception)
            {
                iret = ClockUCSDataRecord.RecordType.Unknown;
            }
            return iret;
        }
        
        /// <summary>
        /// Sends an empty record carrying only the TWAOnly flag, plus AppendEOT when that setting
        /// is on. It returns the SendDataRecord result, or -1 on exception.
        /// </summary>
        public int SendTWA(WaitHandle hCancel)
        {
            try
            {
                ClockUCSEnetDataRecord rec = new ClockUCSEnetDataRecord(TerminalAppID,TerminalAddress, TerminalCtrlAddress, 0);
                int encodeFlags;
                encodeFlags = 0;
                if (AppendEOT)
                    encodeFlags = ClockUCSDataRecord.AppendEOT;
                // OR keeps the AppendEOT bit set just above. Both flags can be present, for
                // example AppendEOT|TWAOnly.
                encodeFlags |= ClockUCSDataRecord.TWAOnly;
                rec.EncodeFlags = encodeFlags;
                return SendDataRecord(rec, hCancel);
            }
            catch (Exception)
            {
                return -1;
            }
        }

        /// <summary>
        /// Builds the same empty addressed record as SendTWA but flags it AckOnly.
        /// ProcessDataRecord and SendRcvClockCommand call it after a data record has been handled
        /// successfully.
        /// </summary>
        public int SendAck(WaitHandle hCancel)
        {
            try
            {
                ClockUCSEnetDataRecord rec = new ClockUCSEnetDataRecord(TerminalAppID,TerminalAddress, TerminalCtrlAddress, 0);
                int encodeFlags;
                encodeFlags = 0;
                if (AppendEOT)
                    encodeFlags = ClockUCSDataRecord.AppendEOT;
                encodeFlags |= ClockUCSDataRecord.AckOnly;
                rec.EncodeFlags = encodeFlags;
                return SendDataRecord(rec, hCancel);

            }
            catch (Exception)
            {
                return -1;
            }
        }

        public override int SendClockData(string str, WaitHandle hCancel, int appID, int termAddr, int ctrlAddr)
        {
            try
            {
                bool done;
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm == null)
                {
                    LastErrorMessage = "Function SendClockData: Clock Communication channel not set";
                    return -1;
                }
                // An empty string is not sent and gives 0, which is distinct from both success (1)
                // and the error codes.
                if (str == null || str.Length == 0)
                    return 0;
                
                ClockUCSEnetDataRecord rec = new ClockUCSEnetDataRecord(appID, termAddr, ctrlAddr, 0);
                if (AppendEOT)
                    rec.EncodeFlags = ClockUCSDataRecord.AppendEOT;
                rec.SetData(str);
                if (SendDataRecord(rec, hCancel) > 0)
                {
                    // wait for response
                    done = false;
                    ClockUCSDataRecord.RecordType rtype = ClockUCSDataRecord.RecordType.Unknown;
                    DateTime exit_time = DateTime.Now;
                    // This overall 45-second deadline is separate from ReceiveClockReply's own
                    // 45-second timeout, which starts again on every call. Keep-alives arriving
                    // every few seconds would keep restarting that timer, so only this deadline
                    // ends such a wait.
                    exit_time = exit_time.AddSeconds(45.0);
                    while (!done)
                    {
                        rtype = ReceiveClockReply(iComm, hCancel, 45000);
                        // Data and KeepAlive replies have already been processed inside
                        // ReceiveClockReply, so the loop just waits again. Any other type ends the
                        // wait.
                        if (rtype != ClockUCSDataRecord.RecordType.Data && rtype != ClockUCSDataRecord.RecordType.KeepAlive)
                        {
                            done = true;
                        }
                        else
                        {
                            // check for stuck connection where data response never comes and keep alives continue
                            if (DateTime.Now > exit_time)
                            {
                                done = true;
                                rtype = ClockUCSDataRecord.RecordType.None;
                            }
                        }
                    }
                    // Only an Ack counts as success. Nak, None (timeout or cancel), Unknown and
                    // other admin types all return ERROR_RCV_DATA.
                    if (rtype == ClockUCSDataRecord.RecordType.Ack)
                        return 1;
                    else
                        return AEClock.ERROR_RCV_DATA;
                }
                else
                {
                    Console.WriteLine("Unable to send clock data:" + str);
                    return AEClock.ERROR_SEND_DATA;
                }


            }
            catch (Exception)
            {
                
                return -1;
            }
            
        }

        /// <summary>
        /// Same addressing and EOT handling as SendClockData, but it returns 1 as soon as
        /// SendDataRecord succeeds, without reading any reply.
        /// </summary>
        public override int SendNoReplyData(string str, WaitHandle hCancel, int appID, int termAddr, int ctrlAddr)
        {
            try
            {
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm == null)
                {
                    LastErrorMessage = "Function SendNoReplyData: Clock Communication channel not set";
                    return -1;
                }
                if (str == null || str.Length == 0)
                    return 0;
                
                ClockUCSEnetDataRecord rec = new ClockUCSEnetDataRecord(appID, termAddr, ctrlAddr, 0);
                if (AppendEOT)
                    rec.EncodeFlags = ClockUCSDataRecord.AppendEOT;
                rec.SetData(str);
                if (SendDataRecord(rec, hCancel) > 0)
                {
                    return 1;
                }
                else
                {
                    Console.WriteLine("Unable to send clock data:" + str);
                    return AEClock.ERROR_SEND_DATA;
                }                                                    
            }
            catch (Exception)
            {
                
                return -1;
            }
            
        }

        /// <summary>
        /// Sends cmd if given, then reads replies until a Data record's text contains respPattern,
        /// and returns that record. Data records that do not match are logged and acked along the
        /// way. It returns null if the reply stream ends first or anything fails, with the message
        /// stored in LastErrorMessage.
        /// </summary>
        public override ClockUCSDataRecord SendRcvClockCommand(string cmd, string respPattern, WaitHandle hCancel, int maxResponseWait, WriteClockDataDelegate writer, string dataFileName, ref bool bDataSent)
        {
            try
            {
                // Set before any check so the caller can tell, even when null is returned, whether
                // the command actually went out.
                bDataSent = false;
                bool responseRcvd = false;
                bool done;
                ClockUCSEnetDataRecord rec;
                bool processRec;
                IAEClockCommChan iComm = GetClockCommChannel();
                if (iComm == null)
                {
                    LastErrorMessage = "Function SendRcvClockCommand: Clock Communication channel not set";
                    return null;
                }
                if (respPattern == null || respPattern.Length == 0)
                {
                    LastErrorMessage = "Function SendRcvClockCommand: Missing response pattern";
                    return null;
                }
                // A null or empty cmd skips sending, so the method only listens for a reply
                // matching the pattern.
                if (cmd != null && cmd.Length > 0)
                {
                    // Create Record
                    ClockUCSEnetDataRecord urec = new ClockUCSEnetDataRecord(TerminalAppID, TerminalAddress, TerminalCtrlAddress, 0);
                    if (AppendEOT)
                        urec.EncodeFlags = ClockUCSDataRecord.AppendEOT;
                    urec.SetData(cmd);                    
                    if (SendDataRecord(urec, hCancel) <= 0)
                    {
                        Console.WriteLine("Unable to send clock data:" + cmd);
                        return null;
                    }
                    bDataSent = true;
                }
                rec = (ClockUCSEnetDataRecord)GetClockReply(hCancel, maxResponseWait);
                done = false;
                while (rec != null && done == false)
                {
                    processRec = false;
                    if (rec.CommRecordType == ClockUCSDataRecord.RecordType.Data)
                    {
                        processRec = true;
                        // Takes the record data from position 1 and decodes it as ASCII. The
                        // pattern match ignores case, so "ok" matches a reply containing "OK".
                        byte[] data = rec.GetRecordData(1);
                        if (data != null)
                        {
                            string resp = Encoding.ASCII.GetString(data, 0, data.Length);
                            if (resp.IndexOf(respPattern, 0, StringComparison.InvariantCultureIgnoreCase) >= 0)
                            {
                                done = true;
                                responseRcvd = true;
                                // The matching reply is acked here and kept out of processing, so
                                // it is neither logged nor acked twice.
                                processRec = false;
                                SendAck(hCancel);
                            }
                        }

                    }
                    // Only unmatched Data records reach this point. Admin and other record types
                    // are skipped without processing and the loop reads the next reply.
                    if (processRec)
                    {
                        if (writer == null)
                        {
                            // ProcessDataRecord sends its own Ack on success, so no Ack is sent
                            // here. The null channel is harmless because that method never uses
                            // it.
                            if (ProcessDataRecord(null, rec) < 0)
                            {
                                throw new Exception("Error processing data record during SendRcvClockCommand: " + respPattern);
                            }
                        }
                        else
                        {
                            if (rec.CommRecordType == ClockUCSDataRecord.RecordType.Data)
                            {
                                // With a writer delegate, the delegate replaces ProcessDataRecord,
                                // and the Ack depends only on the delegate returning a positive
                                // value.
                                if (writer(this, rec, dataFileName) > 0)
                                {
                                    SendAck(hCancel);
                                }
                                else
                                {
                                    throw new Exception("Error calling write data delegate during SendRcvClockCommand: " + respPattern);
                                }
                            }
                        }
                    }
                    if (!done)
                        rec = (ClockUCSEnetDataRecord)GetClockReply(hCancel, maxResponseWait);
                }
                // When GetClockReply returns null before a match, the loop ends and null is
                // returned even though data may have been sent.
                if (responseRcvd)
                    return rec;
                else
                    return null;
            }
            catch (Exception ex)
            {
                LastErrorMessage = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Creates an empty record addressed with this clock's terminal application, terminal and
        /// control addresses.
        /// </summary>
        public override ClockUCSDataRecord CreateDataRecord()
        {
            return new ClockUCSEnetDataRecord(TerminalAppID,TerminalAddress, TerminalCtrlAddress, 0);
        }

        #endregion

        #region PublicMembers
        /// <summary>
        /// Only HOST mode actively opens the channel and sets Connecting. Other modes just check
        /// whether the channel is already connected. It returns 1 when connected, -1 (status
        /// Disconnected) when not, and 0 when no channel is set.
        /// </summary>
        public override int Connect(WaitHandle hCancel, int timeout)
        {
            IAEClockCommChan iComm = GetClockCommChannel();
            if (iComm != null)
            {
                if (ConnectMode == ClockConnectMode.HOST)
                {
                    SetClockStatus(ClockStatus.Connecting, "Attemping to connecting");
                    iComm.Connect();
                }
                if (!iComm.IsConnected)
                {
                    SetClockStatus(ClockStatus.Disconnected, "Unable to connect");
                    return -1;
                }
                else
                    return 1;
            }
            SetClockStatus(ClockStatus.Disconnected);           
            return 0;
        }

        #endregion
    }

	
}
