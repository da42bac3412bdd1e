// Stand-in for SQL Server: the T-SQL interpreter's statements that change the server: ALTER
// DATABASE SET, BACKUP DATABASE, RESTORE DATABASE, CREATE / DROP DATABASE.
using System;
using System.Collections.Generic;
using System.Linq;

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
            { "RECURSIVE_TRIGGERS", "RecursiveTriggersEnabled" },
        };

        void AlterDatabase()
        {
            string name = Ident();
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
                    case "PAGE_VERIFY":
                        o.PageVerify = Choice("NONE", "TORN_PAGE_DETECTION", "CHECKSUM");
                        options = true;
                        break;
                    case "RECOVERY":
                        o.RecoveryModel = Choice("", "FULL", "BULK_LOGGED", "SIMPLE");
                        options = true;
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
                    // The delay after ROLLBACK AFTER is parsed and dropped, NO_WAIT has no effect,
                    // and the sessions are killed at once below. SQL Server waits the given
                    // seconds before rolling back, and with NO_WAIT it fails at once if the change
                    // cannot take effect immediately.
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

        /// <summary>WITH options: name [= value], comma separated.</summary>
        List<KeyValuePair<string, object>> WithOptions()
        {
            var list = new List<KeyValuePair<string, object>>();
            if (!Accept("WITH")) return list;
            do
            {
                string opt = Next().Text.ToUpperInvariant();
                list.Add(new KeyValuePair<string, object>(opt, Accept("=") ? Literal() : null));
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
            Expect("DATABASE");
            req.Database = Ident();
            Expect("TO");
            req.Devices = Devices();
            var with = WithOptions();
            foreach (var w in with)
            {
                switch (w.Key)
                {
                    case "NOINIT": case "NOFORMAT": case "SKIP": case "NOREWIND": case "NOUNLOAD": case "STATS":
                        break;
                    case "NAME": req.Name = Convert.ToString(w.Value); break;
                    case "NO_COMPRESSION":
                        if (m_inst.VersionMajor < 10) throw Error(155, "'" + w.Key + "' is not a recognized BACKUP option.", 15);
                        break;
                    // Only the options listed above are accepted, and all of them except NAME are
                    // ignored. Common BACKUP options such as INIT, FORMAT, COPY_ONLY, CHECKSUM and
                    // COMPRESSION, which SQL Server supports, end here in error 155.
                    default:
                        throw Error(155, "'" + w.Key + "' is not a recognized BACKUP option.", 15);
                }
            }
            m_inst.Backup(req, Operation(with));
        }

        void Restore()
        {
            var req = new RestoreRequest { UserName = m_session.Login };
            Expect("DATABASE");
            req.Database = Ident();
            Expect("FROM");
            req.Devices = Devices();
            var with = WithOptions();
            foreach (var w in with)
            {
                switch (w.Key)
                {
                    case "FILE": req.FileNumber = Convert.ToInt32(w.Value); break;
                    case "REPLACE": req.Replace = true; break;
                    case "STATS": case "NOUNLOAD":
                        break;
                    // MOVE, RECOVERY and NORECOVERY, which SQL Server's RESTORE accepts, end here
                    // in error 155.
                    default:
                        throw Error(155, "'" + w.Key + "' is not a recognized RESTORE option.", 15);
                }
            }
            if (SqlInstance.SameName(req.Database, "master") && !m_inst.Snapshot().SingleUser)
            {
                throw new SqlStoreException(3108, "To restore the master database, the server must be running in single-user mode. For information about starting in single-user mode, see \"How to: Start an Instance of SQL Server (sqlservr.exe)\" in Books Online.")
                    .Then(3013, "RESTORE DATABASE is terminating abnormally.");
            }
            m_inst.Restore(req, Operation(with));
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
                // Given file specifications without FOR ATTACH, SQL Server creates the files at
                // the given paths. Here that case fails with 5105.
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
