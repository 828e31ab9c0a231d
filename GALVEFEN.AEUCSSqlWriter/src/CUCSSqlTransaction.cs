using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Diagnostics.CodeAnalysis;
using NodaTime;

using GALVEFEN.AEUCSSqlWriter.Properties;
using GALVEFEN.AEClocks;

namespace GALVEFEN.AEUCSSqlWriter
{
    public class CUCSSqlTransactionField
    {
        private bool m_bSystemDefined;
        private bool m_bAllowNull;
        private System.Type m_fieldType;
        private object m_fieldValue;
        [XmlIgnore]
        public UCSTransactionFieldDelegate SetFieldData;

        /// <summary>
        /// Start and length of -1 mean "not set", so by default ExtractFrom returns the whole
        /// record string. Values default to string, non-null and not an update key.
        /// </summary>
        public CUCSSqlTransactionField()
        {
            m_fieldType = typeof(string);
            m_ucsDataStart = -1;
            m_ucsMaxDataLength = -1;
            m_bAllowNull = false;
            m_bIsUpdateKey = false;
        }

        // Attributes:
        
        [XmlAttribute(AttributeName = "name")]
        public string Name
        {
            get { return m_fieldName; }
            set { m_fieldName = value; }
        }
        private string m_fieldName;

        [XmlAttribute(AttributeName = "description")]
        public string Description
        {
            get { return m_fielddescription; }
            set { m_fielddescription = value; }
        }
        private string m_fielddescription;

        [XmlAttribute(AttributeName = "format")]
        public string FormatString
        {
             get { return m_formatStr; }
             set { m_formatStr = value; }
        }
        private string m_formatStr;

        // Extraction fields

        private string m_dataRecordStr;
        private List<string> m_availFormats;
        
        [XmlAttribute(AttributeName = "recnum", DataType = "int")]
        public int UCSRecordNumber
        {
            get { return m_ucsRecNum; }
            set { m_ucsRecNum = value; }
        }
        private int m_ucsRecNum;
        
        [XmlAttribute(AttributeName = "startindex", DataType = "int")]
        public int UCSStartIndex
        {
            get { return m_ucsDataStart; }
            set { m_ucsDataStart = value; }
        }
        private int m_ucsDataStart;

        [XmlAttribute(AttributeName = "datalength", DataType = "int")]
        public int UCSDataLength
        {
            get { return m_ucsMaxDataLength; }
            set { m_ucsMaxDataLength = value; }
        }
        private int m_ucsMaxDataLength;

        [XmlAttribute(AttributeName = "column")]
        public string ColumnName
        {
            get { return m_sqlColName; }
            set { m_sqlColName = value; }
        }
        private string  m_sqlColName;

        [XmlAttribute(AttributeName = "allownull", DataType="boolean")]
        public bool AllowNull
        {
            get { return m_bAllowNull; }
            set { m_bAllowNull = value; }
        }
        
        [XmlAttribute(AttributeName = "updatekey", DataType="boolean")]
        public bool IsUpdateKey
        {
            get { return m_bIsUpdateKey; }
            set { m_bIsUpdateKey = value; }
        }
        protected bool m_bIsUpdateKey;

        [XmlAttribute(AttributeName = "units")]
        public string Units
        {
            get { return m_units; }
            set { m_units = value; }
        }
        private string m_units;

        [XmlAttribute(AttributeName = "uservalue")]
        public string UserValue
        {          
            get { return m_userValue; }
            set { m_userValue = value; }
        }
        private string m_userValue;
        
        [XmlIgnore]
        public bool IsSystemDefined
        {
            get { return m_bSystemDefined; }
        }
        
        [XmlIgnore]
        internal bool SystemDefined
        {
            get { return m_bSystemDefined; }
            set { m_bSystemDefined = value; }
        }

        [XmlIgnore]
        internal System.Type FieldType
        {
            get { return m_fieldType; }
            set { m_fieldType = value; }
        }

        [XmlIgnore]
        internal string FieldString
        {
            get { return m_dataRecordStr; }
            set { m_dataRecordStr = value; }
        }

