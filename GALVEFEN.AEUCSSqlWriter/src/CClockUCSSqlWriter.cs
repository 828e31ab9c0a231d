/*
 * Writes clock data records and clock status rows to SQL databases through configured
 * transactions. Write asks each configured transaction whether it matches the record, stamps the
 * clock name on each match and hands it, with its connection string, to CUCSMSSqlDB.WriteTable;
 * WriteClockStatus and ClearAllClockStatus do the same for every clock status transaction. The
 * connection and transaction lists come from a CUCSSqlConfiguration by reference, so writers built
 * from one configuration share the same transaction objects, which is why writes are serialized on
 * a static lock. Public calls report 1 when work was done, 0 when there was none, and -1 after a
 * caught exception.
 */
using System;
using System.Collections.Generic;

// for database 
using System.Data.SqlClient;

using NLog;
using NodaTime; 

using GALVEFEN.AEClocks; 
namespace GALVEFEN.AEUCSSqlWriter
{
    public class CClockUCSSqlWriter : IAEClockDataWriter
    {
        /// <summary>
        /// SUCCESS means at least one transaction was written, OK means the call completed with
        /// nothing written, and FAILURE means an exception was caught.
        /// </summary>
        public const int UCSSQLWRT_SUCCESS = 1;
        public const int UCSSQLWRT_OK = 0;
        public const int UCSSQLWRT_FAILURE = -1;

        /// <summary>
        /// These lists are the configuration's own list instances, not copies, so every writer
        /// built from one configuration reads the same transaction objects.
        /// </summary>
        protected  List<CUCSSqlConnection> m_sqlConnectProp;
        protected List<CUCSSqlTransaction> m_transactions;
        protected List<CUCSSqlClockStatusTransaction> m_clockStatusTransactions; 

        protected bool m_bInitDone;


        /// <summary>
        /// Set only when a logger has been supplied through SetLogger; without one, failures still
        /// return UCSSQLWRT_FAILURE but leave this value unchanged.
        /// </summary>
        protected string m_lastErrorMessage;


        protected UCSSqlMessageLogger m_msgLogger;

        /// <summary>
        /// Static, so one lock covers every writer instance in the process; shared transaction
        /// objects carry per-call state (ClockName, IsDelete) that must not change between being
        /// set and being written.
        /// </summary>
        private static readonly object s_writeLock = new object();


        /// <summary>
        /// Internal: writers are created by CClockUCSSqlWriterFactory, which passes one
        /// configuration to all of them.
        /// </summary>
        internal CClockUCSSqlWriter(CUCSSqlConfiguration config)
        {
            m_transactions = config.UCSSqlTransactions;
            m_sqlConnectProp = config.UCSSqlConnections;
            m_clockStatusTransactions = config.UCSSqlClockStatusTransactions; 
        }

        /// <summary>
        /// Returns UCSSQLWRT_OK without reading cfgurl; configuration arrives through the
        /// constructor or SetConfiguration.
        /// </summary>
        public int Initialize(string cfgurl)
        {
            try
            {
                return UCSSQLWRT_OK;
            }
            catch (Exception )
            {

                return UCSSQLWRT_FAILURE;
            }
        }

        public string LastErrorMessage
        {
            get { return m_lastErrorMessage; }
            protected set { m_lastErrorMessage = value; }
        }

        /// <summary>
        /// Open, Close and Reset hold no resources here and each returns UCSSQLWRT_OK; connection
        /// strings are passed to CUCSMSSqlDB on each write instead.
        /// </summary>
        public int Open()
        {
            return UCSSQLWRT_OK;
        }

        public int Close()
        {
            return UCSSQLWRT_OK;
            
        }

        public int SetLogger(UCSSqlMessageLogger logger)
        {
            m_msgLogger = logger;
            return UCSSQLWRT_SUCCESS; 
        }

        /// <summary>
        /// Replaces all three lists only when o is a CUCSSqlConfiguration; any other object,
        /// including null, returns UCSSQLWRT_FAILURE and keeps the current lists.
        /// </summary>
        public int SetConfiguration(Object o)
        {
            if (o is CUCSSqlConfiguration)
            {
                m_transactions = (o as CUCSSqlConfiguration).UCSSqlTransactions;
                m_sqlConnectProp = (o as CUCSSqlConfiguration).UCSSqlConnections;
                m_clockStatusTransactions = (o as CUCSSqlConfiguration).UCSSqlClockStatusTransactions;
                return UCSSQLWRT_OK;
            }
            else
                return UCSSQLWRT_FAILURE;
        }

