// Stand-in for SQL Server 2014 as the host of the SQL CLR parts: it loads their assemblies,
// registers their procedures, functions, aggregates and triggers under dbo (as CREATE ASSEMBLY
// and CREATE ... EXTERNAL NAME do), runs statements on PostgreSQL and prints what they answer.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlTypes;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Transactions;
using Microsoft.SqlServer.Server;
using Npgsql;

namespace SqlServerStandIn
{
    /// <summary>What a statement answers: result sets, messages, return status and errors.</summary>
    public interface IResults
    {
        void Columns(SqlMetaData[] columns);
        void Row(object[] values);
        void End();
        void Message(string text);
        void Return(int status);
        void Error(string text);
    }

    /// <summary>Prints the answers as text, the way the command line shows them.</summary>
    public class TextResults : IResults
    {
        private readonly TextWriter w;
        private int rows;
        public TextResults(TextWriter writer) => w = writer;
        public void Columns(SqlMetaData[] columns) { rows = 0; w.WriteLine(string.Join("\t", columns.Select(c => c.Name))); }
        public void Row(object[] values) { rows++; w.WriteLine(string.Join("\t", values.Select(Text))); }
        public void End() => w.WriteLine($"({rows} Zeile(n) betroffen)");
        public void Message(string text) => w.WriteLine(text);
        public void Return(int status) => w.WriteLine($"Rückgabewert: {status}");
        public void Error(string text) => w.WriteLine($"Fehler: {text}");
        public static string Text(object v) => v == null || v is DBNull ? "NULL" : Convert.ToString(v, CultureInfo.CurrentCulture);
    }

    /// <summary>One client's session: its PostgreSQL connection and where its answers go.</summary>
    public sealed class Session : IDisposable
    {
        [ThreadStatic] public static Session Current;
        public readonly NpgsqlConnection Pg;
        public IResults Out;

        public Session(IResults output)
        {
            Out = output;
            Pg = new NpgsqlConnection(Host.PgConnectionString);
            Pg.Open();
            new NpgsqlCommand("CREATE SCHEMA IF NOT EXISTS dbo", Pg).ExecuteNonQuery();
        }

        /// <summary>Runs one statement; OUTPUT arguments write their values back into vars.</summary>
        public void Execute(string sql, IDictionary<string, object> vars)
        {
            Current = this;
            try { Host.Execute(this, sql.Trim().TrimEnd(';').Trim(), vars); }
            catch (Exception e) { Out.Error((e is TargetInvocationException && e.InnerException != null ? e.InnerException : e).Message); }
            finally { Current = null; }
        }

        public void Dispose() => Pg.Dispose();
    }

    public static class Host
    {
        public static string PgConnectionString =
            Environment.GetEnvironmentVariable("WAWI_PG") ?? "Host=127.0.0.1;Username=postgres;Password=postgres;Database=wawi";

        static readonly Dictionary<string, MethodInfo> procedures = new(StringComparer.OrdinalIgnoreCase);
        static readonly Dictionary<string, MethodInfo> functions = new(StringComparer.OrdinalIgnoreCase);
        static readonly Dictionary<string, Type> aggregates = new(StringComparer.OrdinalIgnoreCase);
        static readonly Dictionary<string, List<MethodInfo>> triggers = new(StringComparer.OrdinalIgnoreCase);

