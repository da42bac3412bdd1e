// Stand-in for SQL Server: the T-SQL interpreter's statements that change the server: ALTER
// DATABASE, BACKUP, RESTORE, CREATE / DROP DATABASE.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;

namespace SqlServerStandIn
{
    public static class TSqlHooks
    {
        /// <summary>Set by a front that keeps pooled connections (the TDS listener): ends the idle ones
        /// in a database, as a client's pool does with idle connections, before SET OFFLINE waits
        /// for them.</summary>
        public static Action<SqlInstance, string> ReleaseIdleSessions;
    }

    partial class TSqlBatch
    {
        // ------------------------------------------------------------ ALTER DATABASE

        static readonly Dictionary<string, string> OnOff = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "ANSI_NULL_DEFAULT", "AnsiNullDefault" }, { "ANSI_NULLS", "AnsiNullsEnabled" }, { "ANSI_PADDING", "AnsiPaddingEnabled" },
            { "ANSI_WARNINGS", "AnsiWarningsEnabled" }, { "ARITHABORT", "ArithmeticAbortEnabled" }, { "AUTO_CLOSE", "AutoClose" },
            { "AUTO_CREATE_STATISTICS", "AutoCreateStatistics" }, { "AUTO_SHRINK", "AutoShrink" },
            { "AUTO_UPDATE_STATISTICS", "AutoUpdateStatistics" }, { "AUTO_UPDATE_STATISTICS_ASYNC", "AutoUpdateStatisticsAsync" },
            { "CURSOR_CLOSE_ON_COMMIT", "CloseCursorsOnCommitEnabled" }, { "CONCAT_NULL_YIELDS_NULL", "ConcatenateNullYieldsNull" },
            { "DB_CHAINING", "DatabaseOwnershipChaining" }, { "DATE_CORRELATION_OPTIMIZATION", "DateCorrelationOptimization" },
            { "NUMERIC_ROUNDABORT", "NumericRoundAbortEnabled" }, { "QUOTED_IDENTIFIER", "QuotedIdentifiersEnabled" },
            { "RECURSIVE_TRIGGERS", "RecursiveTriggersEnabled" }, { "TRUSTWORTHY", "Trustworthy" },
        };

        void AlterDatabase()
        {
            string name = Ident();
            if (Accept("MODIFY"))
            {
                Expect("NAME"); Expect("=");
                m_inst.RenameDatabase(name, Ident());
                return;
            }
            Expect("SET");
            var actions = new List<Action>();
            DatabaseState db = m_inst.GetDatabase(name);
            if (db == null) throw Error(5011, "User does not have permission to alter database '" + name + "', the database does not exist, or the database is not in a state that allows access checks.", 14);
            DatabaseOptionsState o = db.Options.Clone();
            bool options = false;
            do
            {
                string opt = Ident().ToUpperInvariant();
                string field;
                if (OnOff.TryGetValue(opt, out field))
                {
                    bool on = Accept("ON");
                    if (!on && !Accept("OFF")) throw Syntax();
                    typeof(DatabaseOptionsState).GetField(field).SetValue(o, on);
                    options = true;
                    continue;
                }
                switch (opt)
                {
                    case "ENABLE_BROKER": o.BrokerEnabled = true; options = true; break;
                    case "DISABLE_BROKER": o.BrokerEnabled = false; options = true; break;
                    case "NEW_BROKER": actions.Add(() => m_inst.NewBroker(name)); break;
                    case "READ_ONLY": o.ReadOnly = true; options = true; break;
                    case "READ_WRITE": o.ReadOnly = false; options = true; break;
                    case "MULTI_USER": o.UserAccess = 0; options = true; break;
                    case "SINGLE_USER": o.UserAccess = 1; options = true; break;
                    case "RESTRICTED_USER": o.UserAccess = 2; options = true; break;
                    case "OFFLINE":
                        actions.Add(() =>
                        {
                            if (TSqlHooks.ReleaseIdleSessions != null) TSqlHooks.ReleaseIdleSessions(m_inst, name);
                            m_inst.SetOffline(name);
                        });
                        break;
                    case "ONLINE": actions.Add(() => m_inst.SetOnline(name)); break;
                    case "PARAMETERIZATION":
                        if (Accept("FORCED")) o.IsParameterizationForced = true;
                        else { Expect("SIMPLE"); o.IsParameterizationForced = false; }
                        options = true;
                        break;
                    case "CURSOR_DEFAULT":
                        if (Accept("LOCAL")) o.LocalCursorsDefault = true;
                        else { Expect("GLOBAL"); o.LocalCursorsDefault = false; }
                        options = true;
                        break;
                    case "PAGE_VERIFY":
                        o.PageVerify = Choice("NONE", "TORN_PAGE_DETECTION", "CHECKSUM");
                        options = true;
                        break;
                    case "RECOVERY":
                        o.RecoveryModel = Choice("", "FULL", "BULK_LOGGED", "SIMPLE");
                        options = true;
                        break;
                    case "COMPATIBILITY_LEVEL":
                        Expect("=");
                        int level = Convert.ToInt32(Literal());
                        actions.Add(() => m_inst.SetCompatibilityLevel(name, level));
                        break;
                    case "FILESTREAM":
                        Filestream(name, db, actions);
                        break;
                    default:
                        m_pos--;
                        throw Syntax();
                }
            } while (Accept(","));
            bool rollback = false;
            if (Accept("WITH"))
            {
                if (Accept("ROLLBACK"))
                {
                    rollback = true;
                    if (!Accept("IMMEDIATE")) { Expect("AFTER"); Literal(); Accept("SECONDS"); }
                }
                else Expect("NO_WAIT");
            }
            if ((db.Name == "master" || db.Name == "tempdb") && (o.UserAccess != db.Options.UserAccess || o.ReadOnly != db.Options.ReadOnly))
            {
                throw Error(5058, "Option '" + (o.ReadOnly != db.Options.ReadOnly ? "READ_ONLY" : "SINGLE_USER") + "' cannot be set in database '" + db.Name + "'.");
            }
            if (rollback) m_inst.KillSessions(db.Name, m_session);
            if (options) m_inst.SetOptions(db.Name, o);
            foreach (Action a in actions) a();
        }

        int Choice(params string[] values)
        {
            string v = Ident();
            int i = Array.FindIndex(values, x => x.Length > 0 && x.Equals(v, StringComparison.OrdinalIgnoreCase));
            if (i < 0) { m_pos--; throw Syntax(); }
            return i;
        }

        void Filestream(string name, DatabaseState db, List<Action> actions)
        {
            Expect("(");
            string dir = db.FilestreamDirectoryName;
            int access = db.FilestreamNonTransactedAccess;
            do
            {
                string opt = Ident().ToUpperInvariant();
                Expect("=");
                if (opt == "NON_TRANSACTED_ACCESS") access = Choice("OFF", "READ_ONLY", "FULL");
                else if (opt == "DIRECTORY_NAME") dir = Convert.ToString(Literal());
                else { m_pos -= 2; throw Syntax(); }
            } while (Accept(","));
            Expect(")");
            actions.Add(() => m_inst.SetFilestream(name, dir, access));
        }

        // ------------------------------------------------------------ BACKUP / RESTORE

        List<string> Devices()
        {
            var devices = new List<string>();
            do
            {
                Expect("DISK");
                Expect("=");
                devices.Add(Convert.ToString(Literal()));
            } while (Accept(","));
            return devices;
        }

        /// <summary>WITH options: name [= value] or MOVE 'a' TO 'b', comma separated.</summary>
        List<KeyValuePair<string, object>> WithOptions()
        {
            var list = new List<KeyValuePair<string, object>>();
            if (!Accept("WITH")) return list;
            do
            {
                string opt = Next().Text.ToUpperInvariant();
                object value = null;
                if (opt == "MOVE")
                {
                    string logical = Convert.ToString(Literal());
                    Expect("TO");
                    value = new KeyValuePair<string, string>(logical, Convert.ToString(Literal()));
                }
                else if (Accept("=")) value = Literal();
                list.Add(new KeyValuePair<string, object>(opt, value));
            } while (Accept(","));
            return list;
        }

        StoreOperation Operation(List<KeyValuePair<string, object>> with)
        {
            var op = new StoreOperation();
            foreach (var w in with.Where(w => w.Key == "STATS")) op.Stats = w.Value == null ? 10 : Convert.ToInt32(w.Value);
            return op;
        }

        void Backup()
        {
            var req = new BackupRequest { UserName = m_session.Login };
            if (Accept("LOG")) req.Action = 2;
            else Expect("DATABASE");
            req.Database = Ident();
            Expect("TO");
            req.Devices = Devices();
            var with = WithOptions();
            int major = m_inst.VersionMajor;
            foreach (var w in with)
            {
                switch (w.Key)
                {
                    case "INIT": case "FORMAT": req.Initialize = true; break;
                    case "NOINIT": case "NOFORMAT": case "SKIP": case "NOSKIP": case "REWIND": case "NOREWIND":
                    case "UNLOAD": case "NOUNLOAD": case "STATS": case "CHECKSUM": case "NO_CHECKSUM": case "COPY_ONLY":
                    case "CONTINUE_AFTER_ERROR": case "STOP_ON_ERROR": case "NO_TRUNCATE": case "NORECOVERY":
                    case "MEDIANAME": case "MEDIADESCRIPTION": case "RETAINDAYS":
                        break;
                    case "NAME": req.Name = Convert.ToString(w.Value); break;
                    case "DESCRIPTION": req.Description = Convert.ToString(w.Value); break;
                    case "EXPIREDATE": req.ExpirationDate = DateTime.Parse(Convert.ToString(w.Value), CultureInfo.InvariantCulture); break;
                    case "DIFFERENTIAL": req.Incremental = true; break;
                    case "COMPRESSION": case "NO_COMPRESSION":
                        if (major < 10) throw Error(155, "'" + w.Key + "' is not a recognized BACKUP option.", 15);
                        req.Compression = w.Key == "COMPRESSION";
                        break;
                    case "TRUNCATE_ONLY": case "NO_LOG":
                        if (major >= 10 || req.Action != 2) throw Error(155, "'" + w.Key + "' is not a recognized BACKUP option.", 15);
                        req.TruncateOnly = true;
                        break;
                    default:
                        throw Error(155, "'" + w.Key + "' is not a recognized BACKUP option.", 15);
                }
            }
            m_inst.Backup(req, Operation(with));
        }

        void Restore()
        {
            if (Accept("HEADERONLY") || Accept("FILELISTONLY") || Accept("VERIFYONLY"))
            {
                string kind = m_tok[m_pos - 1].Text.ToUpperInvariant();
                Expect("FROM");
                List<string> devices = Devices();
                var with = WithOptions();
                int file = with.Where(w => w.Key == "FILE").Select(w => Convert.ToInt32(w.Value)).DefaultIfEmpty(1).First();
                if (kind == "HEADERONLY") m_result.Tables.Add(m_inst.ReadBackupHeader(devices[0]));
                else if (kind == "FILELISTONLY") m_result.Tables.Add(m_inst.ReadFileList(devices[0], file));
                else
                {
                    string message;
                    if (!m_inst.VerifyBackup(devices, file, out message))
                    {
                        throw new SqlStoreException(3013, message ?? "VERIFY DATABASE is terminating abnormally.");
                    }
                }
                return;
            }
            var req = new RestoreRequest { UserName = m_session.Login };
            if (Accept("LOG")) req.Action = 4;
            else Expect("DATABASE");
            req.Database = Ident();
            Expect("FROM");
            req.Devices = Devices();
            var with2 = WithOptions();
            foreach (var w in with2)
            {
                switch (w.Key)
                {
                    case "FILE": req.FileNumber = Convert.ToInt32(w.Value); break;
                    case "REPLACE": req.Replace = true; break;
                    case "NORECOVERY": req.NoRecovery = true; break;
                    case "RECOVERY": req.NoRecovery = false; break;
                    case "MOVE":
                        var move = (KeyValuePair<string, string>)w.Value;
                        req.Relocate[move.Key] = move.Value;
                        break;
                    case "STATS": case "NOUNLOAD": case "UNLOAD": case "REWIND": case "NOREWIND": case "CHECKSUM":
                    case "NO_CHECKSUM": case "KEEP_REPLICATION": case "CONTINUE_AFTER_ERROR": case "STOP_ON_ERROR":
                        break;
                    default:
                        throw Error(155, "'" + w.Key + "' is not a recognized RESTORE option.", 15);
                }
            }
            if (SqlInstance.SameName(req.Database, "master") && !m_inst.Snapshot().SingleUser)
            {
                throw new SqlStoreException(3108, "To restore the master database, the server must be running in single-user mode. For information about starting in single-user mode, see \"How to: Start an Instance of SQL Server (sqlservr.exe)\" in Books Online.")
                    .Then(3013, "RESTORE DATABASE is terminating abnormally.");
            }
            m_inst.Restore(req, Operation(with2));
        }

        // ------------------------------------------------------------ CREATE / DROP

        void Create()
        {
            Expect("DATABASE");
            string name = Ident();
            var files = new List<string>();
            if (Accept("ON"))
            {
                Accept("PRIMARY");
                FileSpecs(files);
                if (Accept("LOG")) { Expect("ON"); FileSpecs(files); }
            }
            if (Accept("FOR"))
            {
                string how = Ident().ToUpperInvariant();
                if (how != "ATTACH" && how != "ATTACH_REBUILD_LOG") { m_pos--; throw Syntax(); }
                m_inst.AttachDatabase(name, files, m_session.Login, how == "ATTACH_REBUILD_LOG");
                return;
            }
            if (files.Count > 0)
            {
                throw Error(5105, "A file activation error occurred. The stand-in creates a new database's files only in its default data folder.");
            }
            m_inst.CreateDatabase(m_session, name);
        }

        void FileSpecs(List<string> files)
        {
            do
            {
                Expect("(");
                do
                {
                    string key = Ident().ToUpperInvariant();
                    Expect("=");
                    object v = Peek.Kind == 'w' ? Next().Text : Literal();
                    if (Peek.Kind == 'w' && (Peek.Is("KB") || Peek.Is("MB") || Peek.Is("GB") || Peek.Is("TB") || Peek.Text == "%")) m_pos++;
                    if (key == "FILENAME") files.Add(Convert.ToString(v));
                } while (Accept(","));
                Expect(")");
            } while (Accept(",") );
        }

        void Drop()
        {
            Expect("DATABASE");
            do m_inst.DropDatabase(Ident()); while (Accept(","));
        }
    }
}