        public int Reset()
        {
            return UCSSQLWRT_OK;
        }
        /// <summary>
        /// Names compare case-insensitively and the first hit wins, so "MainDB" finds a connection
        /// named "maindb"; returns null when nothing matches.
        /// </summary>
        public CUCSSqlConnection GetUCSSqlConnection(string connectionName)
        {
            foreach (var ucsSqlConnection in m_sqlConnectProp)
            {
                if (String.Compare(ucsSqlConnection.ConnectionName, connectionName, true) == 0)
                    return ucsSqlConnection;
            }
            return null;
        }

        /// <summary>
        /// Returns matches in configuration order, or null for a null record, for no match, or when
        /// a MatchesDataRecord call throws; Write treats null as nothing to write.
        /// </summary>
        private List<CUCSSqlBaseTransaction> GetMatchingTransactions(IAEClock iClock, IAEClockUCSDataRecord iRec)
        {
            try
            {
                List<CUCSSqlBaseTransaction> lstTrans = new List<CUCSSqlBaseTransaction>();

                if (iRec == null)
                {
                    // no data record , ignore
                    return null; 
                }

                foreach (CUCSSqlBaseTransaction ucsSqlTransaction in m_transactions)
                {

                    if (ucsSqlTransaction.MatchesDataRecord(iClock , iRec))
                    {
                        lstTrans.Add(ucsSqlTransaction);
                    }
                }

                return (lstTrans.Count > 0) ? lstTrans : null;
            }
            catch (Exception ex)
            {
                if (m_msgLogger != null)
                    LastErrorMessage = m_msgLogger.LogError("ERR_MESSAGE", LogLevel.Error, ex.Message);
                return null;
            }
        }


        

        /// <summary>
        /// For example, two matching transactions that are both written give nTransactionsDone = 2
        /// and a result of 1; a null record or no match gives 0; an exception gives -1, and
        /// transactions written before it stay written.
        /// </summary>
        public int Write(IAEClock iClock, IAEClockUCSDataRecord iDataRec)
        {

            int nTransactionsDone; 
            List<CUCSSqlBaseTransaction> transList;
            List<CUCSSqlTableValueMap> tableValueMaps;

            CUCSSqlTableValueMap newMap;
            CUCSMSSqlDB sqlDB;

            CUCSSqlConnection conn;
            try
            {
                // Matching runs before the lock is taken; only the stamping and writing below run
                // under s_writeLock.
                nTransactionsDone = 0; 

                // Find all possible matching transactions, that match our data record

                transList = GetMatchingTransactions(iClock, iDataRec);
                // if we have found a matching transaction , we can now parse data 
                lock (s_writeLock)
                if (transList != null)
                {
                    tableValueMaps = new List<CUCSSqlTableValueMap>();
                    // Create a table value map for each matching transaction here
                    foreach (var ucsSqlTransaction in transList)
                    {
                        if (iClock != null)
                        {
                            // This sets ClockName on a shared transaction object; the lock keeps
                            // concurrent writes for different clocks from overwriting each other's value.
                            ucsSqlTransaction.ClockName = iClock.ClockName;
                        }
                        else
                        {
                            // A null clock stamps an empty name rather than leaving the previous
                            // caller's value on the shared transaction.
                            ucsSqlTransaction.ClockName = "";
                        }

                        newMap = ucsSqlTransaction.GetSqlTableValues(iClock, iDataRec);
                        if (newMap != null)
                        {
                            tableValueMaps.Add(newMap);
                            }
                    }
                    // Now insert/update here 
                    // use SQL connection for a data access layer , so as to get updatable data sets

                    sqlDB = new CUCSMSSqlDB();

                    // Every matched transaction is written, including one whose GetSqlTableValues
                    // returned null; WriteTable receives the transaction object itself.
                    foreach (var ucsSqlTransaction in transList)
                    {
                        // A Connection name with no configured entry gives null here, so the next
                        // line throws into the catch, Write returns -1 and the remaining
                        // transactions are not written.
                        conn = GetUCSSqlConnection(ucsSqlTransaction.Connection);
                        sqlDB.WriteTable(conn.ConnectionString, ucsSqlTransaction);

                        nTransactionsDone++; 
                    }


                
                }

                return (nTransactionsDone > 0) ? UCSSQLWRT_SUCCESS : UCSSQLWRT_OK;

            }
            catch (Exception ex)
            {
                if (m_msgLogger != null)
                    LastErrorMessage = m_msgLogger.LogError("ERR_MESSAGE", LogLevel.Error, ex.Message);
                return UCSSQLWRT_FAILURE;
            }
        }

