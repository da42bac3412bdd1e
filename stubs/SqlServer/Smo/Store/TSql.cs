// Stand-in for SQL Server: the T-SQL interpreter of the store. It runs the statement shapes that the
// project sends (USE, CHECKPOINT, SELECT from the catalog views sys.databases, sys.database_files,
// sys.data_spaces, sys.database_filestream_options and sysprocesses with = and != conditions,
// SERVERPROPERTY('ProductVersion'), DB_ID; ALTER DATABASE SET; BACKUP DATABASE, RESTORE DATABASE,
// CREATE DATABASE [FOR ATTACH], DROP DATABASE, KILL, the stored procedures sp_renamedb,
// sp_detach_db, sp_spaceused, sp_delete_database_backuphistory). Anything else fails with SQL
// Server's error number (102, 155, 156, 207, 208, 2812, ...). Both fronts use it: SMO's
// ExecuteNonQuery and the TDS listener.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;

namespace SqlServerStandIn
{
    public class TSqlInterpreter : ISqlInterpreter
    {
        public DataSet Execute(SqlSession session, string batch)
        {
            var result = new DataSet();
            new TSqlBatch(session, TSqlToken.Scan(batch ?? ""), result).Run();
            return result;
        }
    }

    class TSqlToken
    {
        public char Kind;       // w word, i quoted identifier, s string, n number, p punctuation, e end
        public string Text;

        public bool Is(string word) { return Kind == 'w' && string.Equals(Text, word, StringComparison.OrdinalIgnoreCase); }

