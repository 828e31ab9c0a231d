/*
 * Defines the shared state and helpers for clock link records: terminal addressing, the raw
 * received buffer, the encode flags and the record's classification. Derived classes supply
 * parsing (Extract), building (Encode), the channel Read and Write, and the DataBytes views.
 * Nothing here assigns m_recordData except Clear, so derived code must fill it before
 * GetRecordData, NumDataRecords, Length or the 'F' format code can see any data. GetRecordData
 * splits that buffer into fields, skipping everything up to the first GS byte and then ending each
 * field at an RS byte. The nested formatter renders a record as ASCII text, optionally with the
 * separators blanked out.
 */
using System;
using System.Linq;
using System.Text;
using GALVEFEN.AEComm;
using System.Globalization;

namespace GALVEFEN.AEClocks
{
    [Serializable]
    public abstract class ClockUCSDataRecord : IAEClockUCSDataRecord
    {
        
        /// <summary>
        /// Several names below are aliases that share a value, so RS == KeepAlive, NACK == Nak, and
        /// DATA == INCOMING_DATA == Data all compare equal.
        /// </summary>
        public enum RecordType
        {
            Unknown,
            KeepAlive,
            Ack,
            Nak,
            TwoWay,
            OneWay,
            WEM,
            None,
            Data,
            EOT,
            Error,
            RS = KeepAlive,         // the identifying record a clock sends unasked
            NACK = Nak,             // ends the clock's answer to a TWA
            DATA = Data,
            INCOMING_DATA = Data
        };

        /// <summary>The single-code records; each value is the encode flag that builds it.</summary>
        public enum MessageCodes
        {
            NOP = 0,
            ACK = AckOnly,
            SELECT = SelOnly,
            POLL = PolOnly,
            EOT = EOTOnly
        }

        public enum EncodeMasks
        {
            ENCODE_NO_EXTENDED = AckOnly,   // the bare code, nothing after it
            ENCODE_APPEND_EOT = AppendEOT
        }

        /// <summary>
        /// The values from SOH to US are the standard ASCII control codes that frame records on the
        /// link. nBROAD and nSPACE share the value 0x20.
        /// </summary>
        public static byte nSOH = 0x01;
        public static byte nSTX = 0x02;
        public static byte nETX = 0x03;
        public static byte nEOT = 0x04;
        public static byte nENQ = 0x05;
        public static byte nACK = 0x06;
        public static byte nNAK = 0x15;
        public static byte nGS  = 0x1D;
        public static byte nRS  = 0x1E;
        public static byte nUS  = 0x1F;
        public static byte nCONT = 0x43;
        public static byte nPOLL = 0x50;
        public static byte nSEL  = 0x53;
        public static byte nSLASH = 0x5C;
        public static byte nBROAD = 0x20;
        public static byte nSPACE = 0x20;

        //UCS Formatting byte control
        //AckOnly -- only send the ACK byte \x06
        //TWAOnly -- only send the TWA addressing \x02A11<TWA>AAXABBBCR
        //NakOnly -- only send the NAK character \x15
        //SelOnly -- Convience for selecting a terminal -- \x02A11<TWA>AAXAB \x04
        //PolOnly -- Convieince for polling a terminal -- \x02A41<TWA>AAXAB \x04
        //EOTOnly -- Convieniece for just an EOT
        public const int AckOnly = 0x01;
        /// <summary>
        /// Each flag is a distinct bit, so flags combine with OR and are tested with AND; for
        /// example, SelOnly | AppendEOT gives 0x48.
        /// </summary>
        public const int TWAOnly = 0x02;
        public const int NakOnly = 0x04;
        public const int SelOnly = 0x08;
        public const int PolOnly = 0x10;
        public const int EOTOnly = 0x20;
        public const int AppendEOT = 0x40;
        /// <summary>
        /// The formatter reads StripEOT: when it is set, the '-' format also blanks EOT bytes.
        /// </summary>
        public const int StripEOT = 0x80;

        //link layer
        protected int m_termAppID;
        protected int m_termAddr;
        protected int m_termCtrlAddr;
        protected bool m_bValidData;
        protected bool m_bAdminRecord;
        protected string m_dataStr;
        protected ClockUCSDataRecord.RecordType m_recordType;

        protected byte[] m_recordData;
        protected int m_encodeFlags;
        protected bool m_bIsModified;

        public abstract bool Extract(byte[] recData);
        public abstract int Encode();
       

        public abstract byte[] DataBytes { get; }
        public abstract byte[] NoHeaderDataBytes {get;} 


        
        /// <summary>
        /// Lets string.Format and ToString render a record through format codes. "F" gives
        /// RecordData, "D" gives DataBytes, and "d" gives NoHeaderDataBytes; a leading '-' blanks
        /// separator bytes.
        /// </summary>
        public class ClockUCSDataRecordFormatter : IFormatProvider, ICustomFormatter
        {
            public object GetFormat(Type formatType)
            {
                if (formatType == typeof(ICustomFormatter))
                    return this;