        /// <summary>What CREATE ASSEMBLY and CREATE PROCEDURE / FUNCTION / AGGREGATE / TRIGGER do.</summary>
        public static void Register(Assembly assembly)
        {
            foreach (var type in assembly.GetTypes())
            {
                if (type.IsDefined(typeof(SqlUserDefinedAggregateAttribute)))
                    aggregates["dbo." + type.Name] = type;
                foreach (var m in type.GetMethods(BindingFlags.Public | BindingFlags.Static))
                {
                    // Each procedure and function takes its method's name, and each aggregate its
                    // type's name, always under dbo, whereas SQL Server registers them under the
                    // name CREATE ... EXTERNAL NAME gives.
                    if (m.IsDefined(typeof(SqlProcedureAttribute))) procedures["dbo." + m.Name] = m;
                    if (m.IsDefined(typeof(SqlFunctionAttribute))) functions["dbo." + m.Name] = m;
                    // Event is not read: every trigger with a Target runs on INSERT into that
                    // table, whereas SQL Server fires a trigger only for the table and events its
                    // CREATE TRIGGER names.
                    var trigger = m.GetCustomAttribute<SqlTriggerAttribute>();
                    if (trigger != null)
                    {
                        var table = Name(trigger.Target);
                        if (!triggers.ContainsKey(table)) triggers[table] = new List<MethodInfo>();
                        triggers[table].Add(m);
                    }
                }
            }
        }

        static string Name(string name)
        {
            name = name.Replace("[", "").Replace("]", "");
            return name.Contains('.') ? name : "dbo." + name;
        }

