// Stand-in for System.Data.OleDb, which Mono does not implement and whose OLE DB providers
// (SQL Server, Jet) do not exist here. It holds only the members DatabaseAccess.cs calls and hands
// each of them on to SQLite through Mono.Data.Sqlite. The connection string's Data Source names the
// SQLite file (a relative name is taken from the program's folder); Provider and the other keys are
// ignored. Parameters bind by position, as OLE DB's '?' markers do.
using System.Data.Common;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
    public class OleDbConnection
    {
        internal readonly SqliteConnection Sqlite;

        public OleDbConnection() : this("")
        {
        }

        public OleDbConnection(string connectionString)
        {
            DbConnectionStringBuilder keys = new DbConnectionStringBuilder { ConnectionString = connectionString };
            object dataSource;
            // A relative file name is taken from the program's folder.
            Sqlite = new SqliteConnection(keys.TryGetValue("Data Source", out dataSource) ? "Data Source=" + IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, (string)dataSource) : "");
        }

        public ConnectionState State
        {
            get { return Sqlite.State; }
        }

        public void Open()
        {
            Sqlite.Open();
        }

        public void Close()
        {
            Sqlite.Close();
        }
    }

    public class OleDbDataAdapter
    {
        private readonly SqliteDataAdapter adapter;

        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection)
        {
            adapter = new SqliteDataAdapter(selectCommandText, selectConnection.Sqlite);
        }

        public int Fill(DataTable dataTable)
        {
            return adapter.Fill(dataTable);
        }
    }

    public class OleDbParameterCollection
    {
        private readonly SqliteParameterCollection parameters;

        internal OleDbParameterCollection(SqliteParameterCollection parameters)
        {
            this.parameters = parameters;
        }

        /// <summary>
        /// The name is dropped: an unnamed parameter binds to the next '?' marker.
        /// </summary>
        public void AddWithValue(string parameterName, object value)
        {
            parameters.Add(new SqliteParameter { Value = value });
        }
    }

    public class OleDbCommand
    {
        private readonly SqliteCommand command;

        public OleDbCommand(string cmdText, OleDbConnection connection)
        {
            command = new SqliteCommand(cmdText, connection.Sqlite);
            Parameters = new OleDbParameterCollection(command.Parameters);
        }

        public OleDbParameterCollection Parameters { get; private set; }

        public int ExecuteNonQuery()
        {
            return command.ExecuteNonQuery();
        }
    }
}