        /// <summary>
        /// Conversion failures of any kind yield null instead of throwing, so a bad record string
        /// reaches the column map as null.
        /// </summary>
        [XmlIgnore]
        public object FieldValue
        {
            get
            {
                try
                {
                    // If not a database-related field and a user value has been specified
                    if ((IsSystemDefined == false) && (String.IsNullOrEmpty(m_userValue) == false))
                    {
                        return m_userValue;
                    }
                    
                    if (FieldType == typeof(string))
                    {
                        return m_dataRecordStr;
                    }
                    else if (FieldType == typeof(DateTime))
                    {
                        DateTime val = DateTime.Parse(m_dataRecordStr);
                        if (String.IsNullOrEmpty(FormatString))
                        {
                            return val;
                        }
                        // With a format string the value goes out as formatted text, not as a
                        // DateTime; an invalid format falls back to the default string form.
                        try
                        {
                            return val.ToString(FormatString);
                        }
                        catch (FormatException ex)
                        {
                            Console.WriteLine("Invalid datetime format specified");
                            Console.WriteLine(ex.Message);
                            return val.ToString();
                        }
                    }
                    else
                    {
                        // Other types go through Convert.ChangeType, which uses the current
                        // culture for numbers; a null string for a value type throws and ends in
                        // the outer catch.
                        return Convert.ChangeType(m_dataRecordStr, FieldType);
                    }
                }
                catch (Exception ex)
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Cuts this field out of one record string and caches it in FieldString. Start and length
        /// each mean "unset" when negative; unset start means 0 and unset length means "to the
        /// end". A start at or past the end of the string makes Substring throw, and the result is
        /// null.
        /// </summary>
        public string ExtractFrom(string inStr)
        {
            try
            {
                m_dataRecordStr = null;
                if (String.IsNullOrEmpty(inStr))
                {
                    return inStr;
                }

                // The length is clamped to what remains, so a short record gives a shorter field
                // rather than an error. Example: start 5, length 12 on a 14-character string gives
                // the 9 characters from 5 to 13.
                if ((m_ucsDataStart >= 0) && (m_ucsMaxDataLength > 0))
                {
                    int avail = inStr.Length - m_ucsDataStart;
                    int fieldLen = Math.Min( avail, m_ucsMaxDataLength);
                    m_dataRecordStr = inStr.Substring(m_ucsDataStart, fieldLen);
                    return m_dataRecordStr;
                }
                else if ((m_ucsDataStart < 0) && (m_ucsMaxDataLength < 0))
                {
                    m_dataRecordStr = inStr;
                    return m_dataRecordStr;
                }
                else if ((m_ucsDataStart >= 0) && (m_ucsMaxDataLength < 0))
                {
                    int fieldLen = inStr.Length - m_ucsDataStart;
                    m_dataRecordStr = inStr.Substring(m_ucsDataStart, fieldLen);
                    return m_dataRecordStr;
                }
                else if ((m_ucsDataStart < 0 )&& (m_ucsMaxDataLength > 0))
                {
                    int fieldLen = Math.Min(inStr.Length, m_ucsMaxDataLength);
                    m_dataRecordStr = inStr.Substring(0, fieldLen);
                    return m_dataRecordStr;
                }
                else
                {
                    m_dataRecordStr = null;
                    return m_dataRecordStr;
                }
            }
            catch (ArgumentOutOfRangeException ex)
            {
                return null;
            }
        }
    }
    
    /// <summary>
    /// Transaction matched to an incoming record by its leading ID, with an optional prompt check
    /// on record 2 and an optional appended-value check on the final record.
    /// </summary>
    public class CUCSSqlTransaction : CUCSSqlBaseTransaction
    {
        public enum ClockTimeConvert
        {
            LOCAL,
            HOST,
            UTC
        };

        protected String m_ucsTransID;
        protected String m_ucsPrompt;
        protected String m_ucsAppendData;

        /// <summary>
        /// The order of m_systemFields matters to subclasses: {UCSALLDATA} is element 0 and {UCSID}
        /// element 1, before any fields a derived constructor adds.
        /// </summary>
        public CUCSSqlTransaction()
        {
            // Set transaction system-defined fields
            CUCSSqlTransactionField allDataField = new CUCSSqlTransactionField();
            allDataField.Name = "{UCSALLDATA}";
            allDataField.SystemDefined = true;
            allDataField.SetFieldData = UCSDataRecordString;
            m_systemFields.Add(allDataField);

            // The Transaction ID will be used to match the incoming UCS protocol transaction to a given table transaction
            // This field has no corresponding SQL table column (system-defined)
            CUCSSqlTransactionField idField = new CUCSSqlTransactionField();
            idField.Name = "{UCSID}";
            idField.SystemDefined = true;
            idField.SetFieldData = TransactionID;
            m_systemFields.Add(idField);

        }

        [XmlAttribute(AttributeName = "ucsid")]
        public string UCSId
        {
            get { return m_ucsTransID; }
            set { m_ucsTransID = value; }
        }