        static readonly Regex exec = new(@"^EXEC(?:UTE)?\s+([\w.\[\]]+)\s*(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        static readonly Regex select = new(@"^SELECT\s+([\w.\[\]]+)\s*\((.*?)\)\s*(?:FROM\s+(.+))?$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        static readonly Regex insert = new(@"^INSERT\s+INTO\s+([\w.\[\]]+)", RegexOptions.IgnoreCase);

        internal static void Execute(Session s, string sql, IDictionary<string, object> vars)
        {
            Match m;
            if ((m = exec.Match(sql)).Success)
            {
                // Only procedures loaded by Register can be executed; EXEC of any other name,
                // including a procedure defined in PostgreSQL, fails as not found.
                if (!procedures.TryGetValue(Name(m.Groups[1].Value), out var proc))
                    throw new InvalidOperationException($"Die gespeicherte Prozedur '{m.Groups[1].Value}' wurde nicht gefunden.");
                var result = Call(proc, Arguments(m.Groups[2].Value), vars);
                s.Out.Return(result is INullable ? Convert.ToInt32(Clr(result)) : 0);
            }
            else if ((m = select.Match(sql)).Success && functions.TryGetValue(Name(m.Groups[1].Value), out var fn) && !m.Groups[3].Success)
            {
                Single(s, Call(fn, Arguments(m.Groups[2].Value), vars));
            }
            else if (m.Success && aggregates.TryGetValue(Name(m.Groups[1].Value), out var agg))
            {
                Single(s, Aggregate(s, agg, $"SELECT {m.Groups[2].Value} FROM {m.Groups[3].Value}"));
            }
            else if ((m = insert.Match(sql)).Success && triggers.TryGetValue(Name(m.Groups[1].Value), out var list))
            {
                Insert(s, Name(m.Groups[1].Value), sql, list);
            }
            else
            {
                Pass(s, sql, vars);
            }
        }

        /// <summary>A function's value as a one-row result set without a column name.</summary>
        static void Single(Session s, object value)
        {
            value = Clr(value);
            s.Out.Columns(new[] { new SqlMetaData("", Type(value?.GetType())) });
            s.Out.Row(new[] { value });
            s.Out.End();
        }

        /// <summary>SQL Server's part of an aggregate: Init, Accumulate per row, Merge of a second
        /// partial state that went through Write and Read, Terminate.</summary>
        static object Aggregate(Session s, Type type, string query)
        {
            var values = new List<object>();
            using (var r = new NpgsqlCommand(query, s.Pg).ExecuteReader())
                while (r.Read()) values.Add(r[0]);
            var accumulate = type.GetMethod("Accumulate");
            var parameter = accumulate.GetParameters()[0].ParameterType;
            object first = Activator.CreateInstance(type), second = Activator.CreateInstance(type);
            type.GetMethod("Init").Invoke(first, null);
            type.GetMethod("Init").Invoke(second, null);
            // Rows are always split, 5 values giving 3 to the first instance and 2 to the second,
            // and always merged through Write and Read; SQL Server may use one instance and never
            // call Merge.
            for (int i = 0; i < values.Count; i++)
                accumulate.Invoke(i < (values.Count + 1) / 2 ? first : second, new[] { Sql(values[i], parameter) });
            var stream = new MemoryStream();
            ((IBinarySerialize)second).Write(new BinaryWriter(stream));
            stream.Position = 0;
            object copy = Activator.CreateInstance(type);
            ((IBinarySerialize)copy).Read(new BinaryReader(stream));
            type.GetMethod("Merge").Invoke(first, new[] { copy });
            return type.GetMethod("Terminate").Invoke(first, null);
        }

        /// <summary>INSERT into a table with FOR INSERT triggers: the new rows stand in `inserted`,
        /// and the triggers run in an ambient transaction whose rollback undoes the insert.</summary>
        static void Insert(Session s, string table, string sql, List<MethodInfo> list)
        {
            using var tx = s.Pg.BeginTransaction();
            new NpgsqlCommand($"CREATE TEMP TABLE inserted (LIKE {table}) ON COMMIT DROP", s.Pg, tx).ExecuteNonQuery();
            var count = new NpgsqlCommand($"WITH i AS ({sql} RETURNING *) INSERT INTO inserted SELECT * FROM i", s.Pg, tx).ExecuteNonQuery();
            using var ambient = new CommittableTransaction();
            Transaction.Current = ambient;
            try { foreach (var trigger in list) trigger.Invoke(null, null); }
            finally { Transaction.Current = null; }
            if (ambient.TransactionInformation.Status == TransactionStatus.Aborted)
            {
                tx.Rollback();
                throw new InvalidOperationException("Die Transaktion endete im Trigger. Der Batch wurde abgebrochen.");
            }
            tx.Commit();
            s.Out.Message($"({count} Zeile(n) betroffen)");
        }

        /// <summary>Any other statement goes to PostgreSQL as it is.</summary>
        static void Pass(Session s, string sql, IDictionary<string, object> vars)
        {
            var command = new NpgsqlCommand(sql, s.Pg);
            foreach (var v in vars) command.Parameters.AddWithValue(v.Key.TrimStart('@'), v.Value ?? DBNull.Value);
            using var r = command.ExecuteReader();
            if (r.FieldCount == 0)
            {
                if (r.RecordsAffected >= 0) s.Out.Message($"({r.RecordsAffected} Zeile(n) betroffen)");
                return;
            }
            s.Out.Columns(Enumerable.Range(0, r.FieldCount).Select(i => new SqlMetaData(r.GetName(i), Type(r.GetFieldType(i)))).ToArray());
            while (r.Read())
            {
                var row = new object[r.FieldCount];
                r.GetValues(row);
                s.Out.Row(row);
            }
            s.Out.End();
        }

        /// <summary>
        /// decimal always shows as money, and every type not listed, such as DateTime or Single, as
        /// nvarchar, where SQL Server keeps each column's declared type.
        /// </summary>
        static SqlDbType Type(Type t) =>
            t == typeof(int) ? SqlDbType.Int : t == typeof(short) ? SqlDbType.SmallInt : t == typeof(byte) ? SqlDbType.TinyInt :
            t == typeof(long) ? SqlDbType.BigInt : t == typeof(bool) ? SqlDbType.Bit : t == typeof(double) ? SqlDbType.Float :
            t == typeof(decimal) ? SqlDbType.Money : SqlDbType.NVarChar;

        /// <summary>An argument: a literal or an @variable, OUTPUT when it takes a value back.</summary>
        record Argument(object Value, string Variable, bool Output);

        static readonly Regex argument = new(@"\s*(N?'(?:[^']|'')*'|[^,]+?)\s*(?:,|$)", RegexOptions.Singleline);

        static List<Argument> Arguments(string text)
        {
            var list = new List<Argument>();
            foreach (Match m in argument.Matches(text.Trim()))
            {
                var a = m.Groups[1].Value.Trim();
                if (a.Length == 0) continue;
                var plain = Regex.Replace(a, @"\s+OUT(PUT)?$", "", RegexOptions.IgnoreCase);
                var output = plain != a;
                a = plain;
                // A named argument such as @menge = 5 starts with @ and is taken as a variable of
                // that whole name, which is not found, so the parameter gets NULL; SQL Server
                // binds it by name.
                if (a.StartsWith("@")) list.Add(new Argument(null, a, output));
                else if (a.EndsWith("'")) list.Add(new Argument(a.Substring(a.IndexOf('\'') + 1, a.Length - a.IndexOf('\'') - 2).Replace("''", "'"), null, output));
                else if (a.Equals("NULL", StringComparison.OrdinalIgnoreCase)) list.Add(new Argument(null, null, output));
                else list.Add(new Argument(decimal.Parse(a, CultureInfo.InvariantCulture), null, output));
            }
            return list;
        }

        static object Call(MethodInfo method, List<Argument> arguments, IDictionary<string, object> vars)
        {
            var parameters = method.GetParameters();
            if (arguments.Count != parameters.Length)
                throw new ArgumentException($"{method.Name} erwartet {parameters.Length} Parameter.");
            var values = new object[parameters.Length];
            for (int i = 0; i < values.Length; i++)
            {
                var a = arguments[i];
                var value = a.Variable != null && vars.TryGetValue(a.Variable, out var v) ? v : a.Value;
                values[i] = Sql(value, parameters[i].ParameterType.IsByRef ? parameters[i].ParameterType.GetElementType() : parameters[i].ParameterType);
            }
            var result = method.Invoke(null, values);
            for (int i = 0; i < values.Length; i++)
                if (arguments[i].Output && arguments[i].Variable != null && parameters[i].ParameterType.IsByRef)
                    vars[arguments[i].Variable] = Clr(values[i]);
            return result;
        }

        /// <summary>A plain value as the SqlType that a parameter asks for (NULL as its Null).</summary>
        public static object Sql(object value, Type type)
        {
            if (!typeof(INullable).IsAssignableFrom(type)) return value;
            if (value == null || value is DBNull) return type.GetField("Null").GetValue(null);
            var plain = type.GetProperty("Value").PropertyType;
            return Activator.CreateInstance(type, Convert.ChangeType(value, plain, CultureInfo.InvariantCulture));
        }

        /// <summary>A SqlType as a plain value (NULL as null); a tinyint goes to PostgreSQL as smallint.</summary>
        public static object Clr(object value)
        {
            if (value is INullable n) value = n.IsNull ? null : value.GetType().GetProperty("Value").GetValue(value);
            return value is byte b ? (short)b : value;
        }

        public static void Main(string[] args)
        {
            using var session = new Session(new TextResults(Console.Out));
            var statements = new List<string>();
            foreach (var arg in args)
            {
                if (arg.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)) Register(Assembly.LoadFrom(Path.GetFullPath(arg)));
                else if (arg.EndsWith(".sql", StringComparison.OrdinalIgnoreCase)) statements.AddRange(File.ReadAllLines(arg));
                else statements.Add(arg);
            }
            if (statements.Count > 0)
            {
                Run(session, statements);
                return;
            }
            var port = int.Parse(Environment.GetEnvironmentVariable("WAWI_TDS_PORT") ?? "1433");
            new Thread(() => Tds.Listen(port)) { IsBackground = true }.Start();
            string line;
            while ((line = Console.ReadLine()) != null) Run(session, new[] { line });
            Thread.Sleep(Timeout.Infinite);
        }

        /// <summary>Runs statements one a line, as sqlcmd does, and prints the OUTPUT variables.</summary>
        public static void Run(Session session, IEnumerable<string> statements)
        {
            // Each line runs alone and GO lines are dropped, while sqlcmd sends the lines up to GO
            // as one batch, so a variable does not outlive its line.
            foreach (var statement in statements.Where(l => l.Trim().Length > 0 && !l.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase)))
            {
                var vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                session.Execute(statement, vars);
                foreach (var v in vars) session.Out.Message($"{v.Key} = {TextResults.Text(v.Value)}");
            }
        }
    }
}
