// Stand-in for SQL Server's network side: a TDS 7.4 endpoint on 127.0.0.1 for
// System.Data.SqlClient (PRELOGIN without encryption, LOGIN7 with a SQL login, SQL batch and
// RPC sp_executesql). It runs the statements as the command line does and answers with result
// sets, messages, output parameters, return status and errors.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.SqlServer.Server;

namespace SqlServerStandIn
{
    public class Tds : IResults
    {
        private readonly MemoryStream buffer = new MemoryStream();
        private readonly BinaryWriter w;
        private SqlMetaData[] columns;
        private long rows;
        private bool error;
        private byte doneToken = 0xFD;

        private Tds() => w = new BinaryWriter(buffer, Encoding.Unicode);

        public static void Listen(int port)
        {
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine($"TDS: 127.0.0.1:{port}");
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        static void Serve(TcpClient client)
        {
            Session session = null;
            try
            {
                using var stream = client.GetStream();
                while (Receive(stream) is (byte type, byte[] message))
                {
                    var answer = new Tds();
                    if (type == 0x12) answer.PreLogin();
                    else if (type == 0x10) session = answer.Login();
                    else if (type == 0x01) answer.Batch(session, message);
                    else if (type == 0x03) answer.Rpc(session, message);
                    else answer.Done(0xFD, 0, 0);
                    Send(stream, answer.buffer.ToArray());
                }
            }
            catch (Exception e) { Console.WriteLine($"TDS: {e.Message}"); }
            finally
            {
                session?.Dispose();
                client.Close();
            }
        }

        /// <summary>One message: the packets up to the one marked end of message.</summary>
        static (byte, byte[])? Receive(Stream s)
        {
            var message = new MemoryStream();
            var header = new byte[8];
            byte type;
            do
            {
                if (!Fill(s, header)) return null;
                type = header[0];
                var body = new byte[(header[2] << 8 | header[3]) - 8];
                if (!Fill(s, body)) return null;
                message.Write(body);
            } while ((header[1] & 1) == 0);
            return (type, message.ToArray());
        }

        static bool Fill(Stream s, byte[] b)
        {
            for (int n = 0, r; n < b.Length; n += r)
                if ((r = s.Read(b, n, b.Length - n)) == 0) return false;
            return true;
        }

        static void Send(Stream s, byte[] data)
        {
            const int size = 4096 - 8;
            byte id = 1;
            for (int at = 0; at < data.Length || at == 0; at += size)
            {
                var n = Math.Min(size, data.Length - at);
                var last = at + n >= data.Length;
                s.Write(new byte[] { 0x04, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0x33, id++, 0 });
                s.Write(data, at, n);
                if (last) break;
            }
        }

        void PreLogin()
        {
            // VERSION, ENCRYPTION (not supported), INSTOPT, MARS (off)
            var options = new (byte token, byte[] data)[] { (0, new byte[] { 12, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (4, new byte[] { 0 }) };
            var offset = options.Length * 5 + 1;
            foreach (var o in options)
            {
                w.Write(o.token);
                w.Write(BigEndian(offset));
                w.Write(BigEndian(o.data.Length));
                offset += o.data.Length;
            }
            w.Write((byte)0xFF);
            foreach (var o in options) w.Write(o.data);
        }

        static byte[] BigEndian(int v) => new[] { (byte)(v >> 8), (byte)v };

        /// <summary>
        /// The LOGIN7 message is not read: any login and password are accepted and the database is
        /// always wawi, whereas SQL Server checks the login and uses the database it asks for.
        /// </summary>
        Session Login()
        {
            var database = Encoding.Unicode.GetBytes("wawi");
            w.Write((byte)0xE3); w.Write((ushort)(3 + database.Length)); w.Write((byte)1);
            w.Write((byte)4); w.Write(database); w.Write((byte)0);
            // collation Latin1_General_CI_AS, which clients send with their string parameters
            w.Write((byte)0xE3); w.Write((ushort)8); w.Write((byte)7);
            w.Write((byte)5); w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); w.Write((byte)0);
            var name = "Microsoft SQL Server";
            w.Write((byte)0xAD); w.Write((ushort)(10 + name.Length * 2)); w.Write((byte)1);
            w.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(name); w.Write(new byte[] { 12, 0, 0x07, 0xD0 });
            Done(0xFD, 0, 0);
            return new Session(this);
        }

        void Batch(Session session, byte[] message)
        {
            var headers = BitConverter.ToInt32(message, 0);
            // The whole batch text goes to the host as one statement, so a batch of several
            // statements is not split into them as SQL Server would split it.
            Run(session, Encoding.Unicode.GetString(message, headers, message.Length - headers), new Dictionary<string, object>());
            Done(0xFD, (ushort)(error ? 2 : 0), 0);
        }

        /// <summary>RPC sp_executesql: the statement, the parameter declarations, then the parameters.</summary>
        void Rpc(Session session, byte[] message)
        {
            var r = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
            r.BaseStream.Position = r.ReadInt32();
            if (r.ReadUInt16() != 0xFFFF || r.ReadUInt16() != 10)
                throw new IOException("Only sp_executesql is served.");
            r.ReadUInt16();
            var parameters = new List<(string name, bool output, SqlMetaData type, object value)>();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                var name = new string(r.ReadChars(r.ReadByte()));
                var output = (r.ReadByte() & 1) == 1;
                var (type, value) = ReadValue(r);
                parameters.Add((name, output, type, value));
            }
            var vars = parameters.Skip(2).ToDictionary(p => p.name, p => p.value, StringComparer.OrdinalIgnoreCase);
            doneToken = 0xFF;
            Run(session, (string)parameters[0].value, vars);
            for (int i = 2; i < parameters.Count; i++)
            {
                if (!parameters[i].output) continue;
                w.Write((byte)0xAC); w.Write((ushort)i); BVarChar(parameters[i].name); w.Write((byte)1);
                w.Write(0); w.Write((ushort)1); TypeInfo(parameters[i].type); Value(parameters[i].type, vars[parameters[i].name]);
            }
            Done(0xFE, (ushort)(error ? 2 : 0), 0);
        }

        void Run(Session session, string sql, Dictionary<string, object> vars)
        {
            session.Out = this;
            session.Execute(sql, vars);
        }

        static (SqlMetaData, object) ReadValue(BinaryReader r)
        {
            var type = r.ReadByte();
            if (type == 0x26 || type == 0x68 || type == 0x6D)
            {
                var size = r.ReadByte();
                var meta = new SqlMetaData("", type == 0x68 ? SqlDbType.Bit : type == 0x6D ? SqlDbType.Float
                    : size == 1 ? SqlDbType.TinyInt : size == 2 ? SqlDbType.SmallInt : size == 4 ? SqlDbType.Int : SqlDbType.BigInt);
                var length = r.ReadByte();
                object value = length == 0 ? null : meta.SqlDbType switch
                {
                    SqlDbType.Bit => r.ReadByte() != 0,
                    SqlDbType.TinyInt => r.ReadByte(),
                    SqlDbType.SmallInt => r.ReadInt16(),
                    SqlDbType.Int => r.ReadInt32(),
                    SqlDbType.BigInt => r.ReadInt64(),
                    _ => length == 4 ? r.ReadSingle() : r.ReadDouble(),
                };
                return (meta, value);
            }
            // A parameter of any other type, such as decimal or datetime, throws IOException,
            // which reaches Serve's catch and closes the connection; SQL Server accepts these
            // types.
            if (type != 0xE7 && type != 0xA7)
                throw new IOException($"Parameter type 0x{type:X2} is not served.");
            var max = r.ReadUInt16();
            r.ReadBytes(5);
            byte[] data;
            if (max == 0xFFFF)
            {
                if (r.ReadUInt64() == ulong.MaxValue) data = null;
                else
                {
                    var all = new MemoryStream();
                    for (int chunk; (chunk = r.ReadInt32()) != 0;) all.Write(r.ReadBytes(chunk));
                    data = all.ToArray();
                }
            }
            else
            {
                var length = r.ReadUInt16();
                data = length == 0xFFFF ? null : r.ReadBytes(length);
            }
            var text = data == null ? null : type == 0xE7 ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
            return (new SqlMetaData("", SqlDbType.NVarChar), text);
        }

        void BVarChar(string s) { w.Write((byte)s.Length); w.Write(Encoding.Unicode.GetBytes(s)); }

        void TypeInfo(SqlMetaData c)
        {
            switch (c.SqlDbType)
            {
                case SqlDbType.Bit: w.Write((byte)0x68); w.Write((byte)1); break;
                case SqlDbType.Float: w.Write((byte)0x6D); w.Write((byte)8); break;
                case SqlDbType.TinyInt: case SqlDbType.SmallInt: case SqlDbType.Int: case SqlDbType.BigInt:
                    w.Write((byte)0x26); w.Write(Size(c.SqlDbType)); break;
                default:
                    w.Write((byte)0xE7); w.Write((ushort)8000); w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); break;
            }
        }

