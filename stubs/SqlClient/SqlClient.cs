// Stand-in for System.Data.SqlClient (SqlConnection, SqlCommand, SqlDataAdapter, SqlCommandBuilder:
// only the members 007's CUCSMSSqlDB calls), because SQL Server cannot run off Windows. It is compiled
// into GALVEFENAEUCSSqlWriter where the OS is not Windows (the real SqlClient serves on Windows), and
// hands every call on to SQLite (System.Data.SQLite), so 007's own SQL text runs unchanged.
// The configured connection string goes to SQLite as it is, e.g.
//   Data Source=/path/to/file.db;FailIfMissing=True     (or Data Source=|DataDirectory|/file.db;...)
// FailIfMissing keeps a missing database file an open failure, as a missing SQL Server database is.
using System.Data.SQLite;

namespace System.Data.SqlClient
{
    internal class SqlConnection : IDisposable
    {
        internal readonly SQLiteConnection m_conn;

        public SqlConnection(string connectionString)
        {
            m_conn = new SQLiteConnection(connectionString);
        }

        public void Open() { m_conn.Open(); }

        public void Close() { m_conn.Close(); }

        public void Dispose() { m_conn.Dispose(); }
    }

    internal class SqlCommand
    {
        internal readonly SQLiteCommand m_cmd;

        public SqlCommand(string cmdText, SqlConnection connection)
        {
            m_cmd = new SQLiteCommand(cmdText, connection.m_conn);
            Connection = connection;
        }

        public SqlConnection Connection { get; }

        public SQLiteParameterCollection Parameters
        {
            get { return m_cmd.Parameters; }
        }

        public int ExecuteNonQuery() { return m_cmd.ExecuteNonQuery(); }
    }

    internal class SqlDataAdapter
    {
        internal readonly SQLiteDataAdapter m_adapter;

        public SqlDataAdapter(string selectCommandText, SqlConnection selectConnection)
            : this(new SqlCommand(selectCommandText, selectConnection))
        {
        }

        public SqlDataAdapter(SqlCommand selectCommand)
        {
            SelectCommand = selectCommand;
            m_adapter = new SQLiteDataAdapter(selectCommand.m_cmd);
        }

        public SqlCommand SelectCommand { get; }

        public int Fill(DataTable dataTable) { return m_adapter.Fill(dataTable); }

        public DataTable FillSchema(DataTable dataTable, SchemaType schemaType)
        {
            return m_adapter.FillSchema(dataTable, schemaType);
        }

        public int Update(DataTable dataTable) { return m_adapter.Update(dataTable); }
    }

    /// <summary>
    /// Attached to an adapter it makes the adapter's Update generate INSERT/UPDATE commands from the
    /// select; SQLite quotes identifiers as [name] like SQL Server.
    /// </summary>
    internal class SqlCommandBuilder
    {
        private readonly SQLiteCommandBuilder m_builder = new SQLiteCommandBuilder();

        public SqlCommandBuilder()
        {
        }

        public SqlCommandBuilder(SqlDataAdapter adapter)
        {
            DataAdapter = adapter;
        }

        public SqlDataAdapter DataAdapter
        {
            set { m_builder.DataAdapter = value.m_adapter; }
        }

        public string QuoteIdentifier(string unquotedIdentifier)
        {
            return m_builder.QuoteIdentifier(unquotedIdentifier);
        }
    }
}
