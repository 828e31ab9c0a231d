/*
 * Builds and parses clock communication frames for two transports that share one base record. The
 * Ethernet form starts with a slash, app ID, terminal address and GS. The serial form is wrapped
 * in SOH, controller address, terminal address and STX, and is closed by ETX, a two-character LRC
 * and EOT. For each transport, Write encodes the fields and encode flags into the record bytes and
 * passes them to the channel. Read scans the channel buffer for one frame, takes it out and runs
 * Extract, which checks the layout and sets the record type, admin flag and addresses. DataBytes
 * and NoHeaderDataBytes then slice the stored record bytes.
 */
using System;
using System.Collections.Generic;
using System.Text;
using GALVEFEN.AEComm;
using System.Threading;

namespace GALVEFEN.AEClocks
{
    [Serializable()]
    public class ClockUCSEnetDataRecord : ClockUCSDataRecord
    {
        /// <summary>
        /// Canned admin payloads that Encode sends for the TWA, Ack and Nak encode flags. Their
        /// leading space lands at index 4 of the frame, the byte that Extract compares with nSPACE
        /// to tell admin text from data, and the same words are matched when such a record is read
        /// back.
        /// </summary>
        private static byte[] TWAAckData = Encoding.ASCII.GetBytes(" GALVEFEN TWY");
        private static byte[] AckData = Encoding.ASCII.GetBytes(" GALVEFEN ACK");
        private static byte[] NakData = Encoding.ASCII.GetBytes(" GALVEFEN NAK");

        public ClockUCSEnetDataRecord()
            : base()
        {
        }

        public ClockUCSEnetDataRecord(int appID, int termAddr, int ctrlAddr, int encodeFlag = 0)
            : base(appID, termAddr, ctrlAddr, encodeFlag)
        {
        }

        /// <summary>
        /// Ethernet records are not sliced here: the base RecordData value is passed through as is,
        /// header and trailer included.
        /// </summary>
        public override byte[] DataBytes
        {
            get
            {
                return RecordData;
            }
        }

        public override byte[] NoHeaderDataBytes
        {
            get
            {
                // Returns everything after the first GS up to the end of the stored record, so a
                // trailing RS or EOT stays in the result. For example, slash, app ID, address, GS,
                // "ABC", RS yields "ABC" plus RS, which is four bytes. Null comes back when
                // nothing is stored or no GS exists.
                if (m_recordData == null || m_recordData.Length == 0)
                {
                    return null;
                }
                // record starts with either '/' or GS followed by 64 AlphaNumerics '/' + nGS
                int nStrtInd = -1;
                nStrtInd = Array.FindIndex<byte>(m_recordData, x => x == ClockUCSDataRecord.nGS);
                if (nStrtInd < 0)
                {
                    return null;
                }
                nStrtInd++;
                int nLen = m_recordData.Length - nStrtInd;
                byte[] destArray = new byte[nLen];
                Array.Copy(m_recordData, nStrtInd, destArray, 0, nLen);
                return destArray;
            }
        }