        static byte Size(SqlDbType t) => t switch { SqlDbType.TinyInt => 1, SqlDbType.SmallInt => 2, SqlDbType.Int => 4, _ => 8 };

        void Value(SqlMetaData c, object v)
        {
            v = Host.Clr(v);
            if (v is DBNull) v = null;
            switch (c.SqlDbType)
            {
                case SqlDbType.Bit: w.Write((byte)(v == null ? 0 : 1)); if (v != null) w.Write(Convert.ToBoolean(v)); break;
                case SqlDbType.Float: w.Write((byte)(v == null ? 0 : 8)); if (v != null) w.Write(Convert.ToDouble(v)); break;
                case SqlDbType.TinyInt: case SqlDbType.SmallInt: case SqlDbType.Int: case SqlDbType.BigInt:
                    var size = Size(c.SqlDbType);
                    w.Write((byte)(v == null ? 0 : size));
                    if (v != null) w.Write(BitConverter.GetBytes(Convert.ToInt64(v)), 0, size);
                    break;
                default:
                    if (v == null) { w.Write((ushort)0xFFFF); break; }
                    // Text longer than 8000 bytes of UTF-16 is cut there, since every text column
                    // goes out as nvarchar(8000); SQL Server sends nvarchar(max) values whole.
                    var bytes = Encoding.Unicode.GetBytes(TextResults.Text(v));
                    w.Write((ushort)Math.Min(bytes.Length, 8000)); w.Write(bytes, 0, Math.Min(bytes.Length, 8000));
                    break;
            }
        }

