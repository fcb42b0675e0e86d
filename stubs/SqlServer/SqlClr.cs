// Stand-in for SQL Server's in-process API of SQL CLR code (Microsoft.SqlServer.Server in
// System.Data): SqlContext.Pipe, SqlDataRecord, SqlMetaData and the procedure and trigger
// attributes. The pipe writes to the session that runs the code.
using System;
using System.Data;
using SqlServerStandIn;

namespace Microsoft.SqlServer.Server
{
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class SqlProcedureAttribute : Attribute { }

    [AttributeUsage(AttributeTargets.Method)]
    public sealed class SqlTriggerAttribute : Attribute
    {
        public string Name { get; set; }
        public string Target { get; set; }
        public string Event { get; set; }
    }

    public sealed class SqlMetaData
    {
        public SqlMetaData(string name, SqlDbType dbType)
        {
            Name = name;
            SqlDbType = dbType;
        }
        /// <summary>
        /// maxLength is dropped; the library's SqlMetaData keeps it as MaxLength.
        /// </summary>
        public SqlMetaData(string name, SqlDbType dbType, long maxLength) : this(name, dbType) { }
        public string Name { get; }
        public SqlDbType SqlDbType { get; }
    }

    public class SqlDataRecord
    {
        internal readonly SqlMetaData[] Meta;
        internal readonly object[] Values;
        public SqlDataRecord(params SqlMetaData[] metaData)
        {
            Meta = metaData;
            Values = new object[metaData.Length];
        }
        /// <summary>
        /// Values are stored unchecked, where SqlDataRecord rejects one that does not suit the
        /// column's type.
        /// </summary>
        public void SetValue(int ordinal, object value) => Values[ordinal] = value;
    }

    public sealed class SqlPipe
    {
        private readonly IResults output;
        internal SqlPipe(IResults output) => this.output = output;
        public void Send(string message) => output.Message(message);
        public void SendResultsStart(SqlDataRecord record) => output.Columns(record.Meta);
        public void SendResultsRow(SqlDataRecord record) => output.Row((object[])record.Values.Clone());
        public void SendResultsEnd() => output.End();
    }

    public sealed class SqlContext
    {
        public static SqlPipe Pipe => Session.Current == null ? null : new SqlPipe(Session.Current.Out);
    }
}