        // need to extract TerminalAddress and data string
        public override bool Extract(byte[] recData)
        {
            try
            {
                int endInd, msgLen;
                string msgSubStr;
                bool bValid = false;

                // Type and admin flag are reset first so that a rejected frame never keeps the
                // previous record's classification. The early rejections below return false
                // without writing IsValidData.
                IsAdminData = false;
                CommRecordType = RecordType.Unknown;

                // Four bytes is the fixed header length, so anything shorter cannot hold the
                // slash, app ID, address and GS.
                if (recData == null || recData.Length < 4)
                {
                    return false;
                }
                // The copy is stored before validation, so even a frame rejected below replaces
                // the previous record bytes.
                m_recordData = (byte[])recData.Clone();

                // ENet data record starts with '/' 'H-P' '!-@' GS['0'-'?' (x2) STX] 'data string' [NS] (ETX 'CHKSUM0' 'CHKSUM1')? ETB/ETX '0'
                // since we are including the ack/nak as well, so the record does not have ETX CHKSUM0 CHKSUM1 ETB
                if (recData[0] != ClockUCSDataRecord.nSLASH)
                {
                    return false;
                }
                // The app ID byte must be one of the letters 'A' to 'H', and the terminal address
                // byte that follows must lie between RA_BASE_FIRST and 64.
                if (recData[1] < 'A' || recData[1] > 'H')
                {
                    return false;
                }
                TerminalAppID = recData[1];
                if (recData[2] < (int)ClockMsgFields.RA_BASE_FIRST || recData[2] > 64)
                {
                    return false;
                }
                TerminalAddress = recData[2];
                if (recData[3] != ClockUCSDataRecord.nGS)
                {
                    return false;
                }
                // The body runs from index 4 up to the first RS. A frame with no RS, or with RS
                // directly after GS (msgLen 0), is rejected. Example: slash, 'A', '!', GS, "XYZ",
                // RS gives endInd 7 and msgLen 3.
                endInd = Array.FindIndex<byte>(recData, 4, n => n == ClockUCSDataRecord.nRS);
                if (endInd < 4)
                {
                    return false;
                }
                msgLen = endInd - 4;
                if (msgLen <= 0)
                {
                    return false;
                }
                // The whole frame is decoded so the keyword searches can be limited to the body
                // with start index 4 and count msgLen. ASCII gives one character per byte, so
                // string and byte indexes line up.
                msgSubStr = Encoding.ASCII.GetString(recData);
                if (msgSubStr.Length < 4)
                {
                    return false;
                }
                // A space as the first body byte marks admin text. The keywords are tried in this
                // order, ignoring case, and the first one found anywhere in the body wins, so a
                // body holding both "TwoWay" and "GALVEFEN ACK" is typed TwoWay. Text that matches
                // none of them is still a valid KeepAlive.
                if (recData[4] == ClockUCSDataRecord.nSPACE)
                {
                    // for now accept any mesg that is not data as admin data
                    if (msgSubStr.IndexOf("KEEPALIVE", 4, msgLen, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.KeepAlive;
                        IsAdminData = true;
                        bValid = true;
                    }
                    else if (msgSubStr.IndexOf("TwoWay", 4, msgLen, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.TwoWay;
                        IsAdminData = true;
                        bValid = true;
                    }
                    else if (msgSubStr.IndexOf("GALVEFEN TWY", 4, msgLen, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.TwoWay;
                        IsAdminData = true;
                        bValid = true;
                    }
                    else if (msgSubStr.IndexOf("OneWay", 4, msgLen, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.OneWay;
                        IsAdminData = true;
                        bValid = true;
                    }
                    else if (msgSubStr.IndexOf("None", 4, msgLen, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.None;
                        IsAdminData = true;
                        bValid = true;
                    }
                    else if (msgSubStr.IndexOf("GALVEFEN ACK", 4, msgLen, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.Ack;
                        IsAdminData = true;
                        bValid = true;
                    }
                    else if (msgSubStr.IndexOf("GALVEFEN NAK", 4, msgLen, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.Nak;
                        IsAdminData = true;
                        bValid = true;
                    }
                    else if (msgSubStr.IndexOf("WEM", 4, msgLen, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.WEM;
                        IsAdminData = true;
                        bValid = true;
                    }
                    else
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.KeepAlive;
                        IsAdminData = true;
                        bValid = true;
                    }
                }
                else  // data is valid data record
                {
                    // Any body that does not start with a space is taken as data with no further
                    // content checks.
                    bValid = true;
                    // there is to way to really tell whether the string is data or admin
                    CommRecordType = ClockUCSDataRecord.RecordType.Data;
                    IsAdminData = false;
                }
                IsValidData = bValid;
                return bValid;
            }
            catch (Exception)
            {
                IsValidData = false;
                return false;
            }
        }

        /// <summary>
        /// Builds the four-byte header that Extract expects: slash, app ID, terminal address, GS.
        /// The int properties are cut down to single bytes.
        /// </summary>
        private byte[] CreateDataHeader()
        {
            byte[] headerBytes = new byte[4];
            headerBytes[0] = ClockUCSDataRecord.nSLASH;
            headerBytes[1] = (byte)TerminalAppID;
            headerBytes[2] = (byte)TerminalAddress;
            headerBytes[3] = ClockUCSDataRecord.nGS;
            return headerBytes;
        }

        /// <summary>
        /// Rebuilds m_recordData from the encode flags and the data string and returns its length.
        /// It throws while the terminal address or app ID is still undefined, and Write turns that
        /// into -1.
        /// </summary>
        public override int Encode()
        {
            if (TerminalAddress == AEClock.UNDEFINED_TERMINAL_ADDR)
            {
                throw new Exception("Error encoding clock comm data. Clock terminal address not set");
            }
            if (TerminalAppID == AEClock.UNDEFINED_TERMINAL_APPID)
            {
                throw new Exception("Error encoding clock comm data. Clock application address not set");
            }

            int dataLen;
            byte[] headerBytes, dataBytes;
            bool bgenRS = true;

            headerBytes = CreateDataHeader();

            // construct the datastring
            if ((m_encodeFlags & AckOnly) == AckOnly)
            {
                // Flags are tested in a fixed order: AckOnly, TWAOnly, NakOnly, EOTOnly. When
                // several are set, only the first listed decides the payload, and the data string
                // is used only when none of them is set.
                dataBytes = AckData;
            }
            else if ((m_encodeFlags & TWAOnly) == TWAOnly)
            {
                dataBytes = TWAAckData;
            }
            else if ((m_encodeFlags & NakOnly) == NakOnly)
            {
                dataBytes = NakData;
            }
            else if ((m_encodeFlags & EOTOnly) == EOTOnly)
            {
                dataBytes = new byte[] { ClockUCSDataRecord.nEOT };
            }
            else if (m_dataStr == null || m_dataStr.Length == 0)
            {
                // With no flag and no data string, the frame is just the header plus the generated
                // RS, and EOT if requested.
                dataBytes = new byte[0];
            }
            else
            {
                ASCIIEncoding enc = new ASCIIEncoding();
                dataBytes = enc.GetBytes(m_dataStr);
                // A data string that already ends in RS gets no second RS. Reading the last byte
                // is safe because empty strings were handled above.
                if (dataBytes[dataBytes.Length - 1] == ClockUCSDataRecord.nRS)
                {
                    bgenRS = false;
                }
            }
            // The length is header plus payload plus one byte each for the generated RS and the
            // optional EOT. Data "ABC" with AppendEOT gives 4 + 3 + 1 + 1 = 9 bytes; data "AB"
            // already followed by RS, without AppendEOT, gives 4 + 3 = 7.
            dataLen = headerBytes.Length;
            if ((m_encodeFlags & AppendEOT) == AppendEOT)
            {
                dataLen++;  // add the crc/eof character
            }
            if (bgenRS)
            {
                dataLen++;  // add extra byte for the generated RS
            }
            // Example: an ACK with flag 64 set is 4 header + 12 " GALVEFEN ACK" + 1 RS + 1 EOT = 18
            // bytes.
            dataLen += dataBytes.Length;
            m_recordData = new Byte[dataLen];
            headerBytes.CopyTo(m_recordData, 0);
            dataBytes.CopyTo(m_recordData, headerBytes.Length);
            int ind = headerBytes.Length + dataBytes.Length;
            if (bgenRS)
            {
                m_recordData[ind] = ClockUCSDataRecord.nRS;
            }
            if ((m_encodeFlags & AppendEOT) == AppendEOT)
            {
                // EOT goes right after the generated RS, or directly after the payload when no RS
                // was added, so it is always the last byte.
                m_recordData[bgenRS ? ind + 1 : ind] = ClockUCSDataRecord.nEOT;
            }
            // IsModified is cleared because the stored bytes now match the fields.
            IsModified = false;
            return dataLen;
        }

        // Returns number of bytes read got written to the interface,
        // or -1 if there was a failure.
        public override int Read(IAEClockCommChan iComm, WaitHandle hCancel, bool bWait)
        {
            if (iComm == null)
            {
                return -1;
            }
            if (!iComm.IsConnected)
            {
                return -1;
            }

            int nxtInd, endInd;
            int recLen = -1; // the length of the data record, -1 if still searching
            // Bytes already in the buffer are used first, and the channel is only read before the
            // loop when the buffer is empty.
            int infLen = iComm.BufferCount;
            int totalAttempts = 0;

            bool bRecExtracted = false;
            bool bTimedOut = false;
            DateTime tstart;
            TimeSpan tspan;
            // The default wait is 5000 ms. It is replaced by the channel's ReadTimeOut only when
            // waiting and that timeout is positive.
            TimeSpan tout = new TimeSpan(0,0,0,0,5000);
            int strtInd = 0; // index of the record start in the buffer

            if (bWait && iComm.ReadTimeOut > 0)
            {
                tout = new TimeSpan(0, 0, 0, 0, iComm.ReadTimeOut);
            }
            tstart = DateTime.Now;

            // keep reading till we get a complete record, until we exceed
            // the timeout limit, or until we are interrupted
            if (infLen <= 0)
            {
                iComm.ReadData(hCancel, bWait);
            }
            while (!bRecExtracted && !bTimedOut)
            {
                // A frame starts at a slash and ends just before the next slash, so recLen =
                // endInd - nxtInd excludes the second slash. Example: slashes at buffer indexes 2
                // and 12 give strtInd 2 and recLen 10.
                nxtInd = iComm.Find(ClockUCSDataRecord.nSLASH, 0);
                if (nxtInd >= 0)
                {
                    endInd = iComm.Find(ClockUCSDataRecord.nSLASH, nxtInd + 1); // find next frame start character
                    if (endInd <= 0)
                    {
                        infLen = iComm.BufferCount;
                        // With no following slash, the frame is accepted only when the last
                        // buffered byte is RS, taking everything from the slash to the buffer end;
                        // otherwise more data is awaited.
                        if (iComm.Peek(infLen - 1) == ClockUCSDataRecord.nRS)
                        {
                            recLen = infLen - nxtInd;
                            strtInd = nxtInd;
                            // Both flags are set to leave the loop; bRecExtracted alone decides
                            // success afterwards.
                            bTimedOut = bRecExtracted = true;
                        }
                    }
                    else
                    {
                        recLen = endInd - nxtInd;
                        strtInd = nxtInd;
                        bRecExtracted = bTimedOut = true;
                    }
                }
                if (!bRecExtracted)
                {
                    // Without waiting, the buffer is scanned at most twice with one read in
                    // between. When waiting, reads repeat until the elapsed time passes the
                    // timeout.
                    if (!bWait)
                    {
                        // just scanning for a bad CRC or an empty record
                        if (++totalAttempts > 1)
                        {
                            bTimedOut = true;
                            continue;
                        }
                    }
                    else
                    {
                        tspan = DateTime.Now - tstart;
                        if (TimeSpan.Compare(tspan, tout) > 0)
                        {
                            bTimedOut = true;
                            continue;
                        }
                    }
                    iComm.ReadData(hCancel, bWait);
                }
            }
            if (bRecExtracted)
            {
                // SkipBytes is given the frame's buffer offset before ReadData takes recLen bytes.
                // Extract then sees only those bytes, and a frame it rejects still makes Read
                // return -1.
                if (!SkipBytes(iComm, strtInd))
                {
                    return -1;
                }
                byte[] destArray = new byte[recLen];
                if (iComm.ReadData(ref destArray, recLen, false) < 0)
                {
                    return -1;
                }
                IsModified = false;
                if (Extract(destArray))
                {
                    return destArray.Length;
                }
            }
            return -1;
        }

        // Returns number of bytes read got written to the interface,
        // or -1 if there was a failure.
        public override int Write(IAEClockCommChan iComm, WaitHandle hCancel)
        {
            if (iComm == null)
            {
                return -1;
            }
            if (!iComm.IsConnected)
            {
                return -1;
            }
            try
            {
                // Encode runs on every write, so field changes since the last encode are picked
                // up. An encode exception becomes -1; otherwise the channel's WriteData result is
                // returned.
                int dataLen = Encode();
                if (dataLen > 0)
                {
                    return iComm.WriteData(RecordData, hCancel);
                }
                return dataLen;
            }
            catch (Exception)
            {
                return -1;
            }
        }
    }

    /// <summary>
    /// In the serial transport form, the slash header and data are wrapped in SOH, controller
    /// address, terminal address and STX, then closed with ETX, a two-character LRC and EOT. Short
    /// control frames carry Ack, Nak, Select or Poll instead.
    /// </summary>
    [Serializable()]
    public class ClockUCSSerialDataRecord : ClockUCSDataRecord
    {
        private static byte[] AckData = { 0x06 };
        private static byte[] NakData = { 0x15 };
        private static byte[] SelData = { 0x53 };
        private static byte[] PolData = { 0x50 };

        public ClockUCSSerialDataRecord() : base()
        {
        }

        public ClockUCSSerialDataRecord(int appID, int termAddr, int ctrlAddr, int encodeFlag = 0)
            : base(appID, termAddr, ctrlAddr, encodeFlag)
        {
        }

        /// <summary>
        /// This is the same inner header as the Ethernet record; in serial data frames it sits
        /// right after the STX header.
        /// </summary>
        private byte[] CreateDataHeader()
        {
            byte[] headerBytes = new byte[4];
            headerBytes[0] = ClockUCSDataRecord.nSLASH;
            headerBytes[1] = (byte)TerminalAppID;
            headerBytes[2] = (byte)TerminalAddress;
            headerBytes[3] = ClockUCSDataRecord.nGS;
            return headerBytes;
        }
        /// <summary>
        /// The Select frame is five bytes: ENQ, controller address, terminal address, SEL, EOT. The
        /// poll frame below differs only in its fourth byte.
        /// </summary>
        private byte[] CreateSELHeader()
        {
            byte[] headerBytes = new byte[5];
            headerBytes[0] = ClockUCSDataRecord.nENQ;
            headerBytes[1] = (byte)TerminalCtrlAddress;
            headerBytes[2] = (byte)TerminalAddress;
            headerBytes[3] = ClockUCSDataRecord.nSEL;
            headerBytes[4] = ClockUCSDataRecord.nEOT;
            return headerBytes;
        }

        private byte[] CreatePolHeader()
        {
            byte[] headerBytes = new byte[5];
            headerBytes[0] = ClockUCSDataRecord.nENQ;
            headerBytes[1] = (byte)TerminalCtrlAddress;
            headerBytes[2] = (byte)TerminalAddress;
            headerBytes[3] = ClockUCSDataRecord.nPOLL;
            headerBytes[4] = ClockUCSDataRecord.nEOT;
            return headerBytes;
        }

        private byte[] CreateSTXHeader()
        {
            byte[] headerBytes = new byte[4];
            // soh ctrl-addr addr stx /data1 data2(app-id) addr GS data ETX crc1 crc2, ack sum = '0'
            headerBytes[0] = ClockUCSDataRecord.nSOH;
            headerBytes[1] = (byte)TerminalCtrlAddress;
            headerBytes[2] = (byte)TerminalAddress;
            headerBytes[3] = ClockUCSDataRecord.nSTX;
            return headerBytes;
        }

        /// <summary>
        /// A five-byte reply frame used for both answers: bAck chooses whether the fourth byte is
        /// ACK or NAK.
        /// </summary>
        private byte[] CreateAckNakHeader(bool bAck = true)
        {
            byte[] headerBytes = new byte[5];
            // soh ctrl-addr addr ack/nak eot
            headerBytes[0] = ClockUCSDataRecord.nSOH;
            headerBytes[1] = (byte)TerminalCtrlAddress;
            headerBytes[2] = (byte)TerminalAddress;
            if (bAck)
            {
                headerBytes[3] = ClockUCSDataRecord.nACK;
            }
            else
            {
                headerBytes[3] = ClockUCSDataRecord.nNAK;
            }
            headerBytes[4] = ClockUCSDataRecord.nEOT;
            return headerBytes;
        }
        
        // Calculates CKSM (LRC) for message (All Bytes in sqeunce starting with STX up to and including ETX symbol; discard all parity bits)
        protected void Calc_LRC(ref byte[] data, int nCnt, out byte lc1, out byte lc2)
        {
            // XORs bytes 0 to cnt-1, so SOH and both address bytes are folded in along with the
            // body. It then turns the result into two characters by placing each nibble in the low
            // four bits of 0x30. Example: an XOR of 0x5A gives lc1 0x35 and lc2 0x3A.
            byte ResultByte = 0;

            lc1 = 0;
            lc2 = 0;
            if (data == null)
            {
                return;
            }

            // nCnt is one more than the last byte, meaning it does not have its own crc byte. 
            // Otherwise nCnt is the total number of bytes
            int cnt;
            // cnt is nCnt only when nCnt lies strictly between 0 and the array length; zero,
            // negative or too-large counts fall back to the whole array. Encode and Extract both
            // pass the index just past ETX.
            if (nCnt > 0 && nCnt < data.Length)
            {
                cnt = nCnt;
            }
            else
            {
                cnt = data.Length;
            }
            for (int i = 0; i < cnt; i++)
            {
                ResultByte ^= data[i];
            }
            lc1 = (byte)((ResultByte & 0xF0) / 16 | 0x30);
            lc2 = (byte)((ResultByte & 0x0F) | 0x30);
        }

        /// <summary>
        /// Builds the whole serial frame in dataBytes and copies it into m_recordData. Unlike the
        /// Ethernet version, a control frame replaces the header entirely instead of following it.
        /// </summary>
        public override int Encode()
        {
            int dataLen;
            byte[] dataBytes;

            dataBytes = new byte[0];
            dataLen = 0;

            // Both checks apply to every frame kind, including Ack, Nak, Select and Poll frames
            // that never carry the app ID.
            if (TerminalAddress == AEClock.UNDEFINED_TERMINAL_ADDR)
            {
                throw new Exception("Error encoding clock comm data. Clock terminal address not set");
            }
            if (TerminalAppID == AEClock.UNDEFINED_TERMINAL_APPID)
            {
                throw new Exception("Error encoding clock comm data. Clock application address not set");
            }

            // construct the datastring
            if ((m_encodeFlags & AckOnly) == AckOnly)
            {
                // Priority order is AckOnly, NakOnly, SelOnly, PolOnly, EOTOnly, then the data
                // string. With none of these set and an empty data string, the record becomes zero
                // bytes and Encode returns 0.
                dataBytes = CreateAckNakHeader(true);
            }
            else if ((m_encodeFlags & NakOnly) == NakOnly)
            {
                dataBytes = CreateAckNakHeader(false);
            }
            else if ((m_encodeFlags & SelOnly) == SelOnly)
            {
                dataBytes = CreateSELHeader();
            }
            else if ((m_encodeFlags & PolOnly) == PolOnly)
            {
                dataBytes = CreatePolHeader();
            }
            else if ((m_encodeFlags & EOTOnly) == EOTOnly)
            {
                dataBytes = new byte[] { ClockUCSDataRecord.nEOT };
            }
            else if (!String.IsNullOrEmpty(m_dataStr))
            {
                byte[] stxHdr = CreateSTXHeader();

                dataLen = stxHdr.Length;

                byte crc1, crc2;
                // length is: soh ctrl-addr addr stx /data1 data2(app-id) addr GS data ETX crc1 crc2
                bool bgenRS = true;
                ASCIIEncoding enc = new ASCIIEncoding();
                byte[] stringBytes = enc.GetBytes(m_dataStr);
                byte[] dataHdr = CreateDataHeader();
                // Example for data "AB": 4 STX-header bytes + 4 data-header bytes + 2 data bytes +
                // 1 generated RS + 4 trailer bytes (ETX, two LRC characters, EOT) = 15 bytes.
                dataLen += dataHdr.Length + stringBytes.Length;

                // A string that already ends in RS gets no extra RS, and the length is not
                // increased for one.
                if (stringBytes[stringBytes.Length - 1] == ClockUCSDataRecord.nRS)
                {
                    bgenRS = false;
                }
                else
                {
                    dataLen++;  // add extra byte for generated RS
                }
                dataLen += 4;   // ETX, cr1, cr2, EOT

                dataBytes = new byte[dataLen];
                int ind = 0;
                stxHdr.CopyTo(dataBytes, ind);
                ind += stxHdr.Length;

                dataHdr.CopyTo(dataBytes, ind);
                ind += dataHdr.Length;

                stringBytes.CopyTo(dataBytes, ind);
                ind += stringBytes.Length;
                if (bgenRS) // the data record does not end in RS
                {
                    dataBytes[ind++] = ClockUCSDataRecord.nRS;
                }
                dataBytes[ind++] = ClockUCSDataRecord.nETX;
                // compute CRC from the start up to and including ETX
                Calc_LRC(ref dataBytes, ind, out crc1, out crc2);
                // The two LRC characters follow ETX, and the closing EOT is the byte Read looks
                // for as the frame end.
                dataBytes[ind++] = crc1;
                dataBytes[ind++] = crc2;
                dataBytes[ind++] = ClockUCSDataRecord.nEOT;
            }
            // dataLen is taken from the array so that control frames, which never set it above,
            // report their true length.
            dataLen = dataBytes.Length;
            m_recordData = new Byte[dataLen];
            dataBytes.CopyTo(m_recordData, 0);
            IsModified = false;
            return dataLen;
        }

        public override bool Extract(byte[] recData)
        {
            try
            {
                int strtInd;
                bool rtn = false;

                IsAdminData = false;
                CommRecordType = RecordType.Unknown;

                if (recData == null)
                {
                    return false;
                }

                // A frame whose first byte is EOT is accepted as an EOT record before the length
                // check, so a one-byte record is valid. An empty array throws here and the catch
                // marks it invalid.
                if (recData[0] == ClockUCSDataRecord.nEOT)
                {
                    CommRecordType = ClockUCSDataRecord.RecordType.EOT;
                    IsAdminData = true;
                    IsValidData = true;
                    m_recordData = (byte[])recData.Clone();
                    return true;
                }
                // Every other frame needs at least SOH, two address bytes and one more byte.
                if (recData.Length < 4)
                {
                    return false;
                }
                m_recordData = (byte[])recData.Clone();

                // record ends with 0x04 (EOT) and starts with 0x01 (SOH) 
                if (recData[0] != ClockUCSDataRecord.nSOH)
                {
                    return false;
                }
                // An EOT must appear somewhere from index 1 on, but its position is not used
                // afterwards.
                int endInd = Array.FindIndex<byte>(recData, 1, n => n == ClockUCSDataRecord.nEOT);
                if (endInd < 0)
                {
                    return false;
                }
                // The controller address at index 1 and the terminal address at index 2 must each
                // lie between RA_BASE_FIRST and 64.
                strtInd = 1;
                // SOH followed by controller address(32 bytes) then address of the terminal (32 bytes); 4 bytes min
                if (recData[strtInd] < (int)ClockMsgFields.RA_BASE_FIRST || recData[strtInd] > 64)
                {
                    return false;
                }
                TerminalCtrlAddress = recData[strtInd];
                strtInd = 2;
                if (recData[strtInd] < (int)ClockMsgFields.RA_BASE_FIRST || recData[strtInd] > 64)
                {
                    return false;
                }
                TerminalAddress = recData[strtInd];
                // Searches restart at index 1, so the ACK, NAK and STX scans below look at every
                // byte after SOH, payload included. Whichever of ACK or NAK is found first makes
                // the frame an admin reply and skips the data checks.
                strtInd = 1;

                // check for ack or nack
                int tstInd = Array.FindIndex<byte>(recData, strtInd, n => n == ClockUCSDataRecord.nACK);
                if (tstInd > 0)
                {
                    CommRecordType = ClockUCSDataRecord.RecordType.Ack;
                    IsAdminData = true;
                    rtn = true;
                }
                else
                {
                    tstInd = Array.FindIndex<byte>(recData, strtInd, n => n == ClockUCSDataRecord.nNAK);
                    if (tstInd > 0)
                    {
                        CommRecordType = ClockUCSDataRecord.RecordType.Nak;
                        IsAdminData = true;
                        rtn = true;
                    }
                }
                if (!rtn)
                {
                    byte crc1, crc2;
                    // Only a frame with an STX and a matching LRC becomes Data; anything else ends
                    // with rtn false.
                    tstInd = Array.FindIndex<byte>(recData, strtInd, n => n == ClockUCSDataRecord.nSTX);
                    if (tstInd > 0)
                    {
                        // look for the nSlash followed by the noe nGS, extract the app id
                        tstInd = Array.FindIndex<byte>(recData, strtInd, n => n == ClockUCSDataRecord.nSLASH);
                        // The app ID is taken from the byte after the first slash only when that
                        // byte is 'A' to 'H'; otherwise TerminalAppID keeps its previous value.
                        if (tstInd > 1)
                        {
                            if (recData[tstInd + 1] >= 'A' && recData[tstInd + 1] <= 'H')
                            {
                                // some return dphone data without an app id -> hence no check for ValidData vs admindata
                                TerminalAppID = recData[tstInd + 1];
                            }
                        }

                        // check CRC, from the start '1' a1 a2 stx ... data ETX crc1 crc2
                        tstInd = Array.FindIndex<byte>(recData, strtInd, n => n == ClockUCSDataRecord.nETX);
                        if (tstInd > 0)
                        {
                            // The LRC covers index 0 through ETX and is compared with the two
                            // bytes after ETX. If ETX is the last or second-to-last byte, the
                            // comparison indexes past the end and the catch returns false.
                            Calc_LRC(ref recData, tstInd + 1, out crc1, out crc2);
                            if (recData[tstInd + 1] == crc1 && recData[tstInd + 2] == crc2)
                            {
                                rtn = true;
                                CommRecordType = ClockUCSDataRecord.RecordType.Data;
                                IsAdminData = false;
                            }
                        }
                    }
                }
                IsValidData = rtn;
                return rtn;
            }
            catch (Exception)
            {
                IsValidData = false;
                return false;
            }
        }

        public override byte[] DataBytes
        {
            get
            {
                if (m_recordData == null || m_recordData.Length == 0)
                {
                    return null;
                }
                int nStrtInd = -1,nEndInd;
                // Returns the bytes strictly between the first STX and the next ETX: slash header,
                // body and any RS. Control frames without an STX, or an ETX right after the STX,
                // give null.
                nStrtInd = Array.FindIndex<byte>(m_recordData, x => x == ClockUCSDataRecord.nSTX);
                if (nStrtInd < 0)
                {
                    return null;
                }
                nStrtInd++;
                nEndInd = Array.FindIndex<byte>(m_recordData, nStrtInd, x => x == ClockUCSDataRecord.nETX);
                if (nEndInd < 0)
                {
                    return null;
                }
                int nLen = nEndInd - nStrtInd;
                if (nLen <= 0)
                {
                    return null;
                }
                byte[] destArray = new byte[nLen];
                Array.Copy(m_recordData, nStrtInd, destArray, 0, nLen);
                return destArray;
            }
        }

        public override byte[] NoHeaderDataBytes
        {
            get
            {
                if (m_recordData == null || m_recordData.Length == 0)
                {
                    return null;
                }
                // record starts with either nSTX followed by 64 AlphaNumerics '/ '1(appid) + nGS
                int nStrtInd = -1, nEndInd;
                // Returns only the body between the first GS and the next RS, dropping header and
                // trailer; a frame built from "AB" gives the two bytes "AB". No GS, no RS after
                // it, or an empty body gives null.
                nStrtInd = Array.FindIndex<byte>(m_recordData, x => x == ClockUCSDataRecord.nGS);
                if (nStrtInd < 0)
                {
                    return null;
                }
                nStrtInd++;
                nEndInd = Array.FindIndex<byte>(m_recordData, nStrtInd, x => x == ClockUCSDataRecord.nRS);
                if (nEndInd < 0)
                {
                    return null;
                }
                int nLen = nEndInd - nStrtInd;
                if (nLen <= 0)
                {
                    return null;
                }
                byte[] destArray = new byte[nLen];
                Array.Copy(m_recordData, nStrtInd, destArray, 0, nLen);
                return destArray;
            }
        }

        // Returns number of bytes read got written to the interface,
        // or -1 if there was a failure.
        public override int Read(IAEClockCommChan iComm, WaitHandle hCancel, bool bWait)
        {
            if (iComm == null)
            {
                return -1;
            }
            if (!iComm.IsConnected)
            {
                return -1;
            }

            int nxtInd, endInd;
            int recLen = -1; // the length of the data record, -1 if still searching
            int infLen = iComm.BufferCount;
            int totalAttempts = 0;

            bool bRecExtracted = false;
            bool bTimedOut = false;
            DateTime tstart;
            TimeSpan tspan;
            TimeSpan tout = new TimeSpan(0, 0, 0, 0, 5000);

            bRecExtracted = bTimedOut = false;
            int strtInd = 0; // index of the record start in the buffer
            if (bWait && iComm.ReadTimeOut > 0)
            {
                tout = new TimeSpan(0, 0, 0, 0, iComm.ReadTimeOut);
            }
            tstart = DateTime.Now;

            // keep reading till we get a complete record, until we exceed
            // the timeout limit, or until we are interrupted
            if (infLen <= 0)
            {
                iComm.ReadData(hCancel, bWait);
            }
            while (!(bRecExtracted || bTimedOut))
            {
                // A frame runs from SOH through the next EOT inclusive, so recLen = endInd -
                // nxtInd + 1. Example: SOH at 3 and EOT at 17 give strtInd 3 and recLen 15.
                nxtInd = iComm.Find(ClockUCSDataRecord.nSOH, 0);
                if (nxtInd >= 0)
                {
                    endInd = iComm.Find(ClockUCSDataRecord.nEOT, nxtInd+1); // find frame end character
                    if (endInd > 0)
                    {
                        recLen = endInd - nxtInd + 1;
                        strtInd = nxtInd;
                        bTimedOut = bRecExtracted = true;
                    }
                }
                // A lone EOT at the very front of the buffer is taken as a one-byte record.
                // Because it is checked second, it overrides an SOH frame found further on.
                nxtInd = iComm.Find(ClockUCSDataRecord.nEOT, 0);
                if (nxtInd == 0)
                {
                    recLen = 1;
                    strtInd = 0;
                    bTimedOut = bRecExtracted = true;
                }
                if (!bRecExtracted)
                {
                    // This is the same retry rule as the Ethernet reader: one rescan after a read
                    // when not waiting, otherwise rescans until the timeout passes.
                    if (!bWait)
                    {
                        // just scanning for a bad CRC or an empty record
                        if (++totalAttempts > 1)
                        {
                            bTimedOut = true;
                            continue;
                        }
                    }
                    else
                    {
                        tspan = DateTime.Now - tstart;
                        if (TimeSpan.Compare(tspan, tout) > 0)
                        {
                            bTimedOut = true;
                            continue;
                        }
                    }
                    iComm.ReadData(hCancel, bWait);
                }
            }
            if (bRecExtracted)
            {
                // The hand-off matches the Ethernet reader: SkipBytes gets the frame offset,
                // recLen bytes are copied, and Extract must accept them for a positive result.
                if (!SkipBytes(iComm, strtInd))
                {
                    return -1;
                }
                byte[] destArray = new byte[recLen];
                if (iComm.ReadData(ref destArray, recLen, false) < 0)
                {
                    return -1;
                }
                IsModified = false;
                if (Extract(destArray))
                {
                    return destArray.Length;
                }
            }
            return -1;
        }

        // Returns number of bytes read got written to the interface,
        // or -1 if there was a failure.
        public override int Write(IAEClockCommChan iComm, WaitHandle hCancel)
        {
            if (iComm == null)
            {
                return -1;
            }
            if (!iComm.IsConnected)
            {
                return -1;
            }
            try
            {
                // An encode that yields zero bytes, such as no flag with no data string, is
                // returned as 0 without anything being written.
                int dataLen = Encode();
                if (dataLen > 0)
                    return iComm.WriteData(RecordData, hCancel);
                else
                    return dataLen;
            }
            catch (Exception)
            {
                return -1;
            }
        }
    }
}
