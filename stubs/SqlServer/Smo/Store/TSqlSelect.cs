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
                // A select item can only be a column, a literal or a function call. SELECT *,
                // arithmetic and other expressions, which SQL Server evaluates, fail here as
                // syntax.
                if (Peek.Kind == 's' || Peek.Kind == 'n' || Peek.Is("NULL") || (Peek.Kind == 'w' && m_tok[m_pos + 1].Text == "("))
                    item.Value = Literal();
                else item.Column = Name().Last();
                if (Accept("AS")) item.Alias = Ident();
                items.Add(item);
            } while (Accept(","));

            DataTable source = null;
            // Only FROM with one object and WHERE are read. JOIN, ORDER BY, GROUP BY and a table
            // alias, which SQL Server accepts, leave tokens behind that then fail as syntax when
            // read as a new statement.
            if (Accept("FROM")) source = Source(Name());
            var conditions = new List<Condition>();
            if (Accept("WHERE"))
            {
                // Conditions are joined only with AND and compared only with =, != or <>. OR, IS
                // NULL, LIKE, IN, < and >, which SQL Server supports, fail as syntax.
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
                    result.Columns.Add(Unique(result, item.Alias ?? dc.ColumnName), dc.DataType);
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
                // The string side is parsed as a decimal, so '1.5' compared with an int column is
                // simply unequal here. SQL Server converts the string to int and fails with error
                // 245.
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
                    // Functions other than SERVERPROPERTY and DB_ID, such as DB_NAME, which SQL
                    // Server provides, end here in error 195.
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
            // Only the views listed above are found. Other catalog views and any user table, which
            // SQL Server resolves, give 208.
            throw Error(208, "Invalid object name '" + string.Join(".", parts) + "'.");
        }

        static DataTable Table(params object[] columns)
        {
            var t = new DataTable();
            for (int i = 0; i < columns.Length; i += 2) t.Columns.Add((string)columns[i], (Type)columns[i + 1]);
            return t;
        }

        /// <summary>sys.databases: the columns 005 selects, in their documented order and types.</summary>
        static DataTable Databases(InstanceState st)
        {
            // Only these columns exist here. SQL Server's sys.databases has more, such as
            // create_date, compatibility_level and collation_name, and selecting one of them here
            // gives error 207.
            Type s = typeof(string), i = typeof(int), b = typeof(bool), y = typeof(byte);
            DataTable t = Table("name", s, "database_id", i, "user_access", y, "is_read_only", b, "is_auto_close_on", b,
                "is_auto_shrink_on", b, "state_desc", s, "recovery_model", y, "page_verify_option", y,
                "is_auto_create_stats_on", b, "is_auto_update_stats_on", b, "is_auto_update_stats_async_on", b,
                "is_ansi_null_default_on", b, "is_ansi_nulls_on", b, "is_ansi_padding_on", b, "is_ansi_warnings_on", b,
                "is_arithabort_on", b, "is_concat_null_yields_null_on", b, "is_numeric_roundabort_on", b,
                "is_quoted_identifier_on", b, "is_recursive_triggers_on", b, "is_cursor_close_on_commit_on", b,
                "is_local_cursor_default", b, "is_db_chaining_on", b, "is_parameterization_forced", b,
                "is_broker_enabled", b, "is_date_correlation_on", b);
            foreach (DatabaseState d in st.Databases.OrderBy(x => x.Id))
            {
                DatabaseOptionsState o = d.Options;
                t.Rows.Add(d.Name, d.Id, (byte)o.UserAccess, o.ReadOnly, o.AutoClose, o.AutoShrink, d.Status,
                    (byte)o.RecoveryModel, (byte)o.PageVerify,
                    o.AutoCreateStatistics, o.AutoUpdateStatistics, o.AutoUpdateStatisticsAsync,
                    o.AnsiNullDefault, o.AnsiNullsEnabled, o.AnsiPaddingEnabled, o.AnsiWarningsEnabled,
                    o.ArithmeticAbortEnabled, o.ConcatenateNullYieldsNull, o.NumericRoundAbortEnabled,
                    o.QuotedIdentifiersEnabled, o.RecursiveTriggersEnabled, o.CloseCursorsOnCommitEnabled,
                    o.LocalCursorsDefault, o.DatabaseOwnershipChaining, o.IsParameterizationForced,
                    o.BrokerEnabled, o.DateCorrelationOptimization);
            }
            return t;
        }

        static List<string> FileGroups(DatabaseState d)
        {
            return d.Files.Where(f => f.Type != "L").Select(f => f.FileGroup ?? "PRIMARY").Distinct(StringComparer.OrdinalIgnoreCase)
                .OrderBy(g => g.Equals("PRIMARY", StringComparison.OrdinalIgnoreCase) ? 0 : 1).ToList();
        }

        /// <summary>sys.database_files of one database: the columns 005 selects, in their documented order.</summary>
        static DataTable Files(DatabaseState d)
        {
            Type s = typeof(string), i = typeof(int);
            DataTable t = Table("file_id", i, "data_space_id", i, "name", s, "physical_name", s, "size", i);
            List<string> groups = FileGroups(d);
            foreach (DatabaseFileState f in d.Files.OrderBy(x => x.Id))
            {
                int space = f.Type == "L" ? 0 : groups.FindIndex(g => g.Equals(f.FileGroup ?? "PRIMARY", StringComparison.OrdinalIgnoreCase)) + 1;
                t.Rows.Add(f.Id, space, f.LogicalName, f.PhysicalName, (int)(f.SizeKB / 8));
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

        /// <summary>sysprocesses: one row per session (spid and dbid, the columns 005 uses).</summary>
        static DataTable Processes(InstanceState st)
        {
            // Only spid and dbid exist here. SQL Server's sysprocesses also has columns such as
            // status, loginame, hostname and program_name.
            DataTable t = Table("spid", typeof(short), "dbid", typeof(short));
            foreach (SessionState p in st.Sessions.OrderBy(x => x.Spid))
            {
                var db = st.Databases.FirstOrDefault(d => SqlInstance.SameName(d.Name, p.Database));
                t.Rows.Add((short)p.Spid, (short)(db == null ? 0 : db.Id));
            }
            return t;
        }
    }
}
