// Stand-in for the SQL Server that holds tblDocument: the database side. The T-SQL that the code and
// the schema send is handed on to SQLite (Microsoft.Data.Sqlite) after rewriting the forms SQLite
// doesn't take: TOP(n), NOLOCK hints, IDENT_CURRENT, @@IDENTITY, GetDate(), + joining strings,
// IDENTITY(1,1), (max) types, and the stored procedures' bodies (SET @x = ..., SELECT @x = ... FROM).
// Names of columns, tables and parameters are matched without regard to case, as SQL Server does.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServer
{
    public class Database
    {
        public enum Kind { Int, BigInt, Bit, Float, DateTime, NVarChar, Binary }

        /// <summary>One statement's outcome: a result set (Columns set) or a count of changed rows.</summary>
        public class Result
        {
            public string[] Columns;
            public Kind[] Kinds;
            public List<object[]> Rows = new List<object[]>();
            public long Count;
            public ushort Command;
        }

        private class Procedure
        {
            public List<string> Parameters = new List<string>();
            public string Body;
        }

        private const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
        private readonly string _connectionString;
        private readonly object _gate = new object();
        private readonly Dictionary<string, Procedure> _procedures = new Dictionary<string, Procedure>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Runs the schema file's batches (split on GO lines) when the database file is new; its
        /// procedures are taken in at every start, since SQLite does not keep them.
        /// </summary>
        public Database(string file, string schemaFile)
        {
            bool isNew = !File.Exists(file) || new FileInfo(file).Length == 0;
            _connectionString = new SqliteConnectionStringBuilder { DataSource = file }.ToString();
            using Session session = Open();
            string schema = Regex.Replace(File.ReadAllText(schemaFile), @"^\s*--.*$", "", RegexOptions.Multiline);
            foreach (string batch in Regex.Split(schema, @"^\s*GO\s*$", RegexOptions.IgnoreCase | RegexOptions.Multiline))
            {
                if (isNew || Regex.IsMatch(batch, @"^\s*CREATE\s+PROC", Options))
                    session.RunBatch(batch, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase), new List<Result>());
            }
        }

        public Session Open() => new Session(this);

        /// <summary>One client connection's SQLite connection (so @@IDENTITY is per connection).</summary>
        public class Session : IDisposable
        {
            private readonly Database _db;
            private readonly SqliteConnection _connection;

            public Session(Database db)
            {
                _db = db;
                _connection = new SqliteConnection(db._connectionString);
                _connection.Open();
            }

            public void Dispose() => _connection.Dispose();

            /// <summary>Runs each statement of a T-SQL batch; variables holds the parameters by name (no @).</summary>
            public void RunBatch(string sql, Dictionary<string, object> variables, List<Result> results)
            {
                // One lock serves every session, so batches from different connections run one at
                // a time, unlike SQL Server, which runs them side by side.
                lock (_db._gate)
                {
                    if (Regex.IsMatch(sql, @"^\s*CREATE\s+PROC", Options))
                    {
                        DefineProcedure(sql);
                        return;
                    }
                    foreach (string statement in Split(sql)) RunStatement(statement, variables, results);
                }
            }

            /// <summary>Runs a procedure of the schema; returns its variables, outputs included.</summary>
            public Dictionary<string, object> RunProcedure(string name, List<KeyValuePair<string, object>> args, List<Result> results)
            {
                Procedure p;
                lock (_db._gate)
                {
                    if (!_db._procedures.TryGetValue(Regex.Replace(name, @"^(\[?dbo\]?\.)|[\[\]]", ""), out p))
                        throw new InvalidOperationException($"Could not find stored procedure '{name}'.");
                }
                var variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (string parameter in p.Parameters) variables[parameter] = null;
                for (int i = 0; i < args.Count; i++)
                {
                    string key = args[i].Key.Length > 0 ? args[i].Key : i < p.Parameters.Count ? p.Parameters[i] : "";
                    if (!variables.ContainsKey(key))
                        throw new InvalidOperationException($"@{key} is not a parameter for procedure {name}.");
                    variables[key] = args[i].Value;
                }
                RunBatch(p.Body, variables, results);
                return variables;
            }

            private void DefineProcedure(string sql)
            {
                Match m = Regex.Match(sql, @"^\s*CREATE\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bAS\b\s*(?:BEGIN\b(.*)\bEND\s*;?|(.*))\s*$", Options);
                var p = new Procedure { Body = m.Groups[3].Success ? m.Groups[3].Value : m.Groups[4].Value };
                foreach (Match parameter in Regex.Matches(m.Groups[2].Value, @"@(\w+)")) p.Parameters.Add(parameter.Groups[1].Value);
                _db._procedures[m.Groups[1].Value] = p;
            }

            private void RunStatement(string statement, Dictionary<string, object> variables, List<Result> results)
            {
                string t = statement.Trim();
                Match m;
                // SET NOCOUNT is dropped with no effect, so row counts are still sent; SQL Server
                // with NOCOUNT ON leaves them out.
                if (t.Length == 0 || Regex.IsMatch(t, @"^SET\s+NOCOUNT\b", Options)) return;
                if ((m = Regex.Match(t, @"^(SET|SELECT)\s+@(\w+)\s*=\s*(.*)$", Options)).Success)
                {
                    // SET @x = expr / SELECT @x = expr FROM ...: the last row's value, unchanged when none
                    Result r = Execute("SELECT " + m.Groups[3].Value, variables);
                    if (r.Rows.Count > 0) variables[m.Groups[2].Value] = r.Rows[^1][0];
                    return;
                }
                results.Add(Execute(t, variables));
            }

            private Result Execute(string statement, Dictionary<string, object> variables)
            {
                using SqliteCommand command = _connection.CreateCommand();
                command.CommandText = Rewrite(statement);
                foreach (Match m in Regex.Matches(Regex.Replace(command.CommandText, "'([^']|'')*'", ""), @"(?<!@)@(\w+)"))
                {
                    if (command.Parameters.Contains(m.Value)) continue;
                    if (!variables.TryGetValue(m.Groups[1].Value, out object value))
                        throw new InvalidOperationException($"Must declare the scalar variable \"{m.Value}\".");
                    command.Parameters.AddWithValue(m.Value, value switch
                    {
                        null => DBNull.Value,
                        bool b => b ? 1L : 0L,
                        DateTime d => d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
                        _ => value
                    });
                }
                string verb = Regex.Match(statement, @"^\s*(\w+)").Groups[1].Value.ToUpperInvariant();
                var result = new Result { Command = verb switch { "SELECT" => 0xC1, "INSERT" => 0xC3, "DELETE" => 0xC4, "UPDATE" => 0xC5, _ => 0 } };
                using SqliteDataReader reader = command.ExecuteReader();
                if (reader.FieldCount == 0)
                {
                    result.Count = Math.Max(reader.RecordsAffected, 0);
                    return result;
                }
                result.Columns = Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToArray();
                result.Kinds = new Kind[reader.FieldCount];
                string[] types = new string[reader.FieldCount];
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    for (int i = 0; i < row.Length; i++)
                    {
                        row[i] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                        if (types[i] == null && row[i] != null) types[i] = reader.GetDataTypeName(i);
                    }
                    result.Rows.Add(row);
                }
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string type = (types[i] ?? reader.GetDataTypeName(i) ?? "").ToLowerInvariant();
                    // Column types come from the values read and SQLite's type names, not from the
                    // schema: an int column holding a value beyond int's range is sent as bigint,
                    // and a column with only nulls falls back to its declared type name, or to
                    // nvarchar when there is none.
                    result.Kinds[i] =
                        type.Contains("int") ? (result.Rows.All(r => r[i] == null || r[i] is long l && l >= int.MinValue && l <= int.MaxValue) ? Kind.Int : Kind.BigInt) :
                        type == "bit" ? Kind.Bit :
                        type.Contains("date") ? Kind.DateTime :
                        type.Contains("real") || type.Contains("float") || type.Contains("double") ? Kind.Float :
                        type.Contains("binary") || type.Contains("blob") || type.Contains("image") ? Kind.Binary : Kind.NVarChar;
                }
                result.Count = result.Rows.Count;
                return result;
            }
        }

        /// <summary>
        /// Splits a batch into statements at semicolons and before UPDATE, INSERT and DELETE (the code
        /// joins UPDATEs with new lines), outside quotes, brackets and parentheses.
        /// </summary>
        private static List<string> Split(string sql)
        {
            var statements = new List<string>();
            var current = new StringBuilder();
            int depth = 0;
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'' || c == '[')
                {
                    int end = sql.IndexOf(c == '[' ? ']' : '\'', i + 1);
                    while (c == '\'' && end >= 0 && end + 1 < sql.Length && sql[end + 1] == '\'') end = sql.IndexOf('\'', end + 2);
                    end = end < 0 ? sql.Length - 1 : end;
                    current.Append(sql, i, end - i + 1);
                    i = end;
                    continue;
                }
                if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-')
                {
                    int end = sql.IndexOf('\n', i);
                    i = end < 0 ? sql.Length : end;
                    continue;
                }
                depth += c == '(' ? 1 : c == ')' ? -1 : 0;
                bool wordStart = depth == 0 && (i == 0 || !char.IsLetterOrDigit(sql[i - 1]) && sql[i - 1] != '_' && sql[i - 1] != '@');
                if (c == ';' && depth == 0 || wordStart && current.ToString().Trim().Length > 0 && Regex.IsMatch(sql.Substring(i, Math.Min(7, sql.Length - i)), @"^(UPDATE|INSERT|DELETE)\b", RegexOptions.IgnoreCase))
                {
                    statements.Add(current.ToString());
                    current.Clear();
                    if (c == ';') continue;
                }
                current.Append(c);
            }
            statements.Add(current.ToString());
            return statements;
        }

        /// <summary>Rewrites the T-SQL forms the code and the schema send into SQLite's.</summary>
        private static string Rewrite(string statement)
        {
            // A table with no row in sqlite_sequence gives 1 here, even when no such table exists,
            // where SQL Server's IDENT_CURRENT gives NULL for an unknown table.
            string sql = Regex.Replace(statement, @"IDENT_CURRENT\s*\(\s*'(\w+)'\s*\)", "COALESCE((SELECT seq FROM sqlite_sequence WHERE name = '$1' COLLATE NOCASE), 1)", Options);
            string limit = "";
            // Only a TOP right after the statement's leading SELECT is turned into LIMIT; a TOP
            // elsewhere, as in a subquery, reaches SQLite unchanged.
            Match top = Regex.Match(sql, @"^(\s*SELECT\s+)TOP\s*\(?\s*(\d+)\s*\)?", Options);
            if (top.Success)
            {
                sql = top.Groups[1].Value + sql.Substring(top.Length);
                limit = " LIMIT " + top.Groups[2].Value;
            }
            bool createTable = Regex.IsMatch(sql, @"^\s*CREATE\s+TABLE", Options);
            // even parts lie outside string literals, odd parts are the literals
            string[] parts = Regex.Split(sql, "('(?:[^']|'')*')");
            for (int i = 0; i < parts.Length; i += 2)
            {
                string s = parts[i];
                if (i + 1 < parts.Length) s = Regex.Replace(s, @"\+\s*$", "|| ");
                if (i > 0) s = Regex.Replace(s, @"^\s*\+", " ||");
                s = Regex.Replace(s, @"(\bWITH\s*)?\(\s*NOLOCK\s*\)", " ", Options);
                // last_insert_rowid() gives 0 rather than NULL before any insert on the
                // connection, and it follows inserts into any rowid table, where @@IDENTITY
                // follows only identity columns.
                s = Regex.Replace(s, @"@@IDENTITY\b", "last_insert_rowid()", Options);
                s = Regex.Replace(s, @"\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')", Options);
                s = Regex.Replace(s, @"\bint\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s*(NOT\s+NULL\s+)?PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", Options);
                s = Regex.Replace(s, @"\(\s*max\s*\)", "", Options);
                // SQLite's NOCASE folds only ASCII letters, so non-ASCII text still compares
                // case-sensitively, unlike SQL Server's usual case-insensitive collations.
                if (createTable) s = Regex.Replace(s, @"\bn?(var)?char\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", Options);
                parts[i] = s;
            }
            return string.Concat(parts) + limit;
        }
    }
}