        void Done(byte token, ushort status, long count)
        {
            w.Write(token); w.Write(status); w.Write((ushort)0xC1); w.Write(count);
        }

        public void Columns(SqlMetaData[] c)
        {
            columns = c;
            rows = 0;
            w.Write((byte)0x81); w.Write((ushort)c.Length);
            foreach (var column in c)
            {
                w.Write(0); w.Write((ushort)1); TypeInfo(column); BVarChar(column.Name);
            }
        }

        public void Row(object[] values)
        {
            rows++;
            w.Write((byte)0xD1);
            for (int i = 0; i < columns.Length; i++) Value(columns[i], values[i]);
        }

        public void End() => Done(doneToken, 0x11, rows);

        public void Message(string text) => Info(0xAB, 0, 0, text);

        public void Return(int status) { w.Write((byte)0x79); w.Write(status); }

        public void Error(string text)
        {
            error = true;
            // Every error goes out as number 50000 at severity 16, whatever the failure, while SQL
            // Server reports each error's own number and severity.
            Info(0xAA, 50000, 16, text);
        }

        void Info(byte token, int number, byte severity, string text)
        {
            var server = Environment.MachineName;
            w.Write(token); w.Write((ushort)(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4));
            w.Write(number); w.Write((byte)1); w.Write(severity);
            w.Write((ushort)text.Length); w.Write(Encoding.Unicode.GetBytes(text)); BVarChar(server); w.Write((byte)0); w.Write(0);
        }
    }
}