        // This routine is used to update the column values for our clock
        public int WriteClockStatus(IAEClock iClock,bool bDelete) 
        {

            int nTransactionsDone;
            List<CUCSSqlClockStatusTransaction> lstTrans;

            List<CUCSSqlTableValueMap> tableValueMaps;

            CUCSSqlTableValueMap newMap;
            CUCSMSSqlDB sqlDB;

            CUCSSqlConnection conn;
            try
            {
                // Unlike Write there is no matching step: every configured clock status
                // transaction is used, each built with a null data record.
                nTransactionsDone = 0;

                // Find all possible matching transactions, that match our data record
                lstTrans = m_clockStatusTransactions;
                // if we have found a matching transaction , we can now parse data 
                lock (s_writeLock)
                if (lstTrans != null)
                {
                    tableValueMaps = new List<CUCSSqlTableValueMap>();
                    // Create a table value map for each matching transaction here
                          
                    foreach (var ucsSqlTransaction in lstTrans)
                    {

                        newMap = ucsSqlTransaction.GetSqlTableValues(iClock,null);
                        if (newMap != null)
                        {
                            tableValueMaps.Add(newMap);
                        }
                    }
                    // Now insert/update here 
                    // use SQL connection for a data access layer , so as to get updatable data sets

                    sqlDB = new CUCSMSSqlDB();

                    foreach (var ucsSqlTransaction in lstTrans)
                    {
                        // Set inside the lock immediately before the write, so this call's bDelete
                        // is the value WriteTable sees on the shared transaction.
                        ucsSqlTransaction.IsDelete = bDelete;
                        conn = GetUCSSqlConnection(ucsSqlTransaction.Connection);
                        sqlDB.WriteTable(conn.ConnectionString, ucsSqlTransaction);

                        nTransactionsDone++;
                    }



                }

                return (nTransactionsDone > 0) ? UCSSQLWRT_SUCCESS : UCSSQLWRT_OK;

            }
            catch (Exception ex)
            {
                if (m_msgLogger != null)
                    LastErrorMessage = m_msgLogger.LogError("ERR_MESSAGE", LogLevel.Error, ex.Message);
                return UCSSQLWRT_FAILURE;
            }
        }

        // This routine is used to clear all the clock status
        public int ClearAllClockStatus()
        {

            int nTransactionsDone;
            List<CUCSSqlClockStatusTransaction> lstTrans;

             CUCSMSSqlDB sqlDB;

            CUCSSqlConnection conn;
            try
            {
                nTransactionsDone = 0;

                lstTrans = m_clockStatusTransactions;


                if (lstTrans != null)
                {
                    sqlDB = new CUCSMSSqlDB();

                    foreach (var ucsSqlTransaction in lstTrans)
                    {
                        conn = GetUCSSqlConnection(ucsSqlTransaction.Connection);
                        // Each status transaction's SqlTable is cleared through its own connection
                        // and counts once toward the result; this method does not take
                        // s_writeLock.
                        sqlDB.ClearTable(conn.ConnectionString, ucsSqlTransaction.SqlTable);

                        nTransactionsDone++;
                    }
                }

                return (nTransactionsDone > 0) ? UCSSQLWRT_SUCCESS : UCSSQLWRT_OK;

            }
            catch (Exception ex)
            {
                if (m_msgLogger != null)
                        LastErrorMessage = m_msgLogger.LogError("ERR_MESSAGE", LogLevel.Error, ex.Message);
                return UCSSQLWRT_FAILURE;
            }
        }


        public event EventHandler<EventArgs> DataWriterEvent;
    }
}