        /// <summary>
        /// The XML attribute name "ucspromt" is what configuration files must use; renaming it
        /// breaks loading of existing files.
        /// </summary>
        [XmlAttribute(AttributeName = "ucspromt")]
        public string UCSPrompt
        {
            get { return m_ucsPrompt; }
            set { m_ucsPrompt = value; }
        }

        [XmlAttribute(AttributeName = "ucsappended")]
        public string UCSAppended
        {
            get { return m_ucsAppendData; }
            set { m_ucsAppendData = value; }
        }


        #region Functions

        // Convert a clock time, given the clock time zone, to host time or UTC
        // LOCAL leaves the time as-is; an unknown time zone leaves the time as-is and returns false
        public static bool ConvertDateTime(string clockTz, DateTime inTime, out DateTime outTime, ClockTimeConvert convType)
        {
            try
            {
                string tzId = null;
                if (convType == ClockTimeConvert.LOCAL)
                {
                    outTime = inTime;
                    return true;
                }

                // The DateTime's Kind is ignored; only its date and time-of-day components are
                // treated as clock wall time.
                LocalDateTime localTime = LocalDateTime.FromDateTime(inTime);
                IDateTimeZoneProvider tzProvider = DateTimeZoneProviders.Tzdb;
                DateTimeZone hostZone = tzProvider.GetSystemDefault();
                // With no clock zone given, the clock is assumed to be in the host's zone, so HOST
                // conversion leaves the time unchanged while UTC still converts.
                if (String.IsNullOrEmpty(clockTz))
                {
                    tzId = tzProvider.GetSystemDefault().Id;
                }
                else
                {
                    tzId = clockTz;
                }

                DateTimeZone clockZone = tzProvider.GetZoneOrNull(tzId);
                if (clockZone == null)
                {
                    Console.WriteLine("ConvertDateTime - Unrecognized time zone: " + clockTz);
                    outTime = inTime;
                    return false;
                }

                // AtLeniently resolves wall times that fall in a daylight-saving gap or overlap
                // instead of throwing, so every clock reading gets some instant.
                ZonedDateTime clockZonedTime = clockZone.AtLeniently(localTime);
                if (convType == ClockTimeConvert.UTC)
                {
                    outTime = clockZonedTime.ToDateTimeUtc();
                    return true;
                }

                ZonedDateTime hostZonedTime = clockZonedTime.WithZone(hostZone);
                // The result has Kind Unspecified and drops sub-second parts; clock times carry
                // whole seconds only.
                outTime = new DateTime(hostZonedTime.Year, hostZonedTime.Month, hostZonedTime.Day, hostZonedTime.Hour, hostZonedTime.Minute, hostZonedTime.Second);
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                outTime = inTime;
                return false;
            }
        }

        // DataFieldFunctions are generally called after the associated transaction was found to match an incoming UCS transaction
        // SetFieldData can be defined to do any kind of processing when the transaction was matched
        
