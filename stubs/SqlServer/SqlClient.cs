// Stand-in for the members of System.Data.SqlClient that SQL CLR code calls on its
// "context connection=true": it runs in the calling session, on that session's PostgreSQL
// connection, through Npgsql.
using System;
using System.Collections.Generic;
using System.Data.Common;
using Npgsql;
using SqlServerStandIn;

namespace System.Data.SqlClient
{
    public sealed class SqlException : DbException
    {
        internal SqlException(string message, Exception inner) : base(message, inner) { }
    }

    public sealed class SqlConnection
    {
        internal NpgsqlConnection Pg;
        /// <summary>
        /// The connection string is ignored: any string, not only context connection=true, gives
        /// Open the calling session's PostgreSQL connection, where SqlClient would connect to the
        /// server the string names.
        /// </summary>
        public SqlConnection(string connectionString) { }
        public void Open() => Pg = Session.Current?.Pg
            ?? throw new InvalidOperationException("The context connection is only available in code that SQL Server runs.");
        public void Close() => Pg = null;
    }

    public sealed class SqlParameterCollection
    {
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>();
        public void AddWithValue(string parameterName, object value) => Values[parameterName.TrimStart('@')] = value;
    }

    public sealed class SqlCommand : IDisposable
    {
        public SqlCommand(string cmdText, SqlConnection connection)
        {
            CommandText = cmdText;
            Connection = connection;
        }
        public string CommandText { get; set; }
        public SqlConnection Connection { get; set; }
        public SqlParameterCollection Parameters { get; } = new SqlParameterCollection();

        public int ExecuteNonQuery() => Run(c => c.ExecuteNonQuery());
        public SqlDataReader ExecuteReader() => Run(c => new SqlDataReader(c.ExecuteReader()));

        private T Run<T>(Func<NpgsqlCommand, T> execute)
        {
            var command = new NpgsqlCommand(CommandText, Connection.Pg);
            foreach (var p in Parameters.Values)
                command.Parameters.AddWithValue(p.Key, Host.Clr(p.Value) ?? DBNull.Value);
            try { return execute(command); }
            catch (PostgresException e) { throw new SqlException(e.MessageText, e); }
        }
        public void Dispose() { }
    }

    public sealed class SqlDataReader
    {
        private readonly NpgsqlDataReader reader;
        internal SqlDataReader(NpgsqlDataReader reader) => this.reader = reader;
        public bool Read() => reader.Read();
        public object this[int i] => reader[i];
        public object this[string name] => reader[name];
        public void Close() => reader.Close();
    }
}
