/*
 * Keeps one SQLite connection to a clock database file, creating the file and its Clocks and
 * CommInterface tables on first open. Rows come back as objects whose class is resolved at run
 * time from the RunTimeClass column, and columns are read by position through two static maps that
 * must match the CREATE TABLE column order. Instance methods need OpenDBConnection to have
 * succeeded first; the static helpers open a temporary instance for a single call and dispose it.
 * Instance methods catch their own exceptions and return null or false, while the static helpers
 * throw when the file cannot be opened.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Reflection;

using GALVEFEN.AEIntDef;
using GALVEFEN.AEComm;
using GALVEFEN.AEClocks;

using System.Data;
using System.Data.SQLite;




namespace GALVEFEN.AEEngine
{
    // this class handles the SQLite clock database for the calteto engine.
    internal class AESQLiteClockDB: IDisposable 
    {

        /// <summary>
        /// Set only by Dispose(true), so later Dispose calls return at once; the finalizer path
        /// never sets it.
        /// </summary>
        private bool m_bDisposed = false;
        /// <summary>
        /// The one connection used by every instance method; null means closed. OpenDBConnection
        /// assigns it, and CloseDBConnection and Dispose set it back to null.
        /// </summary>
        protected SQLiteConnection m_SQLconnect = null; // Interface we use to open up a SQLite database   

        /// <summary>
        /// Passes false so the finalizer does not touch the managed connection object, which may
        /// already have been finalized itself.
        /// </summary>
        ~AESQLiteClockDB()
        {
            Dispose(false);
        }
        /// <summary>
        /// Releases the connection at most once: it marks the object disposed, detaches the field,
        /// then closes and disposes the connection. Any exception is written to the console and
        /// swallowed, so Dispose never throws to the caller.
        /// </summary>
        protected virtual void Dispose(bool bDisposing)
        {
            try
            {
                if (!m_bDisposed)
                {
                    if (bDisposing)
                    {
                        m_bDisposed = true;
                        if (m_SQLconnect == null)
                            return;

                        // Moves the connection into a local and clears the field first, so IsOpen
                        // reports false even if Close or Dispose throws partway.
                        SQLiteConnection sconnect = m_SQLconnect;
                        m_SQLconnect = null;
                        if (sconnect.State == ConnectionState.Open)
                            sconnect.Close();

                        sconnect.Dispose();
                    }
                }
            }

            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }

        }
        /// <summary>
        /// The connection is already released here, so finalization is suppressed.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);

        }

        /// <summary>
        /// True only when a connection object exists and its state is Open; an exception while
        /// reading the state also counts as closed. Every instance query checks this before running
        /// SQL.
        /// </summary>
        public bool IsOpen
        {
            get
            {
                try
                {
                    if (m_SQLconnect == null)
                        return false;

                    if (m_SQLconnect.State != ConnectionState.Open)
                        return false;
                }
                catch (Exception)
                { return false; }
                return true; // should be open
            }
        }
        /// <summary>
        /// Can be called any number of times: the field ends up null whether the connection was
        /// open, never opened, or threw while closing.
        /// </summary>
        public void CloseDBConnection()
        {
            try
            {

                if (IsOpen == true)
                {
                    // Same detach-before-close order as Dispose, so the field is already null if
                    // Close throws.
                    SQLiteConnection sconnect = m_SQLconnect;
                    m_SQLconnect = null;
                    sconnect.Close();
                    sconnect.Dispose();
                    
                }
                m_SQLconnect = null;
            }
            catch (Exception)
            {
                m_SQLconnect = null;
            }
            return;

        }
        /// <summary>
        /// If the file is missing, it is created and opened, and both tables are built in it; an
        /// existing file is opened without checking its schema. Returns true whenever the
        /// connection opens on either path. On any exception it logs the message, calls
        /// CloseDBConnection so no half-open connection stays behind, and returns false.
        /// </summary>
        public bool OpenDBConnection(string sourcedb) // this is the full path to the db
        {
            bool bCreated = false;
            try
            {
                // first create the database if it doesn't exist
                if (!File.Exists(sourcedb))
                {
                    SQLiteConnection.CreateFile(sourcedb);
                    m_SQLconnect = new SQLiteConnection("Data Source=" + sourcedb + ";");
                    m_SQLconnect.Open();
                    SQLiteCommand cmnd = m_SQLconnect.CreateCommand();
                    
                    // Column order here fixes the indices in DBClockColumMap, because reads use
                    // SELECT * and fetch columns by position. Adding or moving a column means
                    // updating that map. UpdateClock writes "" instead of null for every text
                    // column, so rows it writes can be read back with GetString.
                    cmnd.CommandText = @"CREATE TABLE IF NOT EXISTS Clocks( 
                                        ClockID TEXT PRIMARY KEY NOT NULL,
                                        Name  TEXT NOT NULL,
                                        SerialNumber TEXT NULL,
                                        TerminalAddr   INT  DEFAULT 1,
                                        TerminalCtrlAddr INT  DEFAULT 1, 
                                        TerminalAppID INT DEFAULT 65, 
                                        ConnectMode INT DEFAULT 0,
                                        Comments TEXT NULL,
                                        Location TEXT NULL,
                                        EngineName TEXT NULL,
                                        GroupID INT DEFAULT 0,
                                        CommInterface TEXT NOT NULL,
                                        TimeZone TEXT,
                                        NTPEnabled INT DEFAULT 1,
                                        MAC TEXT NULL,
                                        Enabled INT DEFAULT 1,
                                        ProductID TEXT NULL,
                                        RunTimeClass TEXT NOT NULL)";

                    cmnd.ExecuteNonQuery();

                    // now the comm interface table
                    cmnd.CommandText = @"CREATE TABLE IF NOT EXISTS CommInterface( 
                                        Name  TEXT PRIMARY KEY NOT NULL,
                                        CommType  INT DEFAULT 0,
                                        IPAddress TEXT NULL, 
                                        PortNumber INT DEFAULT 2500,
                                        BaudRate INT DEFAULT 57600,
                                        DataBits INT DEFAULT 7,
                                        StopBits INT DEFAULT 2,
                                        Parity INT DEFAULT 1,
                                        HandShake TEXT  DEFAULT NONE,
                                        RTSEnable INT DEFAULT 1,
                                        DTREnable INT DEFAULT 1,
                                        PhoneNumber TEXT,
                                        ModemInitString TEXT,
                                        AutoAnswer INT DEFAULT 0,
                                        ReadTimeOut INT DEFAULT 5000,
                                        WriteTimeOut INT DEFAULT 5000,
                                        RunTimeClass TEXT NOT NULL)";

                    cmnd.ExecuteNonQuery();
                    // Set on both branches, so the return value means the open succeeded, not that
                    // a new file was made.
                    bCreated = true;
                    Console.WriteLine("IxnoNor database created");

                }
                else
                {                 
                    m_SQLconnect = new SQLiteConnection("Data Source=" + sourcedb + ";");
                    m_SQLconnect.Open();
                    bCreated = true;
                }

                return bCreated;
            }
            catch (Exception ex)
            { 
                // For example, an unwritable folder makes CreateFile throw; the caller then gets
                // false and the field is left null.
                Console.WriteLine(ex.Message);
                CloseDBConnection();
                return false;
            }
        }
        /// <summary>
        /// Runs caller-supplied SQL with no parameters. The statement must return every Clocks
        /// column in table order, as SELECT * on Clocks does, for the positional reads to line up.
        /// </summary>
        public AEClocks.AEClock[] RunClockQuery(string sqlCmdTxt)
        {
            return RunClockQuery(sqlCmdTxt, null);
        }
        /// <summary>
        /// For each row it reads RunTimeClass, resolves that name with Type.GetType, creates the
        /// object with its parameterless constructor and copies the columns into it. Rows with an
        /// empty class name or a type that cannot be resolved are skipped. No rows gives null
        /// rather than an empty array, and any exception, such as a stored type that is not an
        /// AEClock or a NULL text column, drops every row read so far and returns null.
        /// </summary>
        private AEClocks.AEClock[] RunClockQuery(string sqlCmdTxt, SQLiteParameter[] parameters)
        {            
            List<AEClocks.AEClock> querylist = new List<AEClocks.AEClock>();        
            try
            {
                if (!IsOpen)
                {
                    // Thrown only to reach the catch below, which turns it into a null result.
                    throw new Exception("RunClockQuery called on unopened database");
                }
                
                using (SQLiteCommand cmd = m_SQLconnect.CreateCommand())
                {
                    cmd.CommandText = sqlCmdTxt;
                    if (parameters != null)
                        cmd.Parameters.AddRange(parameters);
                    using (SQLiteDataReader reader = cmd.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // Read before anything else because it decides which class to
                            // instantiate.
                            string sClockClass = reader.GetString(AESQLiteClockDB.DBClockColumMap["RunTimeClass"]);
                            if (!String.IsNullOrEmpty(sClockClass))
                            {
                                Type T = Type.GetType(sClockClass);
                                if (Type.GetType(sClockClass) != null)
                                {
                                    // The cast throws if the stored type does not derive from
                                    // AEClock, and that makes the whole query return null.
                                    AEClocks.AEClock  clock = (AEClocks.AEClock)Activator.CreateInstance(T);
                                    // populate it 
                                    clock.ClockName = reader.GetString(AESQLiteClockDB.DBClockColumMap["Name"]);
                                    string sGUID = reader.GetString(AESQLiteClockDB.DBClockColumMap["ClockID"]);
                                    Guid clockID;
                                    // An empty or malformed ClockID leaves the object's own
                                    // default ClockID in place instead of failing the row.
                                    if (!String.IsNullOrEmpty(sGUID) && Guid.TryParse(sGUID, out clockID))
                                        clock.ClockID = clockID;
                                    clock.SerialNumber = reader.GetString(AESQLiteClockDB.DBClockColumMap["SerialNumber"]);
                                    clock.TerminalAddress = reader.GetInt32(AESQLiteClockDB.DBClockColumMap["TerminalAddr"]);
                                    clock.TerminalAppID = reader.GetInt32(AESQLiteClockDB.DBClockColumMap["TerminalAppID"]);
                                    clock.TerminalCtrlAddress = reader.GetInt32(AESQLiteClockDB.DBClockColumMap["TerminalCtrlAddr"]);
                                    clock.Comments = reader.GetString(AESQLiteClockDB.DBClockColumMap["Comments"]);
                                    clock.Location = reader.GetString(AESQLiteClockDB.DBClockColumMap["Location"]);
                                    // Stored as an integer and cast straight to the enum, so a
                                    // value with no named enum member is still assigned.
                                    clock.ConnectMode = (ClockConnectMode)reader.GetInt32(AESQLiteClockDB.DBClockColumMap["ConnectMode"]);
                                    clock.TimeZone = reader.GetString(AESQLiteClockDB.DBClockColumMap["TimeZone"]);
                                    // Only a stored 1 gives true; 0, or any other number such as
                                    // 2, gives false. The same holds for Enabled below.
                                    clock.NTPEnabled = reader.GetInt32(AESQLiteClockDB.DBClockColumMap["NTPEnabled"]) == 1;
                                     clock.MAC = reader.GetString(AESQLiteClockDB.DBClockColumMap["MAC"]);
                                    clock.ClockProductID = reader.GetString(AESQLiteClockDB.DBClockColumMap["ProductID"]);
									clock.Enabled = reader.GetInt32(AESQLiteClockDB.DBClockColumMap["Enabled"]) == 1;
                                    // Only the channel name is kept on the clock. The channel
                                    // settings live in the CommInterface table and are loaded
                                    // through GetCommChannelArgs.
                                    clock.CommChannelName = reader.GetString(AESQLiteClockDB.DBClockColumMap["CommInterface"]);
                                    querylist.Add(clock);
                                }
                            }
                        }

                    }
                }
                // Callers must check for null, since an empty result and a failed query look the
                // same.
                if (querylist.Count > 0)
                {
                    AEClocks.AEClock[] clocks = new AEClocks.AEClock[querylist.Count];
                    querylist.CopyTo(clocks);
                    return clocks;
                }
                else
                    return null;

            }
            catch (Exception)
            {
                return null;
            }
            
        }
        /// <summary>
        /// Returns the engine's clocks sorted by name, or null when there are none or the query
        /// fails. A null engineName is sent as "", which matches the rows UpdateClock wrote for
        /// clocks that had no engine.
        /// </summary>
        public AEClocks.AEClock[] GetEngineClocksInfo(string engineName)
        {
            List<AEClocks.AEClock> querylist = new List<AEClocks.AEClock>();      
            string selCmd = "Select * from Clocks WHERE EngineName = @EngineName ORDER BY Name";
            
            try
            {
                if (!IsOpen)
                    throw new Exception("GetEngineClocksInfo called on unopened database");

                // The engine name is bound as a parameter rather than pasted into the SQL text.
                return RunClockQuery(selCmd, new SQLiteParameter[] { new SQLiteParameter("@EngineName", engineName ?? "") });
           }
            catch (Exception)
            { return null; }
 

        }
        /// <summary>
        /// Opens the file just for this lookup and disposes the connection afterwards. Because
        /// OpenDBConnection creates a missing file, a wrong path yields a new empty database and a
        /// null result rather than the exception; the exception comes only when the open itself
        /// fails.
        /// </summary>
        public static  AEClocks.AEClock GetEngineClock(string dbFile, string engineName, string clockName)
        {
            AEClocks.AEClock clock = null;
            using (AESQLiteClockDB engdb = new AESQLiteClockDB())
            {
                if (!engdb.OpenDBConnection(dbFile))
                    throw new Exception("Error opening IxnoNor database file:" + dbFile);

                clock = engdb.GetEngineClock(engineName, clockName);	 
                 
             }
            return clock;
        }
        /// <summary>
        /// Returns the first row that matches both engine and name, or null. Only ClockID is a key,
        /// so several rows can share an engine and a name; ORDER BY Name cannot tell them apart,
        /// and any one of them may come back.
        /// </summary>
        public AEClocks.AEClock GetEngineClock(string engineName, string clockname)
        {
            try
            { 
                string selCmd = "Select * from Clocks WHERE EngineName = @EngineName AND Name=@Name  ORDER BY Name";
                AEClocks.AEClock[] querylist = RunClockQuery(selCmd, new SQLiteParameter[] {
                    new SQLiteParameter("@EngineName", engineName ?? ""),
                    new SQLiteParameter("@Name", clockname ?? "") });
                if (querylist != null && querylist.Length > 0)
                    return querylist[0];
                else
                    return null;
            }
            catch (Exception)
            { return null; }
 

        }

        /// <summary>
        /// Same open, look up and dispose pattern as the static GetEngineClock, but it matches on
        /// MAC.
        /// </summary>
        public static AEClocks.AEClock GetEngineClockbyMAC(string dbFile, string engineName, string MAC)
        {
            AEClocks.AEClock clock = null;
            using (AESQLiteClockDB engdb = new AESQLiteClockDB())
            {
                if (!engdb.OpenDBConnection(dbFile))
                    throw new Exception("Error opening IxnoNor database file:" + dbFile);

                clock = engdb.GetEngineClockbyMAC(engineName, MAC);	 
                 
             }
             return clock;
         }
        /// <summary>
        /// The MAC is compared as exact text, so its letter case and separators must be the same as
        /// those stored by UpdateClock for a match.
        /// </summary>
        public AEClocks.AEClock GetEngineClockbyMAC(string engineName, string MAC)
        {   
            try
            {
                string selCmd = "Select * from Clocks WHERE EngineName = @EngineName AND MAC=@MAC  ORDER BY Name";
                AEClocks.AEClock[] querylist = RunClockQuery(selCmd, new SQLiteParameter[] {
                    new SQLiteParameter("@EngineName", engineName ?? ""),
                    new SQLiteParameter("@MAC", MAC ?? "") });
                if (querylist != null && querylist.Length > 0)
                    return querylist[0];
                else
                    return null;
            }
            catch (Exception)
            { return null; }


        }
       /// <summary>
       /// Opens the file, upserts the clock and disposes the connection. It throws only when the
       /// open fails; otherwise it returns UpdateClock's result.
       /// </summary>
       public static  bool UpdateClock(string dbFile, AEClocks.AEClock clock)
        {
            bool bUpdated = false;
            using (AESQLiteClockDB engdb = new AESQLiteClockDB())
            {
                if (!engdb.OpenDBConnection(dbFile))
                    throw new Exception("Error opening IxnoNor database file:" + dbFile);

                bUpdated = engdb.UpdateClock(clock); 
                 
             }
            return bUpdated;
        }
        /// <summary>
        /// Upserts one clock keyed on the ClockID primary key. INSERT OR REPLACE removes any row
        /// with the same ClockID and inserts a new one, so every column is rewritten from the
        /// object. Null text properties are stored as "". Returns true when at least one row
        /// changed, and false on zero rows or any exception.
        /// </summary>
        public bool UpdateClock(AEClocks.AEClock clock)
        {
            int result = -1;         
            try
            {
                if (!IsOpen)
                    throw new Exception("UpdateEngineClockDetails called on unopened database");


                using (SQLiteCommand cmd = m_SQLconnect.CreateCommand())
                {       
                    StringBuilder insCmdStr = new StringBuilder("INSERT OR REPLACE INTO Clocks ");
                    // If this clock is already in our database we update it
                    insCmdStr.Append("(ClockID,Name,SerialNumber,TerminalAddr,TerminalCtrlAddr,TerminalAppID,");
                    insCmdStr.Append("ConnectMode,Comments,Location,EngineName,GroupID,CommInterface,TimeZone,");
                    insCmdStr.Append("NTPEnabled,MAC,Enabled,ProductID,RunTimeClass)");

                    // Specify the values of these fields.
                    insCmdStr.Append(" VALUES (");
                    insCmdStr.Append("@ClockID,@Name,@SerialNumber,@TerminalAddr,@TerminalCtrlAddr,@TerminalAppID,");
                    insCmdStr.Append("@ConnectMode,@Comments,@Location,@EngineName,@GroupID,@CommInterface,@TimeZone,");
                    insCmdStr.Append("@NTPEnabled,@MAC,@Enabled,@ProductID,@RunTimeClass");
                    cmd.Parameters.AddWithValue("@ClockID", clock.ClockID.ToString());
                    cmd.Parameters.AddWithValue("@Name", clock.ClockName ?? "");
                    cmd.Parameters.AddWithValue("@SerialNumber", clock.SerialNumber ?? "");
                    cmd.Parameters.AddWithValue("@TerminalAddr", clock.TerminalAddress);
                    cmd.Parameters.AddWithValue("@TerminalCtrlAddr", clock.TerminalCtrlAddress);
                    cmd.Parameters.AddWithValue("@TerminalAppID", clock.TerminalAppID);
                    cmd.Parameters.AddWithValue("@ConnectMode", ((int)clock.ConnectMode));
                    cmd.Parameters.AddWithValue("@Comments", clock.Comments ?? "");
                    cmd.Parameters.AddWithValue("@Location", clock.Location ?? "");
                    // EngineName comes from the clock's engine object, not from a clock property.
                    // A clock with no engine is stored with "" and is then found only by looking
                    // up an empty engine name.
                    IAEEngine master = clock.GetClockEngine();
                    if (master != null)
                        cmd.Parameters.AddWithValue("@EngineName", master.EngineName ?? "");
                    else
                        cmd.Parameters.AddWithValue("@EngineName", "");
                    // Always written as 0, whatever the clock holds.
                    cmd.Parameters.AddWithValue("@GroupID", 0);  // groupID in future releases...
                    cmd.Parameters.AddWithValue("@CommInterface", clock.CommChannelName ?? "");
                    cmd.Parameters.AddWithValue("@TimeZone", clock.TimeZone ?? "");
                    // Booleans are stored as 1 or 0, which match the == 1 checks in RunClockQuery.
                    cmd.Parameters.AddWithValue("@NTPEnabled", clock.NTPEnabled?1:0);
                    cmd.Parameters.AddWithValue("@MAC", clock.MAC ?? "");
					cmd.Parameters.AddWithValue("@Enabled", clock.Enabled ? 1 : 0);
					cmd.Parameters.AddWithValue("@ProductID", clock.ClockProductID ?? "");
                    // Written as "TypeFullName,AssemblyName", the form Type.GetType in
                    // RunClockQuery resolves to reload the same class. For example, type A.B from
                    // assembly C is stored as A.B,C.
                    cmd.Parameters.AddWithValue("@RunTimeClass", String.Format("{0},{1}", clock.GetType().ToString(), clock.GetType().Assembly.GetName().Name));
                    // Closes the VALUES list; adding parameters in between does not change the SQL
                    // text.
                    insCmdStr.Append(")");

                    cmd.CommandText = insCmdStr.ToString();                    
                    result = cmd.ExecuteNonQuery();
                }
                if (result > 0)
                    return true;
                else
                    return false;
            }
            catch (Exception)
            {
                return false; 
            }
        }

        /// <summary>
        /// Opens the file, deletes the clock by its ClockID and disposes the connection. It throws
        /// only when the open fails.
        /// </summary>
        public static bool DeleteClock(string dbFile, AEClocks.AEClock clock)
        {
            bool bDeleted = false;
            using (AESQLiteClockDB engdb = new AESQLiteClockDB())
            {
                if (!engdb.OpenDBConnection(dbFile))
                    throw new Exception("Error opening IxnoNor database file:" + dbFile);

                bDeleted = engdb.DeleteClock(clock);

            }
            return bDeleted;
        }
        /// <summary>
        /// Deletes by ClockID alone and returns true if a row was removed. It returns false if no
        /// row matched, if the database is not open, or if the command fails.
        /// </summary>
        public bool DeleteClock(AEClocks.AEClock clock)
        {
            int result = -1;
            try
            {
                if (!IsOpen)
                    throw new Exception("DeleteClock called on unopened database");


                using (SQLiteCommand cmd = m_SQLconnect.CreateCommand())
                {
                    StringBuilder deleteCmdStr = new StringBuilder("DELETE FROM Clocks WHERE ");                 
                     // ClockID.ToString() gives the same text form that UpdateClock stores, so a
                     // clock saved by this class can be matched here.
                     deleteCmdStr.AppendFormat("ClockID = '{0}'", clock.ClockID.ToString());                   

                    cmd.CommandText = deleteCmdStr.ToString();
                    result = cmd.ExecuteNonQuery();
                }
                if (result > 0)
                    return true;
                else
                    return false;
            }
            catch (Exception)
            {
                return false;
            }
        }


 
        /// <summary>
        /// Runs caller-supplied SQL against CommInterface and builds one settings object per row
        /// from its RunTimeClass column. The SQL must return every column in table order. Ethernet
        /// arguments get the IP address and port, and serial arguments get the line and modem
        /// settings. A resolved type that is neither is created but not added to the list. It
        /// returns null when there are no rows or when anything fails.
        /// </summary>
        public CAECommChanBaseArgs[] GetCommChannelArgs(string selCmd)
        {
  
            List<CAECommChanBaseArgs> querylist = new List<CAECommChanBaseArgs>();
             try
            {

             
                if (!IsOpen)
                    throw new Exception("GetCommChannelArgs called on unopened database");

                SQLiteCommand cmd = m_SQLconnect.CreateCommand();
                cmd.CommandText = selCmd;
                   
                SQLiteDataReader reader = cmd.ExecuteReader();
                while (reader.Read())
                {
                    // Same positional read as RunClockQuery, through the CommInterface column map.
                    string sClientClass = reader.GetString(AESQLiteClockDB.DBCommColumMap["RunTimeClass"]);
                    if (!String.IsNullOrEmpty(sClientClass))
                    {
                       Type T = Type.GetType(sClientClass);
                       if (Type.GetType(sClientClass) != null)
                       {
                            // Throws, and so returns null, if the stored type does not derive from
                            // CAECommChanBaseArgs.
                            CAECommChanBaseArgs  commArgs = (CAECommChanBaseArgs) Activator.CreateInstance(T);
                            // populate it 
                            commArgs.DeviceName = reader.GetString(AESQLiteClockDB.DBCommColumMap["Name"]);
                            // Timeouts are common to every channel type, so they are read before
                            // the type checks.
                            commArgs.ReadTimeOut = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["ReadTimeOut"]);
                            commArgs.WriteTimeOut = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["WriteTimeOut"]);
                            if (commArgs is CAECommChanEnetArgs)
                            {
                               CAECommChanEnetArgs tcpargs = (CAECommChanEnetArgs)commArgs;
                               tcpargs.ClientIPAddress = reader.GetString(AESQLiteClockDB.DBCommColumMap["IPAddress"]);
                               tcpargs.PortNumber = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["PortNumber"]);
                               querylist.Add(tcpargs);
                            }
                            else if (commArgs is CAECommChanSerialArgs)
                            {
                               CAECommChanSerialArgs serargs = (CAECommChanSerialArgs)commArgs;
                               // The stored integer is cast straight to SerialBaud with no range
                               // check.
                               serargs.BaudRate = (SerialBaud)reader.GetInt32(AESQLiteClockDB.DBCommColumMap["BaudRate"]);
                               serargs.DataBits = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["DataBits"]);
                               serargs.StopBits = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["StopBits"]);
                               serargs.Parity = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["Parity"]);
                               serargs.HandShake = reader.GetString(AESQLiteClockDB.DBCommColumMap["HandShake"]);
							   serargs.PhoneNumber = reader.GetString(AESQLiteClockDB.DBCommColumMap["PhoneNumber"]);
                               serargs.ModemInitString = reader.GetString(AESQLiteClockDB.DBCommColumMap["ModemInitString"]);
                               // As with the clock flags, only a stored 1 counts as true.
                               serargs.RTSEnable = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["RTSEnable"]) == 1;
                               serargs.DTREnable = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["DTREnable"]) == 1;
                               serargs.AutoAnswer = reader.GetInt32(AESQLiteClockDB.DBCommColumMap["AutoAnswer"]) == 1;
                               querylist.Add(serargs);
							}
                        }
                    }
                }


                // Same null-for-empty convention as RunClockQuery.
                if (querylist.Count > 0)
                {
                    CAECommChanBaseArgs[] commInfo = new CAECommChanBaseArgs[querylist.Count];
                    querylist.CopyTo(commInfo);
                    return commInfo;
                }
                else
                    return null;

            }
            catch (Exception)
            {
                return null;
            }
        }
  

        /// <summary>
        /// Zero-based column positions of the Clocks table in its CREATE TABLE order, used for
        /// every clock read. For example, RunTimeClass is the eighteenth column and so has index
        /// 17.
        /// </summary>
        private static Dictionary<string, int> DBClockColumMap = new Dictionary<string, int>
        {   
            {"ClockID", 0},
            {"Name", 1},
            {"SerialNumber", 2},
            {"TerminalAddr", 3},
            {"TerminalCtrlAddr", 4},
            {"TerminalAppID", 5},
            {"ConnectMode", 6},
            {"Comments", 7},
            {"Location", 8},
            {"EngineName", 9},
            {"GroupID", 10},
            {"CommInterface", 11},
            {"TimeZone", 12},
            {"NTPEnabled", 13},
            {"MAC", 14},
			{"Enabled", 15},
			{"ProductID", 16},
            {"RunTimeClass", 17}
        };
        /// <summary>
        /// Zero-based column positions of the CommInterface table in its CREATE TABLE order; it
        /// must change whenever that table's columns change.
        /// </summary>
        private static Dictionary<string, int> DBCommColumMap = new Dictionary<string, int>
        { 
            {"Name", 0},
            {"CommType", 1},
            {"IPAddress", 2},
            {"PortNumber", 3},
            {"BaudRate", 4},
            {"DataBits", 5},
            {"StopBits", 6},
            {"Parity", 7},
            {"HandShake", 8},
            {"RTSEnable", 9},
            {"DTREnable", 10},
            {"PhoneNumber", 11},
            {"ModemInitString", 12},
            {"AutoAnswer", 13},
            {"ReadTimeOut", 14},
            {"WriteTimeOut", 15},
            {"RunTimeClass", 16}
        };

    }
}