                return null;
            }


            public string Format(string fmt, object arg, IFormatProvider formatProvider)
            {
                bool bMinus = false;
                bool bEOT = false;
                string result;

                // Arguments that are not records fall through to ordinary formatting, and a
                // FormatException raised there is rewrapped with the offending format string in
                // its message.
                if (!(arg is ClockUCSDataRecord))
                {
                    try
                    {
                        result = HandleOtherFormats(fmt, arg);
                    }
                    catch (FormatException e)
                    {
                        throw new FormatException(string.Format("The format of '{0}' is invalid.", fmt), e);
                    }
                }

                else
                {
                    ClockUCSDataRecord r = (ClockUCSDataRecord)arg;
                    if (string.IsNullOrEmpty(fmt))
                    {
                        return r.ToString();
                    }
                    int pos = 0;
                    if(fmt[0] == '-')
                    {
                        bMinus = true;
                        pos++;
                        // A format of just "-" has no code letter after it, so the record's plain
                        // ToString is returned instead.
                        if(fmt.Length < 2)
                        {
                            return r.ToString();
                        }
                    }
                    bEOT = (r.EncodeFlags & StripEOT) != 0;


                    byte[] data = null;

                    // Only the single character after the optional '-' is examined; any later
                    // characters are ignored, and an unknown letter yields the "Invalid data
                    // format string" text.
                    if (fmt[pos] == 'F')
                    {
                        data = r.RecordData;
                    }
                    else if(fmt[pos] == 'D')
                    {
                        data = r.DataBytes;
                    }
                    else if(fmt[pos] == 'd')
                    {
                        data = r.NoHeaderDataBytes;
                    }

                    if (data != null)
                    {
                        if (bMinus)
                        {
                            // The array is cloned before blanking so the record's own buffer is
                            // never altered. For example, with "-D" the bytes GS 'A' RS 'B' ETX
                            // render as " A B ".
                            data = (byte[])data.Clone();
                            for (int i = 0; i < data.Length; i++)
                            {
                                if ((data[i] == nGS) || (data[i] == nRS) || (data[i] == nUS) || (data[i] == nETX)) data[i] = nSPACE;
                                if(bEOT && (data[i] == nEOT)) data[i] = nSPACE;
                            }
                        }
                    }

                    if (data != null) return Encoding.ASCII.GetString(data);
                    return "Invalid data format string";
                }
                return result;
            }


            /// <summary>
            /// A null argument formats as an empty string; IFormattable values use the current
            /// culture.
            /// </summary>
            private string HandleOtherFormats(string format, object arg)
            {
                if (arg is IFormattable)
                    return ((IFormattable)arg).ToString(format, CultureInfo.CurrentCulture);
                else if (arg != null)
                    return arg.ToString();
                else
                    return String.Empty;
            }
        }

        //Constructors
        //Default constructor
        public ClockUCSDataRecord()
        {
            // The defaults come from AEClock; unlike the overload below, this constructor also
            // clears the modified flag.
            m_termAppID = AEClock.DEFAULT_TERMINAL_APPID;
            m_termAddr = AEClock.DEFAULT_TERMINAL_ADDR;
            m_termCtrlAddr = AEClock.DEFAULT_TERMINAL_CTRL_ADDR;
            m_bValidData = false;
            m_recordType = ClockUCSDataRecord.RecordType.Unknown;
            m_bAdminRecord = false;
            m_encodeFlags = 0;
            m_bIsModified = false;
        }
        
        /// Overloaded constructors -- host being configured. Terminal selected for communications
        public ClockUCSDataRecord(int termAppID, int termAddr, int ctrlAddr, int encodeFlag = 0)
        {
            m_termAppID = termAppID;
            m_termAddr = termAddr;
            m_termCtrlAddr = ctrlAddr;
            m_bValidData = false;
            m_recordType = ClockUCSDataRecord.RecordType.Unknown;
            m_bAdminRecord = false;
            // A caller can pass MessageCodes or EncodeMasks values here as ints to preset how
            // Encode builds the record.
            m_encodeFlags = encodeFlag;
        }

        public int TerminalAppID
        {
            get { return m_termAppID; }
            set { m_termAppID = value;}
        }

         public int TerminalAddress
        {
            get  { return m_termAddr; }
            set { m_termAddr = value;}
        }

        public int TerminalCtrlAddress
        {
            get { return m_termCtrlAddr;} 
            set { m_termCtrlAddr = value;}
        }

        /// <summary>
        /// The string is only stored and marked modified; building the bytes from it is left to
        /// Encode in the derived class.
        /// </summary>
        public void SetData(string s)
        {
            m_dataStr = s;
            IsModified = true;
        }

        protected bool IsModified
        {
            get { return m_bIsModified; }
            set { m_bIsModified = value; }
        }
    
