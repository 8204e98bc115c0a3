// Stand-in for SQL Server Compact (System.Data.SqlServerCe), which cannot be had on Linux: the members
// 007_Pyramid calls, handing the connection, the SQL and its parameters on to SQLite through Mono.Data.Sqlite.
using System;
using System.Data.SqlTypes;
using System.IO;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public sealed class SqlCeConnection : IDisposable
    {
        internal readonly SqliteConnection Sqlite;

        /// <summary>Takes a SQL Server Compact connection string; its Data Source is the database file.</summary>
        public SqlCeConnection(string connectionString)
        {
            var builder = new Common.DbConnectionStringBuilder { ConnectionString = connectionString };
            string file = (string)builder["Data Source"];
            string dataDirectory = AppDomain.CurrentDomain.GetData("DataDirectory") as string ?? AppDomain.CurrentDomain.BaseDirectory;
            file = file.Replace("|DataDirectory|", dataDirectory.TrimEnd('/', '\\') + "/").Replace('\\', Path.DirectorySeparatorChar);
            // A missing file fails here, as an IOException, when the connection is built; SQL
            // Server Compact's constructor does not look for the file, and Open reports it as a
            // SqlCeException.
            if (!File.Exists(file)) throw new IOException("The database file cannot be found: " + file);
            Sqlite = new SqliteConnection("Data Source=" + file);
        }

        public void Open() { Sqlite.Open(); }

        public void Dispose() { Sqlite.Dispose(); }
    }

    public sealed class SqlCeParameterCollection
    {
        readonly SqliteCommand command;
        internal SqlCeParameterCollection(SqliteCommand command) { this.command = command; }

        public void AddWithValue(string parameterName, object value)
        {
            command.Parameters.AddWithValue(parameterName, value);
        }
    }

    public sealed class SqlCeCommand : IDisposable
    {
        readonly SqliteCommand command;

        public SqlCeCommand(string commandText, SqlCeConnection connection)
        {
            command = new SqliteCommand(commandText, connection.Sqlite);
            Parameters = new SqlCeParameterCollection(command);
        }

        public SqlCeParameterCollection Parameters { get; private set; }

        public SqlCeDataReader ExecuteReader() { return new SqlCeDataReader(command.ExecuteReader()); }

        public void Dispose() { command.Dispose(); }
    }

    public sealed class SqlCeDataReader : IDisposable
    {
        readonly SqliteDataReader reader;
        bool onRow;

        internal SqlCeDataReader(SqliteDataReader reader) { this.reader = reader; }

        public bool Read() { return onRow = reader.Read(); }

        public string GetString(int ordinal) { return (string)Value(ordinal); }

        public SqlBinary GetSqlBinary(int ordinal)
        {
            object value = Value(ordinal);
            return value is DBNull ? SqlBinary.Null : new SqlBinary((byte[])value);
        }

        object Value(int ordinal)
        {
            if (!onRow) throw new InvalidOperationException("No data exists for the row/column.");
            return reader.GetValue(ordinal);
        }

        public void Dispose() { reader.Dispose(); }
    }
}