        // Convert time specified in UCS clock data record to DateTime
        // Raw clock time is presented in "YYMMDDhhmmss" (12 character) format, and it is not saved
        // Given timezone information contained in the iClock interface, convert the raw clock time to desired time
        // We can use any of three methods:  
        //      (1) Convert to host time zone (iClock.TimeZone)
        //      (2) Convert to Universal time zone
        //      (3) Record the raw clock time as-is
        public static object UCSTimetoDateTime(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {
            string clockDT;
            string rawData = iDataRec.GetRecordDataString(f.UCSRecordNumber);
            // When nulls are allowed an empty record still reaches the empty-string check below
            // and throws there, so a time field never yields an empty value.
            if(!f.AllowNull && String.IsNullOrEmpty(rawData))
            {
                string msg = Resources.ERR_UCSRECORD_NOTFOUND;
                throw new Exception(String.Format(msg, t.Name, f.Name, f.UCSRecordNumber));
            }

            clockDT = f.ExtractFrom(rawData);
            if(String.IsNullOrEmpty(clockDT))
            {
                throw new ArgumentNullException(Resources.ERR_UCS_DATECONVERT);
            }

            // now we must have a DateTime string in the format "YYMMDDhhmmss"
            if(clockDT.Length != 12)
            {
                throw new ArgumentException(Resources.ERR_UCS_DATECONVERT);
            }
            int Y = Int32.Parse(clockDT.Substring(0, 2)) + 2000;
            int M = Int32.Parse(clockDT.Substring(2, 2));
            int D = Int32.Parse(clockDT.Substring(4, 2));
            int h = Int32.Parse(clockDT.Substring(6, 2));
            int m = Int32.Parse(clockDT.Substring(8, 2));
            int s = Int32.Parse(clockDT.Substring(10, 2));
            
            // Units other than HOST or UTC, compared case-insensitively, keep the raw clock time.
            // A failed conversion also leaves the time unchanged, because ConvertDateTime returns
            // the input.
            DateTime clockTime = new DateTime(Y, M, D, h, m, s);

            if (String.Compare(f.Units, "HOST", true) == 0)
            {
                // UCS clock (local) time reporting goes here
                DateTime hostTime;
                ConvertDateTime(iClock.TimeZone, clockTime, out hostTime, ClockTimeConvert.HOST);
                clockTime = hostTime;
            }
            else if (String.Compare(f.Units, "UTC", true) == 0)
            {
                // UCS Zulu (UTC) time reporting goes here
                DateTime sysTime;
                ConvertDateTime(iClock.TimeZone, clockTime, out sysTime, ClockTimeConvert.UTC);
                clockTime = sysTime;
            }

            // Stored as text in the current culture; FieldValue parses it back with
            // DateTime.Parse, so both sides must run under the same culture.
            f.FieldString = clockTime.ToString();

            return f.FieldString;
        }

        // Write the entire data record string, prepended by a 4-digit count
        public static object UCSDataRecordString(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {
            f.FieldString = iDataRec.ToString();
            return f.FieldString;
        }
        
        // Set the pending transaction ID value
        public static object TransactionID(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {
            CUCSSqlTransaction T = t as CUCSSqlTransaction;
            if (T != null)
            {
                f.FieldString = T.UCSId;
            }
            else
            {
                f.FieldString = "";
            }
            return f.FieldString;
        }


        #endregion
        

        /// <summary>
        /// Record 1 must start with UCSId. With a null UCSId the comparison throws and the catch
        /// reports no match.
        /// </summary>
        public override bool MatchesDataRecord(IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {
            try
            {
                bool bMatched = false;
                string testStr = iDataRec.GetRecordDataString(1);
                if (testStr != null)
                {
                    if (String.Compare(testStr, 0, UCSId, 0, UCSId.Length) == 0)
                        bMatched = true;

                    if ((bMatched == true) && (String.IsNullOrEmpty(UCSPrompt) == false))
                    {
                        // Requesting a scan prompt so Scan Data must begin with prompt
                        testStr = iDataRec.GetRecordDataString(2);
                        if (String.IsNullOrEmpty(testStr))
                        {
                            return false;
                        }
                        // The prompt is compared as a prefix of record 2, case-sensitively; a
                        // record 2 shorter than the prompt compares unequal.
                        if (String.Compare(UCSPrompt, 0, testStr, 0, UCSPrompt.Length) != 0)
                        {
                            return false;
                        }
                    }
/*
 * Appended data is identified by:  {SP}{header-char}{append-value}{ACK}
 * For example, 
 *        "3`GC00000000001025201303 0243163219042001DISBAND`006"
 *                          |_||_|                    |_|  |_|
 *                       param. 6-     @1E          prompt  check
 */
                    if ((bMatched == true) && (String.IsNullOrEmpty(UCSAppended) == false))
                    {
                        // Requesting an appended character string: Expect final record to end with @1E + UCSAppended
                        testStr = iDataRec.GetRecordDataString(iDataRec.NumDataRecords);
                        if (String.IsNullOrEmpty(testStr) == false)
                        {
                            if (testStr.Length < 7)      // 7:  Minimum UCS record
                            {
                                return false;
                            }
                            return (testStr.EndsWith(this.UCSAppended));
                        }
                    }

                }
                return bMatched;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// Builds the column-to-value map for one matched record and caches it in m_tableValueMap.
        /// Fields are processed in UCSFields order, and a duplicate column name makes
        /// Dictionary-style Add throw. Any missing column name or missing required data throws and
        /// leaves the previously cached map in place.
        /// </summary>
        internal override CUCSSqlTableValueMap GetSqlTableValues( IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {
            string testStr = null;
            CUCSSqlTableValueMap colValMap = new CUCSSqlTableValueMap();

            foreach (var f in UCSFields)
            {
                // First, sync the UCSFieldDefinition with each SystemRecord
                if (String.IsNullOrEmpty(f.ColumnName))
                {
                    string msg = Resources.ERR_COLNAME_MISSING;
                    throw new Exception(String.Format(msg, this.Name, f.Name));
                }

                // A configured field whose name matches a system field takes that field's
                // position, type and data function, overriding what the configuration set.
                CUCSSqlTransactionField sysField = FindSystemTransactionField(f);
                if (sysField != null)
                {
                    // Synchronize UCS field parameters with system-provided definition
                    f.UCSRecordNumber = sysField.UCSRecordNumber;
                    f.UCSStartIndex = sysField.UCSStartIndex;
                    f.UCSDataLength = sysField.UCSDataLength;
                    f.AllowNull = sysField.AllowNull;
                    f.FieldType = sysField.FieldType;
                    f.SetFieldData = sysField.SetFieldData;
                    f.SystemDefined = sysField.IsSystemDefined;
                }

                // Recall that we don’t have the database column data type here
                //      Usually the data of interest in the database can be text, so the text version of the UCS data string would be ready for writing to the database
                //      However, we may also recall that UCS will report the time to the SECOND, while the database can store time to THOUSANDTHS of second; so we can usually write time as text
                //
                // For data preparation for writing to SQL, the UCS field is specified as string or not (system defined)
                // Where m_fieldType != String the string will have to be converted to DateTime or int or double or Guid
                // most of these conversions can be performed using “Convert.ChangeType(…)” with no knowledge of column
                // data type, but not the conversion of date translation

                // It's possible that we do not find data for the specified data record field
                // In addition, we may have been told to assign a fixed value

                // Retrieve the raw data per the UCS field specification
                if (f.SetFieldData != null)
                {
                    // The cast requires every SetFieldData delegate to return a string or null.
                    testStr = (string)f.SetFieldData(this, f, iClock, iDataRec);
                }
                else if (String.IsNullOrEmpty(f.UserValue))
                {
                    string rawStr = iDataRec.GetRecordDataString(f.UCSRecordNumber);
                    if (!f.AllowNull && String.IsNullOrEmpty(rawStr))
                    {
                        string msg = Resources.ERR_UCSRECORD_NOTFOUND;
                        throw new Exception(String.Format(msg, this.Name, f.Name, f.UCSRecordNumber));
                    }
                    else
                    {
                        testStr = f.ExtractFrom(rawStr);
                    }
                }
                else
                {
                    testStr = f.UserValue;
                }

                // An allowed-null field stores an empty string, not a DBNull, and FieldValue for a
                // non-string type then converts "" and yields null.
                if (f.AllowNull && String.IsNullOrEmpty(testStr))
                {
                    testStr = "";
                    f.FieldString = "";
                }
                else if(String.IsNullOrEmpty(testStr))
                {
                    string msg = Resources.ERR_UCSDATA_NOTFOUND;
                    throw new Exception(String.Format(msg, this.Name, f.Name));
                }

                // Write data to table column-value map
                colValMap.ColumnValMap.Add(f.ColumnName, f.FieldValue);
            }

            // Cache the table-column map for this transaction
            // Now we can execute a SQL table insert
            m_tableValueMap = colValMap;
            return colValMap;
        }
    }

    /// <summary>
    /// Transaction for records whose record 1 starts with "PN00"; UCSId is not used for matching.
    /// </summary>
    public class CUCSPN00SqlTransaction : CUCSSqlTransaction
    {
        public CUCSPN00SqlTransaction()
        {

            // Set transaction system-defined fields
            CUCSSqlTransactionField fixedtimeField = new CUCSSqlTransactionField();
            // The date and time are the 12 characters "YYMMDDhhmmss" starting at index 5 of record
            // 1.
            fixedtimeField.Name = "{UCSDATETIME}";
            fixedtimeField.SystemDefined = true;
            fixedtimeField.UCSRecordNumber = 1;
            fixedtimeField.UCSStartIndex = 5;
            fixedtimeField.UCSDataLength = 12;
            fixedtimeField.SetFieldData = CUCSSqlTransaction.UCSTimetoDateTime;
            fixedtimeField.FieldType = typeof(System.DateTime);
            m_systemFields.Add(fixedtimeField);

            CUCSSqlTransactionField idField = new CUCSSqlTransactionField();
            // The badge ID runs from index 6 of record 2 to its end; it overlaps neither the
            // 5-character prompt nor the 1-character media code.
            idField.Name = "{BADGEID}";
            idField.SystemDefined = true;
            idField.UCSRecordNumber = 2;
            idField.UCSStartIndex = 6;
            m_systemFields.Add(idField);

            CUCSSqlTransactionField mediaField = new CUCSSqlTransactionField();
            mediaField.Name = "{UCSMEDIA}";
            mediaField.SystemDefined = true;
            mediaField.UCSRecordNumber = 2;
            mediaField.UCSStartIndex = 5;
            mediaField.UCSDataLength = 1;
            m_systemFields.Add(mediaField);


            CUCSSqlTransactionField promptField = new CUCSSqlTransactionField();
            promptField.Name = "{UCSPROMPT}";
            promptField.SystemDefined = true;
            promptField.UCSRecordNumber = 2;
            promptField.UCSStartIndex = 0;
            promptField.UCSDataLength = 5;
            m_systemFields.Add(promptField);

            this.IsUpdate = false;
        }

        public override bool MatchesDataRecord(IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {
            try
            {
                bool bMatched = false;
                string testStr = iDataRec.GetRecordDataString(1);
                if (testStr != null)
                {
                    if (String.Compare(testStr, 0, "PN00", 0, 4) == 0)
                        bMatched = true;

                    if ((bMatched == true) && (String.IsNullOrEmpty(UCSPrompt) == false))
                    {
                        // Requesting a scan prompt so Scan Data must begin with prompt
                        testStr = iDataRec.GetRecordDataString(2);
                        if (String.IsNullOrEmpty(testStr))
                        {
                            return false;
                        }
                        if (String.Compare(UCSPrompt, 0, testStr, 0, UCSPrompt.Length) != 0)
                        {
                            return false;
                        }
                    }
                    /*
                     * Appended data is identified by:  {SP}{header-char}{append-value}{ACK}
                     * For example, 
                     *        "3`GC00000000001025201303 0243163219042001DISBAND`006"
                     *                           |_||_|                   |_|  |_|
                     *                        param. 6-      @1E          prompt  check
                     */
                    if ((bMatched == true) && (String.IsNullOrEmpty(UCSAppended) == false))
                    {
                        // Requesting an appended character string: Expect final record to end with @1E + UCSAppended
                        testStr = iDataRec.GetRecordDataString(iDataRec.NumDataRecords);
                        if (String.IsNullOrEmpty(testStr) == false)
                        {
                            if (testStr.Length < 7)      // 7:  Minimum UCS record
                            {
                                return false;
                            }
                            return (testStr.EndsWith(this.UCSAppended));
                        }
                    }

                }
                return bMatched;
            }
            catch (Exception ex)
            {
                return false;
            }
        }
        
    }
    
    // FPTD Template data may be longer than can be stored in the database
    // Therefore we need a special transaction for processing FPTD data
    // (This class can be used for export FPTD data to the UCS format)
    //
    public class CUCSFPTDSqlTransaction : CUCSSqlTransaction
    {
        protected enum FPTDRecordEnum { FPTD_FIRST_RECORD, FPTD_LAST_RECORD, FPTD_RECORD,  FPTD_NOTFOUND, FPTD_FORMAT_ERR };

        protected string m_readerTypeName;
        protected string m_readerTypeMode;

        protected string m_badgeID;             // This is the badge ID imbedded in the FPTD
        protected int m_templateIndex;

        protected int m_expectedRecords;
        protected int m_recordCnt;
        protected List<string> m_FPTDRecords;
        protected string m_currentFPTD;
        
        /// <summary>
        /// The constructor is private, so instances come only through reflection, such as XML
        /// deserialization, or from inside this class.
        /// </summary>
        private CUCSFPTDSqlTransaction()
        {                
            // Set transaction system-defined fields
            CUCSSqlTransactionField idField = new CUCSSqlTransactionField();
            idField.Name = "{FPTDID}";
            idField.SystemDefined = true;
            idField.SetFieldData = GetFPTDData;
            m_systemFields.Add(idField);

            CUCSSqlTransactionField indexField = new CUCSSqlTransactionField();
            indexField.Name = "{FPTDINDEX}";
            indexField.SystemDefined = true;
            indexField.SetFieldData = GetFPTDData;
            m_systemFields.Add(indexField);

            CUCSSqlTransactionField dataField = new CUCSSqlTransactionField();
            dataField.Name = "{FPTDDATA}";
            dataField.SystemDefined = true;
            dataField.SetFieldData = GetFPTDData;
            m_systemFields.Add(dataField);

            m_FPTDRecords = new List<string>();
            m_badgeID = "";
            m_templateIndex = 0;
        }

        public override bool MatchesDataRecord(IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {
            try
            {
                bool bMatched = false;
                string testStr = iDataRec.GetRecordDataString(1);
                if (testStr != null)
                {
                    if (String.Compare(testStr, 0, "FPTD", 0, 4) == 0)
                    {
                        // We can match the transaction immediately
                        // but we don't know the number of records to expect for this template
                        FPTDRecordEnum fptdType = ExtractFPTDInfo(this, m_systemFields[0], iDataRec);
                        // FORMAT_ERR and NOTFOUND leave the collected records untouched and report
                        // no match.
                        switch (fptdType)
                        {
                            case FPTDRecordEnum.FPTD_FIRST_RECORD:
                                m_FPTDRecords.Clear();
                                m_FPTDRecords.Add(m_currentFPTD);
                                bMatched = (m_recordCnt == m_expectedRecords);
                                break;

                            case FPTDRecordEnum.FPTD_RECORD:
                                m_FPTDRecords.Add(m_currentFPTD);
                                break;

                            case FPTDRecordEnum.FPTD_LAST_RECORD:
                                m_FPTDRecords.Add(m_currentFPTD);
                                bMatched = true;
                                break;
                        }
                    }
                }
                return bMatched;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        [XmlAttribute(AttributeName = "readertype")]
        public string ReaderType
        {
            get { return m_readerTypeName; }
            set { m_readerTypeName = value; }
        }

        [XmlAttribute(AttributeName = "readermode")]
        public string ReaderMode
        {
            get { return m_readerTypeMode; }
            set { m_readerTypeMode = value; }
        }

        [XmlIgnore]
        public int TemplateIndex
        {
            get { return m_templateIndex; }
            set { m_templateIndex = value; }
        }

        [XmlIgnore]
        public string BadgeID
        {
            get { return m_badgeID; }
            set { m_badgeID = value; }
        }

        /// <summary>
        /// Concatenation of the collected records in arrival order.
        /// </summary>
        [XmlIgnore]
        public string TemplateData
        {
            get 
            {
                StringBuilder sb = new StringBuilder();
                foreach (var s in m_FPTDRecords)
                {
                    sb.Append(s);
                }
                return sb.ToString();
            }
        }


        #region Functions

        public object GetFPTDData(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {
            if (String.Compare(f.Name, "{FPTDID}", true) == 0)
            {
                f.FieldString = this.BadgeID;
                return f.FieldString;
            }
            else if (String.Compare(f.Name, "{FPTDINDEX}", true) == 0)
            {
                f.FieldString = this.TemplateIndex.ToString();
                return f.FieldString;
            }
            else if (String.Compare(f.Name, "{FPTDDATA}", true) == 0)
            {
                // BASE64 encodes the concatenated text as ASCII bytes; any non-ASCII character
                // becomes '?' before encoding.
                if (String.Compare(f.FormatString, "BASE64", true) == 0)
                {
                    // Store the FPTD as a BASE64 string
                    byte[] templateBytes = System.Text.Encoding.ASCII.GetBytes(TemplateData);
                    f.FieldString = Convert.ToBase64String(templateBytes);
                }
                else
                {
                    // Store the FPTD as a string of hexadecimal values
                    f.FieldString = TemplateData;
                }
                return f.FieldString;
            }
            else
            {
                return null;
            }
        }

        // This method is called during PreciseX_SqlClock::ProcessIncomingData()
        //      Thus it is called for every response string from the clock

        protected FPTDRecordEnum ExtractFPTDInfo(CUCSSqlTransaction t, CUCSSqlTransactionField f, IAEClockUCSDataRecord iDataRec)
        {
            CUCSFPTDSqlTransaction fptdTrans = t as CUCSFPTDSqlTransaction;
            if (fptdTrans == null)
            {
                return FPTDRecordEnum.FPTD_NOTFOUND;
            }
            string readerType = fptdTrans.ReaderType;

            // All FPTD records have the following format:
            // FPTD £SSEEa...a!
            if (String.IsNullOrEmpty(readerType))
            {
                return FPTDRecordEnum.FPTD_FORMAT_ERR;
            }

            // Set m_currentFPTD, a candidate response string from the clock that may be embedded in a number of response strings
            // that are to be assembled for writing to the attendance database (via SqlWriteFPTD())
            m_currentFPTD = iDataRec.ToString();

            // Strip leading response count
            m_currentFPTD = m_currentFPTD.Substring(4);

            // Each record will contain an embedded current record number and the total expected records
            // Determine the index to the current record to see if this string is embedded in an incomplete series of record responses
            string sRecordNum = m_currentFPTD.Substring(5, 2);
            foreach (char c in sRecordNum)
            {
                if ((c < '0') || (c > '9'))
                {
                    return FPTDRecordEnum.FPTD_FORMAT_ERR;
                }
            }

            // The total in characters 8 to 9 is zero-based: "03" means 4 records are expected.
            if (sRecordNum == "00")
            {
                // This is first FPTD record: Determine expected records (00 based index, so add 1 to get expected number of records)
                sRecordNum = m_currentFPTD.Substring(8, 2);
                m_expectedRecords = Int32.Parse(sRecordNum) + 1;
            }
            else
            {
                int i = Int32.Parse(sRecordNum);
                // A record number of m_expectedRecords or more falls through and is treated as a
                // new first record, restarting the count.
                if ((i >= 0) && (i < m_expectedRecords))
                {
                    // This is an incomplete response set comprising the complete FPTD record
                    m_recordCnt++;
                    // The count starts at 1 for the first record, so with 4 expected records the
                    // 4th gives LAST_RECORD.
                    if (m_recordCnt < m_expectedRecords)
                    {
                        return FPTDRecordEnum.FPTD_RECORD;
                    }
                    else if (m_recordCnt == m_expectedRecords)
                    {
                        return FPTDRecordEnum.FPTD_LAST_RECORD;
                    }
                    else    // m_recordCnt > m_expectedRecords
                    {
                        return FPTDRecordEnum.FPTD_FORMAT_ERR;
                    }
                }
            }

            // Assert:
            //      All records up to and including the current record have been found embedded in different response strings
            //      Get the BadgeID
            //      Digit strings at beginning of FPTD record
            //      Format: 01233609909148a...a!  (required by un-embedding circuit)
            //              | |        | 
            //              | -- Read Template (always "48")
            //              ---- RT (Reader Type: Lumidigm=01, Suprema=11)
            if (String.Compare(readerType, "Lumidign", true) == 0)
            {
                // BadgeID is encoded as number strings which MUST correspond to the Badge ID displayed on the scanner
                // i.e. 0x04 --> 03, 0x05 --> 04, ...   0x0B --> 10, ...   0x12 --> 17, ...   0x1D --> 28, ...

                // Substring loaded for strings of any length
                string BadgeRecord = m_currentFPTD.Substring(43, 64);
                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < 64; i += 2)  // read every two characters (byte) in sequence
                {
                    string digits = BadgeRecord.Substring(i, 2);
                    int intVal = Int32.Parse(digits);
                    // A pair of "00" ends the badge ID. Each two-digit decimal pair has 30
                    // subtracted and the result is appended as decimal, so "31" gives "1" and "39"
                    // gives "9".
                    if (intVal == 0)
                        break;
                    intVal -= 30;
                    sb.Append(intVal.ToString());
                }
                fptdTrans.BadgeID = sb.ToString();

                // Get the Template Index
                // Receiver not provided with index, so we look for returned badge ID that started the finger scan
                string Index = m_currentFPTD.Substring(108, 1);
                int idx = Int32.Parse(Index);
                TemplateIndex = idx;
            }

            // There is an arrangement of the badge ID bytes - 00 00 00 00 XX, where XX is, with 1st byte of type 
            // transfering first; first char is in the Lower case (65 = 41 means 'a', 41 21 is 'a!')

            if (String.Compare(readerType, "Suprema", true) == 0)
            {
                // Suprema Badge format is as provided in the FPTD string
                string subStr = m_currentFPTD.Substring(11, 8);
                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < 8; i += 2)  // read every two characters (byte) in sequence
                {
                    string digits = subStr.Substring(i, 2);
                    int intVal = Int32.Parse(digits);
                    if (intVal == 0)
                        break;
                    sb.Append(digits);
                }

                // The decimal pairs are read again as one hexadecimal number; an all-zero first
                // pair gives an empty string, and parsing it throws.
                string hexStr = sb.ToString();
                int badgeNumber = Int32.Parse(hexStr, System.Globalization.NumberStyles.HexNumber);
                fptdTrans.BadgeID = badgeNumber.ToString();

                // Get the Template Index
                // Receiver not provided with index, so we look for returned badge ID that started the finger scan
                string Index = m_currentFPTD.Substring(19, 2);
                int idx = Int32.Parse(Index);
                TemplateIndex = idx;
            }
            // Only first records reach this point, so the badge ID and template index are set once
            // per template.
            m_recordCnt = 1;
            return FPTDRecordEnum.FPTD_FIRST_RECORD;
         }          

        #endregion
    }


    internal class UCSSqlWriterException : Exception
    {
        public UCSSqlWriterException(string message) : base(message)
        {
        }
    }
}
