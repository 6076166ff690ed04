// Stand-in for the SQL Server that holds tblDocument, which can't be had here: a small TDS 7.4 server
// on 127.0.0.1 that Microsoft.Data.SqlClient talks to unchanged (Encrypt=false, any SQL login). It
// answers prelogin (no encryption), login7, SQL batches and RPCs (sp_executesql and the stored
// procedures of the schema file) and hands the SQL on to SQLite through Database.
// Usage: SqlServer <port, 0 picks a free one> <database file> <schema file>
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 3)
            {
                Console.Error.WriteLine("usage: SqlServer <port> <database file> <schema file>");
                return 2;
            }
            var database = new Database(args[1], args[2]);
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            listener.Start();
            Console.WriteLine($"listening on 127.0.0.1:{((IPEndPoint)listener.LocalEndpoint).Port}");
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => new TdsSession(client, database).Run()) { IsBackground = true }.Start();
            }
        }
    }

    /// <summary>One client connection: reads TDS messages and writes the token streams back.</summary>
    public class TdsSession
    {
        private const byte Sql = 0x01, Rpc = 0x03, Reply = 0x04, Attention = 0x06, Login = 0x10, PreLogin = 0x12;
        private const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttn = 0x20;
        private static readonly byte[] _collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        private readonly TcpClient _client;
        private readonly NetworkStream _stream;
        private readonly Database _database;
        private int _packetSize = 4096;
        private MemoryStream _out;
        private BinaryWriter _w;

        public TdsSession(TcpClient client, Database database)
        {
            _client = client;
            _stream = client.GetStream();
            _database = database;
        }

        public void Run()
        {
            using (_client)
            using (Database.Session session = _database.Open())
            {
                try
                {
                    byte type;
                    byte[] message;
                    while ((message = ReadMessage(out type)) != null)
                    {
                        _out = new MemoryStream();
                        _w = new BinaryWriter(_out, Encoding.Unicode);
                        switch (type)
                        {
                            case PreLogin: WritePreLogin(); break;
                            case Login: WriteLoginAck(message); break;
                            case Sql: RunBatch(session, message); break;
                            case Rpc: RunRpc(session, message); break;
                            // Each batch runs to its end before the next message is read, so an
                            // attention only gets its acknowledgement; SQL Server would cancel the
                            // running request.
                            case Attention: Done(0xFD, DoneAttn, 0, 0); break;
                            default:
                                Error($"TDS message type 0x{type:X2} is not supported.");
                                Done(0xFD, DoneError, 0, 0);
                                break;
                        }
                        Send();
                    }
                }
                catch (Exception)
                {
                    // a dropped or garbled connection ends this session only
                }
            }
        }

        private byte[] ReadMessage(out byte type)
        {
            type = 0;
            var body = new MemoryStream();
            var header = new byte[8];
            do
            {
                if (!ReadFully(header)) return null;
                type = header[0];
                var part = new byte[((header[2] << 8) | header[3]) - 8];
                if (!ReadFully(part)) return null;
                body.Write(part);
            } while ((header[1] & 0x01) == 0);
            return body.ToArray();
        }

        private bool ReadFully(byte[] buffer)
        {
            int read = 0;
            while (read < buffer.Length)
            {
                int n = _stream.Read(buffer, read, buffer.Length - read);
                if (n == 0) return false;
                read += n;
            }
            return true;
        }

        private void Send()
        {
            byte[] data = _out.ToArray();
            int chunk = _packetSize - 8, offset = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(chunk, data.Length - offset);
                bool last = offset + n == data.Length;
                var packet = new byte[n + 8];
                packet[0] = Reply;
                packet[1] = (byte)(last ? 0x01 : 0x00);
                packet[2] = (byte)((n + 8) >> 8);
                packet[3] = (byte)(n + 8);
                packet[6] = id++;
                Array.Copy(data, offset, packet, 8, n);
                _stream.Write(packet);
                offset += n;
            } while (offset < data.Length);
        }

        private void WritePreLogin()
        {
            // VERSION, ENCRYPTION (2 = not supported, so nothing is encrypted), INSTOPT, MARS (off)
            byte[][] options = { new byte[] { 16, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[] { 0 } };
            byte[] ids = { 0x00, 0x01, 0x02, 0x04 };
            int offset = options.Length * 5 + 1;
            for (int i = 0; i < options.Length; i++)
            {
                _w.Write(ids[i]);
                _w.Write(BigEndian((ushort)offset));
                _w.Write(BigEndian((ushort)options[i].Length));
                offset += options[i].Length;
            }
            _w.Write((byte)0xFF);
            foreach (byte[] option in options) _w.Write(option);
        }

        private static ushort BigEndian(ushort value) => (ushort)((value >> 8) | (value << 8));

        private void WriteLoginAck(byte[] login)
        {
            // The login's user and password are never read, so any login is accepted. The database
            // it names is echoed back without a check, where SQL Server authenticates the login
            // and refuses an unknown database.
            _packetSize = Math.Clamp((int)BitConverter.ToUInt32(login, 8), 512, 32767);
            int at = BitConverter.ToUInt16(login, 68), length = BitConverter.ToUInt16(login, 70);
            string database = length > 0 ? Encoding.Unicode.GetString(login, at, length * 2) : "master";
            EnvChange(1, BVarChar(database), BVarChar("master"));
            EnvChange(2, BVarChar("us_english"), BVarChar(""));
            EnvChange(7, [5, .. _collation], [0]);
            EnvChange(4, BVarChar(_packetSize.ToString()), BVarChar("4096"));
            byte[] name = BVarChar("Microsoft SQL Server");
            _w.Write((byte)0xAD);
            _w.Write((ushort)(1 + 4 + name.Length + 4));
            _w.Write((byte)1);
            _w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            _w.Write(name);
            _w.Write(new byte[] { 16, 0, 0, 1 });
            Done(0xFD, 0, 0, 0);
        }

        private void EnvChange(byte type, byte[] newValue, byte[] oldValue)
        {
            _w.Write((byte)0xE3);
            _w.Write((ushort)(1 + newValue.Length + oldValue.Length));
            _w.Write(type);
            _w.Write(newValue);
            _w.Write(oldValue);
        }

        private static byte[] BVarChar(string s) => [(byte)s.Length, .. Encoding.Unicode.GetBytes(s)];

        private void RunBatch(Database.Session session, byte[] message)
        {
            int headers = BitConverter.ToInt32(message, 0);
            string sql = Encoding.Unicode.GetString(message, headers, message.Length - headers);
            var results = new List<Database.Result>();
            try
            {
                session.RunBatch(sql, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), results);
            }
            catch (Exception e)
            {
                WriteResults(results, 0xFD);
                Error(e.Message);
                Done(0xFD, DoneError, 0, 0);
                return;
            }
            WriteResults(results, 0xFD);
            Done(0xFD, 0, 0, 0);
        }

        private class Parameter
        {
            public string Name;
            public bool Output;
            public Database.Kind Kind;
            public object Value;
        }

        private void RunRpc(Database.Session session, byte[] message)
        {
            var r = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
            r.BaseStream.Position = r.ReadInt32();
            int nameLength = r.ReadUInt16();
            // Of the procedure ids SqlClient may send in place of a name, only 10 (sp_executesql)
            // is known; any other id becomes "?", which RunProcedure then fails to find.
            string procedure = nameLength == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "?") : new string(r.ReadChars(nameLength));
            r.ReadUInt16();
            var parameters = new List<Parameter>();
            var results = new List<Database.Result>();
            var variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            try
            {
                while (r.BaseStream.Position < r.BaseStream.Length)
                {
                    var p = new Parameter { Name = new string(r.ReadChars(r.ReadByte())) };
                    p.Output = (r.ReadByte() & 0x01) != 0;
                    p.Value = ReadValue(r, out p.Kind);
                    parameters.Add(p);
                }
                if (procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    // The second parameter, sp_executesql's list of declarations, is skipped, so
                    // variables take the types of the values sent.
                    for (int i = 2; i < parameters.Count; i++) variables[parameters[i].Name.TrimStart('@')] = parameters[i].Value;
                    session.RunBatch((string)parameters[0].Value, variables, results);
                }
                else
                {
                    var args = new List<KeyValuePair<string, object>>();
                    foreach (Parameter p in parameters) args.Add(new(p.Name.TrimStart('@'), p.Value));
                    variables = session.RunProcedure(procedure, args, results);
                }
            }
            catch (Exception e)
            {
                WriteResults(results, 0xFF);
                Error(e.Message);
                Done(0xFE, DoneError, 0, 0);
                return;
            }
            WriteResults(results, 0xFF);
            // The return status is always 0, whatever the procedure did.
            _w.Write((byte)0x79);
            _w.Write(0);
            for (int i = 0; i < parameters.Count; i++)
            {
                Parameter p = parameters[i];
                if (!p.Output) continue;
                _w.Write((byte)0xAC);
                _w.Write((ushort)i);
                _w.Write(BVarChar(p.Name));
                _w.Write((byte)0x01);
                _w.Write(0u);
                _w.Write((ushort)0x0001);
                WriteType(p.Kind);
                variables.TryGetValue(p.Name.TrimStart('@'), out object value);
                WriteValue(p.Kind, value);
            }
            Done(0xFE, 0, 0, 0);
        }

        /// <summary>Reads one RPC parameter's TYPE_INFO and value (the types SqlClient sends for Dapper's values).</summary>
        private static object ReadValue(BinaryReader r, out Database.Kind kind)
        {
            byte type = r.ReadByte();
            switch (type)
            {
                case 0x26: // INTN
                case 0x68: // BITN
                case 0x6D: // FLTN
                case 0x6F: // DATETIMN
                    byte size = r.ReadByte();
                    kind = type == 0x68 ? Database.Kind.Bit : type == 0x6D ? Database.Kind.Float : type == 0x6F ? Database.Kind.DateTime : size == 8 ? Database.Kind.BigInt : Database.Kind.Int;
                    byte[] b = r.ReadBytes(r.ReadByte());
                    if (b.Length == 0) return null;
                    switch (type)
                    {
                        case 0x68: return b[0] != 0;
                        case 0x6D: return b.Length == 4 ? BitConverter.ToSingle(b) : BitConverter.ToDouble(b);
                        case 0x6F:
                            return b.Length == 4
                                ? new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                                : new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0));
                        default: return b.Length switch { 1 => (long)b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
                    }
                case 0xE7: // NVARCHAR
                case 0xEF: // NCHAR
                case 0xA7: // BIGVARCHAR
                case 0xAF: // BIGCHAR
                case 0xA5: // BIGVARBINARY
                case 0xAD: // BIGBINARY
                    ushort max = r.ReadUInt16();
                    bool binary = type == 0xA5 || type == 0xAD;
                    if (!binary) r.ReadBytes(5);
                    kind = binary ? Database.Kind.Binary : Database.Kind.NVarChar;
                    byte[] data;
                    if (max == 0xFFFF)
                    {
                        if (r.ReadUInt64() == ulong.MaxValue) return null;
                        var plp = new MemoryStream();
                        for (uint chunk; (chunk = r.ReadUInt32()) != 0;) plp.Write(r.ReadBytes((int)chunk));
                        data = plp.ToArray();
                    }
                    else
                    {
                        ushort length = r.ReadUInt16();
                        if (length == 0xFFFF) return null;
                        data = r.ReadBytes(length);
                    }
                    if (binary) return data;
                    return type == 0xE7 || type == 0xEF ? Encoding.Unicode.GetString(data) : Encoding.Latin1.GetString(data);
                default:
                    // Parameter types that SQL Server takes, such as decimal, uniqueidentifier,
                    // date, time and datetime2, are refused here.
                    throw new NotSupportedException($"Parameter type 0x{type:X2} is not supported by this stand-in.");
            }
        }

        private void WriteResults(List<Database.Result> results, byte doneToken)
        {
            foreach (Database.Result result in results)
            {
                if (result.Columns != null)
                {
                    _w.Write((byte)0x81);
                    _w.Write((ushort)result.Columns.Length);
                    for (int i = 0; i < result.Columns.Length; i++)
                    {
                        // Every column is sent with user type 0 and flags marking it only as
                        // nullable, so no column shows as identity or non-nullable, whatever the
                        // schema says.
                        _w.Write(0u);
                        _w.Write((ushort)0x0001);
                        WriteType(result.Kinds[i]);
                        _w.Write(BVarChar(result.Columns[i]));
                    }
                    foreach (object[] row in result.Rows)
                    {
                        _w.Write((byte)0xD1);
                        for (int i = 0; i < row.Length; i++) WriteValue(result.Kinds[i], row[i]);
                    }
                }
                Done(doneToken, DoneMore | DoneCount, result.Command, result.Count);
            }
        }

        private void WriteType(Database.Kind kind)
        {
            // Types follow the inferred kind: all strings go as nvarchar(max), bytes as
            // varbinary(max) and reals as 8-byte float, whatever sizes the schema declared.
            switch (kind)
            {
                case Database.Kind.Int: _w.Write(new byte[] { 0x26, 4 }); break;
                case Database.Kind.BigInt: _w.Write(new byte[] { 0x26, 8 }); break;
                case Database.Kind.Bit: _w.Write(new byte[] { 0x68, 1 }); break;
                case Database.Kind.Float: _w.Write(new byte[] { 0x6D, 8 }); break;
                case Database.Kind.DateTime: _w.Write(new byte[] { 0x6F, 8 }); break;
                case Database.Kind.NVarChar: _w.Write((byte[])[0xE7, 0xFF, 0xFF, .. _collation]); break;
                default: _w.Write(new byte[] { 0xA5, 0xFF, 0xFF }); break;
            }
        }

        /// <summary>Writes a value as the kind says; strings and bytes go as (max) types, in PLP chunks.</summary>
        private void WriteValue(Database.Kind kind, object value)
        {
            bool plp = kind == Database.Kind.NVarChar || kind == Database.Kind.Binary;
            if (value == null || value is DBNull)
            {
                if (plp) _w.Write(ulong.MaxValue);
                else _w.Write((byte)0);
                return;
            }
            var c = System.Globalization.CultureInfo.InvariantCulture;
            switch (kind)
            {
                case Database.Kind.Int: _w.Write((byte)4); _w.Write(Convert.ToInt32(value, c)); break;
                case Database.Kind.BigInt: _w.Write((byte)8); _w.Write(Convert.ToInt64(value, c)); break;
                case Database.Kind.Bit: _w.Write((byte)1); _w.Write(Convert.ToBoolean(value, c)); break;
                case Database.Kind.Float: _w.Write((byte)8); _w.Write(Convert.ToDouble(value, c)); break;
                case Database.Kind.DateTime:
                    DateTime d = value is DateTime dt ? dt : DateTime.Parse(Convert.ToString(value, c), c);
                    _w.Write((byte)8);
                    _w.Write((d.Date - new DateTime(1900, 1, 1)).Days);
                    _w.Write((uint)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3));
                    break;
                default:
                    byte[] b = value as byte[] ?? (kind == Database.Kind.NVarChar ? Encoding.Unicode : Encoding.UTF8).GetBytes(Convert.ToString(value, c));
                    _w.Write((ulong)b.Length);
                    if (b.Length > 0)
                    {
                        _w.Write(b.Length);
                        _w.Write(b);
                    }
                    _w.Write(0);
                    break;
            }
        }

        private void Done(byte token, ushort status, ushort command, long count)
        {
            _w.Write(token);
            _w.Write(status);
            _w.Write(command);
            _w.Write(count);
        }

        private void Error(string text)
        {
            byte[] server = BVarChar("SqlServer"), procedure = BVarChar("");
            _w.Write((byte)0xAA);
            _w.Write((ushort)(4 + 1 + 1 + 2 + text.Length * 2 + server.Length + procedure.Length + 4));
            _w.Write(50000);
            _w.Write((byte)1);
            _w.Write((byte)16);
            _w.Write((ushort)text.Length);
            _w.Write(Encoding.Unicode.GetBytes(text));
            _w.Write(server);
            _w.Write(procedure);
            _w.Write(1);
        }
    }
}