        public static List<TSqlToken> Scan(string sql)
        {
            var list = new List<TSqlToken>();
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-') { while (i < sql.Length && sql[i] != '\n') i++; continue; }
                if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\''))
                {
                    i += c == '\'' ? 1 : 2;
                    list.Add(new TSqlToken { Kind = 's', Text = Quoted(sql, ref i, '\'') });
                    continue;
                }
                if (c == '[') { i++; list.Add(new TSqlToken { Kind = 'i', Text = Quoted(sql, ref i, ']') }); continue; }
                if (c == '"') { i++; list.Add(new TSqlToken { Kind = 'i', Text = Quoted(sql, ref i, '"') }); continue; }
                int start = i;
                if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || "_@#$".IndexOf(sql[i]) >= 0)) i++;
                    list.Add(new TSqlToken { Kind = 'w', Text = sql.Substring(start, i - start) });
                    continue;
                }
                if (char.IsDigit(c))
                {
                    while (i < sql.Length && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    list.Add(new TSqlToken { Kind = 'n', Text = sql.Substring(start, i - start) });
                    continue;
                }
                string two = i + 1 < sql.Length ? sql.Substring(i, 2) : "";
                if (two == "!=" || two == "<>") { list.Add(new TSqlToken { Kind = 'p', Text = two }); i += 2; continue; }
                list.Add(new TSqlToken { Kind = 'p', Text = c.ToString() });
                i++;
            }
            list.Add(new TSqlToken { Kind = 'e', Text = "" });
            return list;
        }

        static string Quoted(string sql, ref int i, char close)
        {
            var sb = new StringBuilder();
            while (true)
            {
                if (i >= sql.Length)
                {
                    throw new SqlStoreException(105, "Unclosed quotation mark after the character string '" + sb + "'.", 1, 15);
                }
                if (sql[i] == close)
                {
                    if (i + 1 < sql.Length && sql[i + 1] == close) { sb.Append(close); i += 2; continue; }
                    i++;
                    return sb.ToString();
                }
                sb.Append(sql[i++]);
            }
        }
    }

    /// <summary>One batch: statements run in order; the first error ends the batch.</summary>
    partial class TSqlBatch
    {
        static readonly string[] Keywords =
        {
            "ADD", "ALTER", "AND", "AS", "BACKUP", "CHECKPOINT", "CREATE", "DATABASE", "DISK", "DROP",
            "EXEC", "EXECUTE", "FILE", "FOR", "FROM", "KILL", "LOG", "NULL", "ON", "OR",
            "RESTORE", "SELECT", "SET", "TO", "USE", "WHERE", "WITH"
        };

        readonly SqlSession m_session;
        readonly SqlInstance m_inst;
        readonly List<TSqlToken> m_tok;
        readonly DataSet m_result;
        int m_pos;

        public TSqlBatch(SqlSession session, List<TSqlToken> tokens, DataSet result)
        {
            m_session = session;
            m_inst = session.Instance;
            m_tok = tokens;
            m_result = result;
        }

        TSqlToken Peek { get { return m_tok[m_pos]; } }
        TSqlToken Next() { return m_tok[m_pos < m_tok.Count - 1 ? m_pos++ : m_pos]; }
        bool Accept(string word) { if (Peek.Is(word) || (Peek.Kind == 'p' && Peek.Text == word)) { m_pos++; return true; } return false; }

        static SqlStoreException Error(int number, string message, byte cls = 16)
        {
            return new SqlStoreException(number, message, 1, cls);
        }

        SqlStoreException Syntax()
        {
            TSqlToken t = Peek;
            if (t.Kind == 'e') return Error(102, "Incorrect syntax near '" + (m_pos > 0 ? m_tok[m_pos - 1].Text : "") + "'.", 15);
            if (t.Kind == 'w' && Keywords.Contains(t.Text.ToUpperInvariant())) return Error(156, "Incorrect syntax near the keyword '" + t.Text + "'.", 15);
            return Error(102, "Incorrect syntax near '" + t.Text + "'.", 15);
        }

        void Expect(string word) { if (!Accept(word)) throw Syntax(); }

        /// <summary>A name: word or quoted identifier.</summary>
        string Ident()
        {
            TSqlToken t = Peek;
            if (t.Kind == 'i' || (t.Kind == 'w' && !Keywords.Contains(t.Text.ToUpperInvariant()))) { m_pos++; return t.Text; }
            throw Syntax();
        }

        /// <summary>A multi-part name (a.b.c, a..c); returns its parts.</summary>
        List<string> Name()
        {
            var parts = new List<string> { Ident() };
            while (Peek.Kind == 'p' && Peek.Text == ".")
            {
                m_pos++;
                if (Peek.Kind == 'p' && Peek.Text == ".") { parts.Add(""); continue; }
                parts.Add(Ident());
            }
            return parts;
        }

        /// <summary>A string, number, NULL or function value.</summary>
        object Literal()
        {
            TSqlToken t = Peek;
            if (t.Kind == 's') { m_pos++; return t.Text; }
            if (t.Kind == 'n') { m_pos++; return Number(t.Text); }
            if (t.Kind == 'p' && t.Text == "-" && m_tok[m_pos + 1].Kind == 'n') { m_pos += 2; return -(decimal)Convert.ToDecimal(Number(m_tok[m_pos - 1].Text)); }
            if (t.Is("NULL")) { m_pos++; return null; }
            if (t.Kind == 'w' && m_tok[m_pos + 1].Text == "(") return Function();
            throw Syntax();
        }

        static object Number(string text)
        {
            if (text.Contains(".")) return decimal.Parse(text, CultureInfo.InvariantCulture);
            long v = long.Parse(text, CultureInfo.InvariantCulture);
            return v >= int.MinValue && v <= int.MaxValue ? (object)(int)v : v;
        }

        public void Run()
        {
            while (Peek.Kind != 'e')
            {
                if (Accept(";")) continue;
                Statement();
            }
        }

        void Statement()
        {
            TSqlToken t = Peek;
            if (t.Kind != 'w') throw Syntax();
            switch (t.Text.ToUpperInvariant())
            {
                case "USE": m_pos++; m_inst.UseDatabase(m_session, Ident()); break;
                // CHECKPOINT only consumes its optional duration and does nothing else, while SQL
                // Server writes the current database's dirty pages to disk.
                case "CHECKPOINT": m_pos++; if (Peek.Kind == 'n') m_pos++; break;
                case "SELECT": m_pos++; Select(); break;
                case "EXEC": case "EXECUTE": m_pos++; Exec(); break;
                case "ALTER": m_pos++; Expect("DATABASE"); AlterDatabase(); break;
                case "BACKUP": m_pos++; Backup(); break;
                case "RESTORE": m_pos++; Restore(); break;
                case "CREATE": m_pos++; Create(); break;
                case "DROP": m_pos++; Drop(); break;
                case "KILL": m_pos++; Kill(); break;
                default:
                    if (Keywords.Contains(t.Text.ToUpperInvariant())) throw Syntax();
                    // A bare word at the start of a batch is a procedure call, as in SQL Server.
                    if (m_pos == 0) { Exec(); break; }
                    throw Syntax();
            }
        }

        void Kill()
        {
            TSqlToken t = Next();
            int spid;
            if (t.Kind != 'n' || !int.TryParse(t.Text, out spid)) throw Error(102, "Incorrect syntax near '" + t.Text + "'.", 15);
            if (spid == m_session.Spid) throw Error(6104, "Cannot use KILL to kill your own process.");
            if (spid < 1 || spid > 32767) throw Error(6101, "Process ID " + spid + " is not a valid process ID. Choose a number between 1 and 2048.");
            m_inst.KillSession(spid);
        }

        // ------------------------------------------------------------ EXEC

        void Exec()
        {
            List<string> name = Name();
            string proc = name.Last().ToLowerInvariant();
            var named = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            var positional = new List<object>();
            if (Peek.Kind != 'e' && Peek.Text != ";" && !IsStatementStart())
            {
                do
                {
                    if (Peek.Kind == 'w' && Peek.Text.StartsWith("@"))
                    {
                        string p = Next().Text;
                        Expect("=");
                        named[p] = Literal();
                    }
                    else positional.Add(Literal());
                } while (Accept(","));
            }
            Func<int, string, string> arg = (i, p) =>
            {
                object v;
                // A parameter passed as NULL yields null here, so RequireArgs reports it as not
                // supplied with error 201. SQL Server counts an explicit NULL as supplied.
                if (named.TryGetValue(p, out v)) return v == null ? null : Convert.ToString(v, CultureInfo.InvariantCulture);
                return i < positional.Count && positional[i] != null ? Convert.ToString(positional[i], CultureInfo.InvariantCulture) : null;
            };
            switch (proc)
            {
                case "sp_renamedb":
                    RequireArgs(proc, arg(0, "@dbname"), arg(1, "@newname"));
                    m_inst.RenameDatabase(arg(0, "@dbname"), arg(1, "@newname"));
                    break;
                case "sp_detach_db":
                    RequireArgs(proc, arg(0, "@dbname"));
                    m_inst.DetachDatabase(arg(0, "@dbname"));
                    break;
                case "sp_delete_database_backuphistory":
                    RequireArgs(proc, arg(0, "@database_name"));
                    break;   // the stand-in keeps no backup history in msdb: nothing to delete
                case "sp_spaceused":
                    SpaceUsed();
                    break;
                default:
                    throw Error(2812, "Could not find stored procedure '" + string.Join(".", name) + "'.");
            }
        }

        static void RequireArgs(string proc, params string[] values)
        {
            if (values.Any(v => v == null))
            {
                throw Error(201, "Procedure or function '" + proc + "' expects parameter which was not supplied.");
            }
        }

        bool IsStatementStart()
        {
            string[] starts = { "USE", "SELECT", "EXEC", "EXECUTE", "ALTER", "BACKUP", "RESTORE", "CREATE", "DROP", "KILL", "CHECKPOINT" };
            return Peek.Kind == 'w' && starts.Contains(Peek.Text.ToUpperInvariant());
        }

        /// <summary>sp_spaceused: the current database's size (data and log files).</summary>
        void SpaceUsed()
        {
            DatabaseState db = CurrentDatabase();
            // The result is one row with the single column database_size. SQL Server's
            // sp_spaceused also returns database_name and unallocated space, plus a second result
            // set with reserved, data, index_size and unused.
            var t = new DataTable();
            t.Columns.Add("database_size", typeof(string));
            t.Rows.Add((db.Files.Sum(f => f.SizeKB) / 1024.0).ToString("0.00", CultureInfo.InvariantCulture) + " MB");
            m_result.Tables.Add(t);
        }

        DatabaseState CurrentDatabase()
        {
            DatabaseState db = m_inst.GetDatabase(m_session.Database);
            if (db == null) throw Error(911, "Database '" + m_session.Database + "' does not exist. Make sure that the name is entered correctly.");
            return db;
        }
    }
}