        public int Length
        {
            get
            {
                // Length reflects the raw received buffer, not DataBytes, and is 0 before data
                // arrives or after Clear.
                if(m_recordData == null) return 0;
                return m_recordData.Length;
          
            }
        }

        /// <summary>
        /// Returns an empty string when DataBytes is null, and null if reading DataBytes throws.
        /// </summary>
        public override string ToString()
        {
            try
            {
                byte[] dataBuff = DataBytes;
                if (dataBuff == null) return "";
                return Encoding.ASCII.GetString(dataBuff);
            }
            catch (Exception  )
            {
               return null;
            }
        }

        public abstract int Read(IAEClockCommChan iComm, System.Threading.WaitHandle hCancel, bool bWait);
        public abstract int Write(IAEClockCommChan iComm, System.Threading.WaitHandle hCancel);

        // Reads and drops the bytes in front of a record's start; false when the read fails.
        protected static bool SkipBytes(IAEClockCommChan iComm, int count)
        {
            // A count of zero returns true without reading anything. Otherwise, any non-negative
            // result from ReadData counts as success, and the bytes read are discarded.
            byte[] skipArray = new byte[count];
            return count <= 0 || iComm.ReadData(ref skipArray, count, false) >= 0;
        }

        
        //Pulls indivdual records from the total received data buffer
        //Use the nRS separator byte (0x1E) */
        //recnum is 1 based

        public virtual byte[] GetRecordData(int recnum)
        {
            // Walks the buffer once. fieldStart moves just past each RS byte until the RS that
            // ends field recnum is reached.
            int rsCount, fieldStart, fieldEnd,gsIndex;
            byte[] ret = null;

            if (RecordData == null) return null;
            try
            {
                rsCount = 0; fieldStart = -1; fieldEnd = -1; gsIndex = -1;
                //Find index of GS
                gsIndex = Array.FindIndex(m_recordData, x => x == nGS);
                
                //First byte after GS
                if (gsIndex == -1) return null;
                fieldStart = gsIndex + 1;
                
                //Find index of nRS
                for (int i = gsIndex+1; i < m_recordData.Length; i++)
                {       
                    if (m_recordData[i] == nRS)
                    {
                        rsCount++;
                        if (rsCount == recnum)
                        {
                            // Example with the bytes X GS 'a' 'b' RS 'c' RS: recnum 1 gives "ab"
                            // (indices 2 to 3), and recnum 2 reaches the second RS at index 6,
                            // giving "c" (index 5).
                            fieldEnd = i - 1;
                            break;
                        }
                        else
                        {
                            fieldStart = i + 1;
                        }
                    }
                }
                //We found the data we wanted
                if ((fieldStart <= fieldEnd) && (fieldEnd < m_recordData.Length))
                {
                    int len;
                    len = fieldEnd - fieldStart + 1;
                    ret = new byte[len];
                    Array.Copy(m_recordData, fieldStart, ret, 0, len);
                 }
                return ret;
            }
            catch (Exception  )
               { return null;}
        }

        /// <summary>
        /// Uses the same 1-based numbering and null cases as GetRecordData, decoding the field as
        /// ASCII.
        /// </summary>
        public virtual string GetRecordDataString(int recnum)
        {
            try
            {
                byte[] dataBuff = GetRecordData(recnum);
                if (dataBuff != null) return Encoding.ASCII.GetString(dataBuff);
                else return null;
            }
            catch (Exception  )
            { 
                return null;
            }
        }

        public byte[] RecordData
        {
            // Returns the internal array itself, so callers that change it change the record.
            get { return m_recordData; }
        }
        
        public int NumDataRecords
        {
            get
            {
                byte[] dataBuff = RecordData;
                if (dataBuff != null)
                {
                    int c = 0;
                    for (int i = 0; i < dataBuff.Length; i++)
                    {
                        // Every RS byte in the whole buffer is counted, including any before GS,
                        // so this matches the number of fields GetRecordData can return only when
                        // the header contains no RS.
                        if (dataBuff[i] == nRS) c++;
                    }
                    return c;
                }
                return 0;
            }
        }

        public bool IsValidData
        { get { return m_bValidData; } protected set { m_bValidData = value; } }

        public bool IsAdminData
        { get {return m_bAdminRecord;} protected set { m_bAdminRecord = value; } }

        public ClockUCSDataRecord.RecordType CommRecordType
        { get { return m_recordType; } protected set { m_recordType = value; } }

        /// <summary>
        /// Encode and the formatter read this value, and the formatter checks the StripEOT bit.
        /// </summary>
        public int EncodeFlags
        {
            get { return m_encodeFlags; }
            set { m_encodeFlags = value; }
        }

        //Clear data
        public virtual void Clear()
        {
            // Terminal addresses and the string passed to SetData are not reset; only the received
            // buffer, flags and classification are.
            EncodeFlags = 0;
            m_recordData = null;
            IsValidData = false;
            CommRecordType = ClockUCSDataRecord.RecordType.Unknown;
            IsAdminData = false;
            IsModified = false;
        }

    }

}
