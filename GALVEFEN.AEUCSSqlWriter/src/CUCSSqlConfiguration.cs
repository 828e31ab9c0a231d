/*
 * Holds the XML-serialized setup for the SQL writers: named connections, data record transactions
 * and clock status transactions, each list bound to its own XML element. ReadConfiguration turns a
 * file into an instance, or into null plus the exception message, and WriteConfiguration saves an
 * instance back to a file in the same layout.
 */
using System;
using System.Collections.Generic;
using System.IO; 
using System.Xml.Serialization; 


namespace GALVEFEN.AEUCSSqlWriter
{
    [XmlRoot(ElementName="UCSSqlConfiguration")]
    public class CUCSSqlConfiguration
    {
        protected List<CUCSSqlConnection> m_UCSSqlConnections ;

        // this stores our sql transactions, of the different types we support
        protected List<CUCSSqlTransaction> m_UCSSqlTransactions;

        // this stores our sql transactions, arising from clock status received
        protected List<CUCSSqlClockStatusTransaction> m_UCSSqlClockStatusTransaction;

        // last error message is used to store the last error that occured. 
        protected string m_lastErrorMessage;

        public CUCSSqlConfiguration()
        {
            m_UCSSqlConnections= new List<CUCSSqlConnection>() ; 
            m_UCSSqlTransactions = new List<CUCSSqlTransaction>(); 
            m_UCSSqlClockStatusTransaction = new List<CUCSSqlClockStatusTransaction>(); 
        }

        ~CUCSSqlConfiguration()
        {
            if (m_UCSSqlConnections != null)
                m_UCSSqlConnections.Clear() ;
            if (m_UCSSqlTransactions != null)
                m_UCSSqlTransactions.Clear();
        }

        /// <summary>
        /// Each connection is a UCSSqlConnection element inside connectionStrings, and writers look
        /// entries up by the name attribute.
        /// </summary>
        [XmlArray(ElementName = "connectionStrings")]
        [XmlArrayItem(Type = typeof(CUCSSqlConnection), ElementName = "UCSSqlConnection")]
        public List<CUCSSqlConnection> UCSSqlConnections
        {
            get { return m_UCSSqlConnections; }
            set { m_UCSSqlConnections = value; }
        }

        /// <summary>
        /// The element name picks the type created: UCSFPTDSqlTransaction gives
        /// CUCSFPTDSqlTransaction, UCSPN00SqlTransaction gives CUCSPN00SqlTransaction and
        /// UCSSqlTransaction gives CUCSSqlTransaction, so one list holds a mix of types.
        /// </summary>
        [XmlArray(ElementName = "UCSSqlTransactions")]
        [XmlArrayItem(Type = typeof(CUCSFPTDSqlTransaction), ElementName = "UCSFPTDSqlTransaction")]
        [XmlArrayItem(Type = typeof(CUCSSqlTransaction), ElementName = "UCSSqlTransaction")]
        [XmlArrayItem(Type = typeof(CUCSPN00SqlTransaction), ElementName = "UCSPN00SqlTransaction")]
        public List<CUCSSqlTransaction> UCSSqlTransactions
        {
            get { return m_UCSSqlTransactions; }
            set { m_UCSSqlTransactions = value; }
        }

        /// <summary>
        /// Used by WriteClockStatus and ClearAllClockStatus for every clock, with no per-record
        /// matching.
        /// </summary>
        [XmlArray(ElementName = "UCSClockStatusUpdates")]
        [XmlArrayItem(Type = typeof(CUCSSqlClockStatusTransaction), ElementName = "UCSClockStatusUpdate")]
        public List<CUCSSqlClockStatusTransaction> UCSSqlClockStatusTransactions
        {
            get { return m_UCSSqlClockStatusTransaction; }
            set { m_UCSSqlClockStatusTransaction = value; }
        }

        /// <summary>
        /// Excluded from serialization and set only by WriteConfiguration; ReadConfiguration
        /// reports its errors through its out parameter instead.
        /// </summary>
        [XmlIgnore]
        public string LastErrorMessage
        {
            get { return m_lastErrorMessage; }
        }

        protected void ClearLastErrorMessage()
        {
            m_lastErrorMessage = null;
        }
        protected void SetLastErrorMessage(string msg)
        {
            m_lastErrorMessage = msg;
        }


        public bool WriteConfiguration(string configPath)
        {

            XmlSerializer x;
            try
            {
                ClearLastErrorMessage();
                x = new XmlSerializer(typeof(CUCSSqlConfiguration));
                // Passing false overwrites any existing file at configPath.
                TextWriter tw = new StreamWriter(configPath,false); 
                x.Serialize(tw,this); 
                tw.Close();
                return true;
            }
            catch (Exception ex)
            {
                SetLastErrorMessage(ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Static, so there is no instance to hold an error; callers get null plus errMsg on any
        /// failure, such as a missing file or malformed XML.
        /// </summary>
        public static CUCSSqlConfiguration ReadConfiguration(string configPath, out string errMsg)
        {
            XmlSerializer x;
            errMsg = null;
            // return null if read fail , set errmsg 
            try
            {

                x = new XmlSerializer(typeof(CUCSSqlConfiguration));
                // The false argument turns off byte-order-mark detection, so the reader decodes
                // with its default UTF-8 encoding.
                TextReader tr = new StreamReader(configPath, false);
                CUCSSqlConfiguration config;
                config = (CUCSSqlConfiguration)x.Deserialize(tr);

                tr.Close();
                errMsg = null;
                return config;
            }
            catch (Exception ex)
            {
                errMsg = ex.Message;
                return null;
            }
        }
    }


}
