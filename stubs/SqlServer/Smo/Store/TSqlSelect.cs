// Stand-in for SQL Server: SELECT for the T-SQL interpreter: the catalog views with SQL Server's
// column names and types, and the server functions.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;

namespace SqlServerStandIn
{
    partial class TSqlBatch
    {
        class Item
        {
            public string Column;       // a column of the source
            public object Value;        // a constant (literal or function)
            public string Alias;
        }

        class Condition
        {
            public Item Left, Right;
            public string Op;
        }

        void Select()
        {
            var items = new List<Item>();
            do
            {
                var item = new Item();
                if (Peek.Kind == 's' || Peek.Kind == 'n' || Peek.Is("NULL") || (Peek.Kind == 'w' && m_tok[m_pos + 1].Text == "("))
                    item.Value = Literal();
                else item.Column = Name().Last();
                if (Accept("AS")) item.Alias = Ident();
                items.Add(item);
            } while (Accept(","));

            DataTable source = null;
            if (Accept("FROM")) source = Source(Name());
            var conditions = new List<Condition>();
            if (Accept("WHERE"))
            {
                do conditions.Add(ParseCondition()); while (Accept("AND"));
            }
            if (source == null)
            {
                source = new DataTable();
                source.Rows.Add(source.NewRow());
            }
            foreach (Condition c in conditions) { Check(source, c.Left); Check(source, c.Right); }
            IEnumerable<DataRow> rows = source.Rows.Cast<DataRow>().Where(r => conditions.All(c => Holds(r, c)));

            var result = new DataTable("Table" + m_result.Tables.Count);
            var getters = new List<Func<DataRow, object>>();
            foreach (Item item in items)
            {
                if (item.Column != null)
                {
                    Check(source, item);
                    DataColumn dc = source.Columns[item.Column];
                    var c = result.Columns.Add(Unique(result, item.Alias ?? dc.ColumnName), dc.DataType);
                    c.MaxLength = dc.MaxLength;
                    getters.Add(r => r[dc]);
                    continue;
                }
                object v = item.Value;
                result.Columns.Add(Unique(result, item.Alias ?? ""), v == null ? typeof(int) : v.GetType());
                getters.Add(r => v ?? DBNull.Value);
            }
            foreach (DataRow r in rows)
            {
                result.Rows.Add(getters.Select(g => g(r)).ToArray());
            }
            m_result.Tables.Add(result);
        }

        /// <summary>A column name unique in the table; an expression without alias gets "ColumnN" and is
        /// marked "NoName" (SQL Server sends such a column without a name).</summary>
        static string Unique(DataTable t, string name)
        {
            if (name == "") { t.ExtendedProperties["NoName" + t.Columns.Count] = true; name = "Column" + (t.Columns.Count + 1); }
            string n = name;
            for (int i = 1; t.Columns.Contains(n); i++) n = name + i;
            return n;
        }

        Condition ParseCondition()
        {
            var c = new Condition { Left = Operand() };
            TSqlToken t = Next();
            if (t.Kind != 'p' || !new[] { "=", "!=", "<>" }.Contains(t.Text)) { m_pos--; throw Syntax(); }
            c.Op = t.Text;
            c.Right = Operand();
            return c;
        }

        Item Operand()
        {
            if (Peek.Kind == 'i' || (Peek.Kind == 'w' && m_tok[m_pos + 1].Text != "(" && !Peek.Is("NULL")))
                return new Item { Column = Name().Last() };
            return new Item { Value = Literal() };
        }

        static void Check(DataTable t, Item item)
        {
            if (item.Column != null && !t.Columns.Contains(item.Column))
            {
                throw Error(207, "Invalid column name '" + item.Column + "'.");
            }
        }

        static bool Holds(DataRow r, Condition c)
        {
            object a = c.Left.Column != null ? r[c.Left.Column] : c.Left.Value;
            object b = c.Right.Column != null ? r[c.Right.Column] : c.Right.Value;
            if (a == null || b == null || a is DBNull || b is DBNull) return false;
            return (Compare(a, b) == 0) == (c.Op == "=");
        }

