/*
 * Builds and caches one CClockUCSSqlWriter per clock name from a single configuration file.
 * Initialize creates the message logger, checks that the file exists, deserializes it and opens a
 * test connection for each configured connection string, and IsReady turns true only when all of
 * that succeeds. GetClockDataWriter then returns the cached writer for a clock or creates one
 * sharing the loaded configuration and logger, and the release methods close writers and drop them
 * from the cache.
 */
using System;
using NLog; 

using System.Resources;

using System.Collections;
using System.Collections.Concurrent;

using System.Linq;


using System.IO;


using GALVEFEN.AEClocks; 


namespace GALVEFEN.AEUCSSqlWriter
{
   public class CClockUCSSqlWriterFactory : IAEClockDataWriterFactory
    {
        protected string m_lastErrorMessage;

        // Keep a list of all clock data writers, that this factory has created. 
        private ConcurrentDictionary<string, IAEClockDataWriter> m_dataWriterDict;

        /// <summary>
        /// Loaded once by Initialize and handed to every writer, so all writers share its lists.
        /// </summary>
        private CUCSSqlConfiguration m_ucsSqlWrtConfig;

        private bool m_bInitSuccess; 
        private UCSSqlMessageLogger m_msgLogger; 

        public CClockUCSSqlWriterFactory()
        {
            m_dataWriterDict = new ConcurrentDictionary<string, IAEClockDataWriter>();
            m_bInitSuccess = false;
        }

        /// <summary>
        /// Closes any writers still cached when the factory is finalized; for CClockUCSSqlWriter,
        /// Close only returns OK, so the practical effect is emptying the cache.
        /// </summary>
        ~CClockUCSSqlWriterFactory()
        {
            foreach (var kvp in m_dataWriterDict)
            {
                kvp.Value.Close();
            }
            m_dataWriterDict.Clear();
        }

        public int Initialize(string engineName, string cfgFile)
        {
            bool bOK;
            string errMsg;
            CUCSMSSqlDB sqlDb;
            try
            {
                bOK = false;
                // Cleared first so a failed re-initialization makes GetClockDataWriter return
                // null, while writers already cached stay in the dictionary.
                m_bInitSuccess=false ; 
                // Check the configuration , validity and existence first

                m_msgLogger = new UCSSqlMessageLogger(engineName);
                if (!File.Exists(cfgFile))
                {
                    LastErrorMessage = m_msgLogger.LogError("ERR_MISSING_CFG", NLog.LogLevel.Error, cfgFile);
                    // Each failure throws with the already-logged text; the catch logs it again
                    // under ERR_MESSAGE, stores that result in LastErrorMessage and returns -1.
                    throw new Exception(LastErrorMessage); // ABORT 
                }
                // extract our configuration info 

                m_ucsSqlWrtConfig = CUCSSqlConfiguration.ReadConfiguration(cfgFile, out errMsg);
                if (m_ucsSqlWrtConfig == null)
                {
                    if (!String.IsNullOrEmpty(errMsg))
                    {
                        LastErrorMessage = m_msgLogger.LogError("ERR_INVALID_CFG2", NLog.LogLevel.Error, cfgFile, errMsg);
                    }
                    else
                    {
                        LastErrorMessage = m_msgLogger.LogError("ERR_INVALID_CFG", NLog.LogLevel.Error, cfgFile);
                    }
                    throw new Exception(LastErrorMessage); // ABORT 
                }

                // test our database connections 

                foreach (var ucsSqlConnection in m_ucsSqlWrtConfig.UCSSqlConnections)
                {
                    // Make a sql connection using ado.net 
                     sqlDb = new CUCSMSSqlDB();

                     // The first connection that fails to open aborts initialization, and the
                     // connections after it are not tested.
                     if (!sqlDb.TestDBConnection(ucsSqlConnection.ConnectionString))
                     {
                         LastErrorMessage = m_msgLogger.LogError("ERR_DBOPEN", NLog.LogLevel.Error, ucsSqlConnection.ConnectionName);
                         throw new Exception(LastErrorMessage);
                     }

                }
                // Reached only after the file loaded and every connection test passed.
                if (!bOK)
                {
                    m_bInitSuccess = true ; 

                }
                return 0; // IAE_SUCCESS
            }
            catch (Exception ex)
            {
                LastErrorMessage = m_msgLogger.LogError("ERR_MESSAGE", NLog.LogLevel.Error, ex.Message);
                return -1; // IAE_FAILURE
            }
            
        }

        public bool IsReady()
        {
            return m_bInitSuccess;
        }

        public string LastErrorMessage
        {
            get { return m_lastErrorMessage; }
            protected set { m_lastErrorMessage = value; }
        }

        public IAEClockDataWriter GetClockDataWriter(string clockName)
        {
            IAEClockDataWriter iDataWrt;
            CClockUCSSqlWriter sqlWrt;


            try
            {
                // m_msgLogger is null before Initialize, so the error is only logged once a
                // logger exists.
                if (!m_bInitSuccess)
                {
                    if (m_msgLogger != null)
                        LastErrorMessage = m_msgLogger.LogError("ERR_INITIALIZE", NLog.LogLevel.Error, "CClockUCSSqlWriterFactory") ;
                    return null; 
                }

                // One writer per clock name: repeated calls with the same name return the same
                // instance.
                if (m_dataWriterDict.TryGetValue(clockName, out iDataWrt))
                    return iDataWrt;

                sqlWrt = new CClockUCSSqlWriter(m_ucsSqlWrtConfig);
                sqlWrt.SetLogger(m_msgLogger);
                iDataWrt = sqlWrt;
                ((IDictionary)m_dataWriterDict).Add(clockName,iDataWrt) ;
                return iDataWrt;

            }
            catch (Exception ex)
            {
                LastErrorMessage = m_msgLogger.LogError("ERR_MESSAGE", NLog.LogLevel.Error, ex.Message);
                return null;
            }
        }


        /// <summary>
        /// Closes and removes the writer for clockName; an unknown name changes nothing, and 0 is
        /// returned either way.
        /// </summary>
        public int ReleaseClockDataWriter(string clockName)
        {
            IAEClockDataWriter iDataWrt;
            if (m_dataWriterDict.TryRemove(clockName, out iDataWrt))
            {
                iDataWrt.Close();
            }
            return 0; 
        }

        public int ReleaseAllClockDataWriters()
        {
            foreach (var kvp in m_dataWriterDict)
            {
                kvp.Value.Close();
            }
            m_dataWriterDict.Clear();
            return 0; 
        }

        /// <summary>
        /// Returns a snapshot array, so later gets or releases do not change it.
        /// </summary>
        public IAEClockDataWriter[] ClockDataWriters
        {
            get { return m_dataWriterDict.Values.ToArray(); }
        }

   }
}
