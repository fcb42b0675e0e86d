// Stand-in for SQL Server Management Objects (Microsoft.SqlServer.Management.Smo and .Common):
// only what the database browsers call, read from PostgreSQL's catalog through Npgsql.
// PostgreSQL's system schemas show under SQL Server's names (information_schema as
// INFORMATION_SCHEMA, pg_catalog as sys). Where PostgreSQL is comes from the setting WAWI_SMO_PG.
using System;
using System.Collections.Generic;
using System.Linq;
using Npgsql;

namespace Microsoft.SqlServer.Management.Common
{
    public class ServerConnection
    {
        public string ServerInstance { get; set; }
        public bool LoginSecure { get; set; }
    }
}

namespace Microsoft.SqlServer.Management.Smo
{
    using Microsoft.SqlServer.Management.Common;

    public class Server
    {
        internal static readonly string Pg =
            Environment.GetEnvironmentVariable("WAWI_SMO_PG") ?? "Host=127.0.0.1;Username=postgres;Password=postgres;Database=postgres";

        /// <summary>
        /// The connection is ignored: unlike SMO, which talks to the instance named in
        /// ServerConnection, this stub always reads the server in Pg.
        /// </summary>
        public Server(ServerConnection connection) { }

        /// <summary>
        /// Each read of Databases queries again and builds new Database objects, while SMO keeps
        /// one collection per Server.
        /// </summary>
        public DatabaseCollection Databases => new DatabaseCollection(
            Query(Pg, "SELECT datname FROM pg_database WHERE NOT datistemplate ORDER BY datname")
                .Select(r => new Database((string)r[0])));

        internal static List<object[]> Query(string connection, string sql)
        {
            var rows = new List<object[]>();
            using (var con = new NpgsqlConnection(connection))
            {
                con.Open();
                using (var reader = new NpgsqlCommand(sql, con).ExecuteReader())
                    while (reader.Read())
                    {
                        var row = new object[reader.FieldCount];
                        reader.GetValues(row);
                        rows.Add(row);
                    }
            }
            return rows;
        }
    }

    public class DatabaseCollection : List<Database>
    {
        internal DatabaseCollection(IEnumerable<Database> databases) : base(databases) { }
        public Database this[string name] => this.FirstOrDefault(d => d.Name == name);
    }

    public class Database
    {
        internal Database(string name) { Name = name; }
        public string Name { get; }

        List<object[]> Query(string sql) =>
            Server.Query(new NpgsqlConnectionStringBuilder(Server.Pg) { Database = Name }.ConnectionString, sql);

        static string Schema(object name) =>
            (string)name == "information_schema" ? "INFORMATION_SCHEMA" : (string)name == "pg_catalog" ? "sys" : (string)name;

        /// <summary>
        /// Unlike SMO's Table, this Table has no Schema, so same-named tables in two schemas come
        /// out as two entries with equal names.
        /// </summary>
        public List<Table> Tables => Query(
            "SELECT c.table_schema, c.table_name, c.column_name, c.data_type FROM information_schema.columns c " +
            "JOIN information_schema.tables t USING (table_schema, table_name) WHERE t.table_type = 'BASE TABLE' " +
            "AND c.table_schema NOT IN ('pg_catalog', 'information_schema') ORDER BY 1, 2, c.ordinal_position")
            .GroupBy(r => ((string)r[0], (string)r[1]))
            .Select(g => new Table { Name = g.Key.Item2, Columns = g.Select(r => new Column { Name = (string)r[2], DataType = new DataType((string)r[3]) }).ToList() })
            .ToList();

        public List<View> Views => Query("SELECT table_schema, table_name FROM information_schema.views ORDER BY 1, 2")
            .Select(r => new View { Schema = Schema(r[0]), Name = (string)r[1] }).ToList();

        public List<StoredProcedure> StoredProcedures => Query(
            "SELECT n.nspname, p.proname FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace WHERE p.prokind = 'p' ORDER BY 1, 2")
            .Select(r => new StoredProcedure { Schema = Schema(r[0]), Name = (string)r[1] }).ToList();
    }

    public class Table
    {
        public string Name { get; internal set; }
        public List<Column> Columns { get; internal set; }
    }

    public class Column
    {
        public string Name { get; internal set; }
        public DataType DataType { get; internal set; }
    }

    public class DataType
    {
        internal DataType(string name) => Name = name;
        public string Name { get; }
        public override string ToString() => Name;
    }

    public class View
    {
        public string Name { get; internal set; }
        public string Schema { get; internal set; }
    }

    public class StoredProcedure
    {
        public string Name { get; internal set; }
        public string Schema { get; internal set; }
    }
}