        /// <summary>Numbers as numbers; strings case-insensitively with trailing blanks ignored (the default collation).</summary>
        static int Compare(object a, object b)
        {
            if (IsNumber(a) && IsNumber(b)) return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b));
            if (IsNumber(a) || IsNumber(b))
            {
                decimal da, db;
                string sa = Convert.ToString(a, CultureInfo.InvariantCulture), sb = Convert.ToString(b, CultureInfo.InvariantCulture);
                if (!decimal.TryParse(sa, NumberStyles.Number, CultureInfo.InvariantCulture, out da) || !decimal.TryParse(sb, NumberStyles.Number, CultureInfo.InvariantCulture, out db))
                {
                    throw Error(245, "Conversion failed when converting the varchar value '" + (IsNumber(a) ? sb : sa) + "' to data type int.");
                }
                return da.CompareTo(db);
            }
            return string.Compare(Convert.ToString(a, CultureInfo.InvariantCulture).TrimEnd(), Convert.ToString(b, CultureInfo.InvariantCulture).TrimEnd(), StringComparison.OrdinalIgnoreCase);
        }

        static bool IsNumber(object o)
        {
            return o is int || o is short || o is byte || o is long || o is decimal || o is bool;
        }

        // ------------------------------------------------------------ functions

        object Function()
        {
            TSqlToken t = Next();
            string name = t.Text.ToUpperInvariant();
            Expect("(");
            var args = new List<object>();
            if (!Accept(")"))
            {
                do args.Add(Literal()); while (Accept(","));
                Expect(")");
            }
            switch (name)
            {
                case "SERVERPROPERTY":
                    // ProductVersion; any other property name gives NULL, as SQL Server does for unknown ones.
                    bool version = args.Count == 1 && "ProductVersion".Equals(Convert.ToString(args[0]), StringComparison.OrdinalIgnoreCase);
                    return version ? m_inst.Version : null;
                case "DB_ID":
                    if (args.Count == 0) return CurrentDatabase().Id;
                    var db = m_inst.GetDatabase(Convert.ToString(args[0]));
                    return db == null ? null : (object)db.Id;
                default:
                    throw Error(195, "'" + t.Text + "' is not a recognized built-in function name.", 15);
            }
        }

        // ------------------------------------------------------------ sources

        DataTable Source(List<string> parts)
        {
            string obj = parts.Last().ToLowerInvariant();
            string schema = parts.Count >= 2 ? parts[parts.Count - 2].ToLowerInvariant() : "";
            string dbName = parts.Count >= 3 ? parts[parts.Count - 3] : m_session.Database;
            InstanceState st = m_inst.Snapshot();
            DatabaseState scope = st.Databases.FirstOrDefault(d => SqlInstance.SameName(d.Name, dbName));
            if (scope == null)
            {
                throw Error(911, "Database '" + dbName + "' does not exist. Make sure that the name is entered correctly.");
            }
            bool sys = schema == "sys" || (schema == "" && obj.StartsWith("sys"));
            if (sys || schema == "dbo" && obj == "sysprocesses")
            {
                switch (obj)
                {
                    case "databases": return Databases(st);
                    case "database_files": return Files(scope);
                    case "data_spaces": return DataSpaces(scope);
                    case "sysprocesses": return Processes(st);
                    case "database_filestream_options":
                        if (m_inst.VersionMajor >= 11) return FilestreamOptions(st);
                        break;
                }
            }
            throw Error(208, "Invalid object name '" + string.Join(".", parts) + "'.");
        }

        static DataTable Table(params object[] columns)
        {
            var t = new DataTable();
            for (int i = 0; i < columns.Length; i += 2) t.Columns.Add((string)columns[i], (Type)columns[i + 1]);
            return t;
        }

        static readonly string[] States = { "ONLINE", "RESTORING", "RECOVERING", "RECOVERY_PENDING", "SUSPECT", "EMERGENCY", "OFFLINE" };

        /// <summary>sys.databases (documented columns and types, in their order).</summary>
        static DataTable Databases(InstanceState st)
        {
            Type s = typeof(string), i = typeof(int), b = typeof(bool), y = typeof(byte);
            DataTable t = Table("name", s, "database_id", i, "source_database_id", i, "create_date", typeof(DateTime),
                "compatibility_level", y, "collation_name", s, "user_access", y, "user_access_desc", s,
                "is_read_only", b, "is_auto_close_on", b, "is_auto_shrink_on", b, "state", y, "state_desc", s,
                "is_in_standby", b, "is_cleanly_shutdown", b, "is_supplemental_logging_enabled", b,
                "snapshot_isolation_state", y, "snapshot_isolation_state_desc", s, "is_read_committed_snapshot_on", b,
                "recovery_model", y, "recovery_model_desc", s, "page_verify_option", y, "page_verify_option_desc", s,
                "is_auto_create_stats_on", b, "is_auto_update_stats_on", b, "is_auto_update_stats_async_on", b,
                "is_ansi_null_default_on", b, "is_ansi_nulls_on", b, "is_ansi_padding_on", b, "is_ansi_warnings_on", b,
                "is_arithabort_on", b, "is_concat_null_yields_null_on", b, "is_numeric_roundabort_on", b,
                "is_quoted_identifier_on", b, "is_recursive_triggers_on", b, "is_cursor_close_on_commit_on", b,
                "is_local_cursor_default", b, "is_fulltext_enabled", b, "is_trustworthy_on", b, "is_db_chaining_on", b,
                "is_parameterization_forced", b, "is_master_key_encrypted_by_server", b, "is_published", b,
                "is_subscribed", b, "is_merge_published", b, "is_distributor", b, "is_sync_with_backup", b,
                "service_broker_guid", typeof(Guid), "is_broker_enabled", b, "log_reuse_wait", y, "log_reuse_wait_desc", s,
                "is_date_correlation_on", b);
            string[] access = { "MULTI_USER", "SINGLE_USER", "RESTRICTED_USER" };
            string[] recovery = { null, "FULL", "BULK_LOGGED", "SIMPLE" };
            string[] verify = { "NONE", "TORN_PAGE_DETECTION", "CHECKSUM" };
            foreach (DatabaseState d in st.Databases.OrderBy(x => x.Id))
            {
                DatabaseOptionsState o = d.Options;
                int state = Array.IndexOf(States, d.Status);
                t.Rows.Add(d.Name, d.Id, DBNull.Value, d.CreateDate, (byte)d.CompatibilityLevel, "SQL_Latin1_General_CP1_CI_AS",
                    (byte)o.UserAccess, access[o.UserAccess], o.ReadOnly, o.AutoClose, o.AutoShrink, (byte)state, d.Status,
                    false, false, false, (byte)0, "OFF", false,
                    (byte)o.RecoveryModel, recovery[o.RecoveryModel], (byte)o.PageVerify, verify[o.PageVerify],
                    o.AutoCreateStatistics, o.AutoUpdateStatistics, o.AutoUpdateStatisticsAsync,
                    o.AnsiNullDefault, o.AnsiNullsEnabled, o.AnsiPaddingEnabled, o.AnsiWarningsEnabled,
                    o.ArithmeticAbortEnabled, o.ConcatenateNullYieldsNull, o.NumericRoundAbortEnabled,
                    o.QuotedIdentifiersEnabled, o.RecursiveTriggersEnabled, o.CloseCursorsOnCommitEnabled,
                    o.LocalCursorsDefault, true, o.Trustworthy, o.DatabaseOwnershipChaining,
                    o.IsParameterizationForced, false, false, false, false, false, false,
                    o.ServiceBrokerGuid, o.BrokerEnabled, (byte)0, "NOTHING", o.DateCorrelationOptimization);
            }
            return t;
        }

        static List<string> FileGroups(DatabaseState d)
        {
            return d.Files.Where(f => f.Type != "L").Select(f => f.FileGroup ?? "PRIMARY").Distinct(StringComparer.OrdinalIgnoreCase)
                .OrderBy(g => g.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) ? 0 : 1).ToList();
        }

        /// <summary>sys.database_files of one database.</summary>
        static DataTable Files(DatabaseState d)
        {
            Type s = typeof(string), i = typeof(int), y = typeof(byte), b = typeof(bool);
            DataTable t = Table("file_id", i, "file_guid", typeof(Guid), "type", y, "type_desc", s,
                "data_space_id", i, "name", s, "physical_name", s, "state", y, "state_desc", s, "size", i, "max_size", i,
                "growth", i, "is_media_read_only", b, "is_read_only", b, "is_sparse", b, "is_percent_growth", b);
            List<string> groups = FileGroups(d);
            foreach (DatabaseFileState f in d.Files.OrderBy(x => x.Id))
            {
                bool log = f.Type == "L";
                int space = log ? 0 : groups.FindIndex(g => g.Equals(f.FileGroup ?? "PRIMARY", StringComparison.OrdinalIgnoreCase)) + 1;
                t.Rows.Add(f.Id, f.UniqueId, (byte)(log ? 1 : 0), log ? "LOG" : "ROWS", space, f.LogicalName,
                    f.PhysicalName, (byte)(d.Status == "OFFLINE" ? 6 : 0), d.Status == "OFFLINE" ? "OFFLINE" : "ONLINE",
                    (int)(f.SizeKB / 8), -1, log ? 10 : 128, false, false, false, log);
            }
            return t;
        }

        /// <summary>sys.data_spaces of one database: its file groups (type FG).</summary>
        static DataTable DataSpaces(DatabaseState d)
        {
            DataTable t = Table("name", typeof(string), "data_space_id", typeof(int), "type", typeof(string), "type_desc", typeof(string), "is_default", typeof(bool));
            List<string> groups = FileGroups(d);
            for (int i = 0; i < groups.Count; i++) t.Rows.Add(groups[i], i + 1, "FG", "ROWS_FILEGROUP", i == 0);
            return t;
        }

        /// <summary>sys.database_filestream_options (SQL Server 2012 and later).</summary>
        static DataTable FilestreamOptions(InstanceState st)
        {
            DataTable t = Table("database_id", typeof(int), "directory_name", typeof(string), "non_transacted_access", typeof(byte), "non_transacted_access_desc", typeof(string));
            // The store keeps SMO's values (0 off, 1 read only, 2 full); the view codes full access as 3.
            string[] desc = { "NONE", "READ_ONLY", "FULL" };
            foreach (DatabaseState d in st.Databases.OrderBy(x => x.Id))
            {
                int a = d.FilestreamNonTransactedAccess;
                t.Rows.Add(d.Id, (object)d.FilestreamDirectoryName ?? DBNull.Value, (byte)(a == 2 ? 3 : a), desc[a]);
            }
            return t;
        }

        /// <summary>sysprocesses: one row per session.</summary>
        static DataTable Processes(InstanceState st)
        {
            Type h = typeof(short), s = typeof(string);
            DataTable t = Table("spid", h, "kpid", h, "blocked", h, "dbid", h, "uid", h, "login_time", typeof(DateTime),
                "last_batch", typeof(DateTime), "status", s, "hostname", s, "program_name", s, "cmd", s, "loginame", s);
            foreach (SessionState p in st.Sessions.OrderBy(x => x.Spid))
            {
                var db = st.Databases.FirstOrDefault(d => SqlInstance.SameName(d.Name, p.Database));
                t.Rows.Add((short)p.Spid, (short)0, (short)0, (short)(db == null ? 0 : db.Id), (short)1, p.LoginTime, p.LoginTime,
                    "sleeping", SqlStore.MachineName, ".Net SqlClient Data Provider", "AWAITING COMMAND", p.Login);
            }
            return t;
        }
    }
}
