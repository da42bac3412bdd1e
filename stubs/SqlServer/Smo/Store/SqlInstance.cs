// Stand-in for SQL Server: one instance of the store (catalog, logins, sessions and database files
// on disk). See SqlStore.cs for the API summary.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml.Serialization;

namespace SqlServerStandIn
{
    public partial class SqlInstance
    {
        static readonly object s_processLock = new object();
        static readonly XmlSerializer s_stateXml = new XmlSerializer(typeof(InstanceState));
        static readonly XmlSerializer s_primaryXml = new XmlSerializer(typeof(DatabaseState));
        const string PrimaryMagic = "SQLSTANDIN-MDF 1";
        const string LogMagic = "SQLSTANDIN-LDF 1";

        public string Name { get; private set; }

        internal SqlInstance(string name)
        {
            Name = name;
        }

        public string InstanceDirectory { get { return Path.Combine(SqlStore.Root, Name); } }
        internal string StateFile { get { return Path.Combine(InstanceDirectory, "instance.xml"); } }
        string LockFile { get { return Path.Combine(InstanceDirectory, "instance.lock"); } }
        internal string LocalDataDirectory { get { return Path.Combine(InstanceDirectory, "DATA"); } }

        /// <summary>Default data folder in Windows form (where CreateDatabase puts files).</summary>
        public string DataDirectory { get { return SqlStore.WindowsPath(LocalDataDirectory); } }

        /// <summary>MACHINE or MACHINE\INSTANCE, as @@SERVERNAME gives it.</summary>
        public string ServerName
        {
            get { return Name == SqlStore.DefaultInstance ? SqlStore.MachineName : SqlStore.MachineName + "\\" + Name; }
        }

        public string Version { get { return Snapshot().Version; } }
        public int VersionMajor { get { return SqlStore.ParseMajor(Version); } }

        // ---------------------------------------------------------------- catalog I/O

        [ThreadStatic] static InstanceState t_current;
        [ThreadStatic] static string t_currentFile;

        /// <summary>Runs an update of the catalog under the instance lock (one process and thread at a
        /// time); a call made inside another on the same thread works on the same catalog.</summary>
        internal T Update<T>(Func<InstanceState, T> change)
        {
            return Locked(change, true);
        }

        T Locked<T>(Func<InstanceState, T> change, bool save)
        {
            if (t_current != null && t_currentFile == StateFile)
            {
                return change(t_current);
            }
            lock (s_processLock)
            {
                Directory.CreateDirectory(InstanceDirectory);
                FileStream lockStream = null;
                for (int i = 0; lockStream == null; i++)
                {
                    try
                    {
                        lockStream = new FileStream(LockFile, FileMode.CreateNew, FileAccess.Write, FileShare.None);
                    }
                    catch (IOException)
                    {
                        if (i > 200 && File.Exists(LockFile) && File.GetLastWriteTimeUtc(LockFile) < DateTime.UtcNow.AddSeconds(-30))
                        {
                            File.Delete(LockFile);   // left by a process that died
                        }
                        Thread.Sleep(10);
                    }
                }
                try
                {
                    InstanceState st = Load();
                    t_current = st;
                    t_currentFile = StateFile;
                    T result = change(st);
                    if (save)
                    {
                        string tmp = StateFile + ".tmp";
                        using (var w = new StreamWriter(tmp, false, Encoding.UTF8))
                        {
                            s_stateXml.Serialize(w, st);
                        }
                        if (File.Exists(StateFile)) File.Delete(StateFile);
                        File.Move(tmp, StateFile);
                    }
                    return result;
                }
                finally
                {
                    t_current = null;
                    t_currentFile = null;
                    lockStream.Dispose();
                    File.Delete(LockFile);
                }
            }
        }

        internal void Update(Action<InstanceState> change)
        {
            Update<bool>(st => { change(st); return true; });
        }

        InstanceState Load()
        {
            if (!File.Exists(StateFile))
            {
                return new InstanceState { Name = Name };
            }
            using (var r = new StreamReader(StateFile, Encoding.UTF8))
            {
                return (InstanceState)s_stateXml.Deserialize(r);
            }
        }

        /// <summary>A copy of the whole catalog (changes to it are not saved).</summary>
        public InstanceState Snapshot()
        {
            return Locked(st => st, false);
        }

        /// <summary>A copy of one database's catalog entry, or null.</summary>
        public DatabaseState GetDatabase(string name)
        {
            return Snapshot().Databases.FirstOrDefault(d => SameName(d.Name, name));
        }

        internal static bool SameName(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }

        static DatabaseState Find(InstanceState st, string name)
        {
            var db = st.Databases.FirstOrDefault(d => SameName(d.Name, name));
            if (db == null)
            {
                throw new SqlStoreException(911, string.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", name), 1, 16);
            }
            return db;
        }

        // ---------------------------------------------------------------- logins and sessions

        public SqlSession Login(string user, string password)
        {
            return Update(st =>
            {
                var login = st.Logins.FirstOrDefault(l => !l.Windows && SameName(l.Name, user));
                if (login == null || login.Password != (password ?? ""))
                {
                    throw new SqlStoreException(18456, string.Format("Login failed for user '{0}'.", user), 1, 14);
                }
                return OpenSession(st, login.Name);
            });
        }

        /// <summary>Windows authentication: user as "name" or "MACHINE\name".</summary>
        public SqlSession LoginWindows(string user)
        {
            string full = user.Contains("\\") ? user : SqlStore.MachineName + "\\" + user;
            return Update(st =>
            {
                var login = st.Logins.FirstOrDefault(l => l.Windows && SameName(l.Name, full));
                if (login == null)
                {
                    throw new SqlStoreException(18456, string.Format("Login failed for user '{0}'.", full), 1, 14);
                }
                return OpenSession(st, login.Name);
            });
        }

        SqlSession OpenSession(InstanceState st, string login)
        {
            PurgeDeadSessions(st);
            if (st.SingleUser && st.Sessions.Count > 0)
            {
                throw new SqlStoreException(18461, string.Format("Login failed for user '{0}'. Reason: Server is in single user mode. Only one administrator can connect at this time.", login), 1, 14);
            }
            // The new session always starts in master; SQL Server instead opens a login's session
            // in that login's default database, which LoginState here does not record.
            var s = new SessionState { Spid = st.NextSpid++, Login = login, Database = "master", ProcessId = Process.GetCurrentProcess().Id, LoginTime = DateTime.Now };
            st.Sessions.Add(s);
            return new SqlSession { Instance = this, Spid = s.Spid, Login = login, Database = "master" };
        }

        /// <summary>
        /// A session lasts until Logout, KILL, or until its process has exited and a later login or
        /// in-use check runs this purge, so IsAlive and KillSessions can still see it until then;
        /// SQL Server ends a session when its connection closes.
        /// </summary>
        static void PurgeDeadSessions(InstanceState st)
        {
            st.Sessions.RemoveAll(s =>
            {
                try { Process.GetProcessById(s.ProcessId); return false; }
                catch (ArgumentException) { return true; }
            });
        }

        public void Logout(SqlSession session)
        {
            Update(st => { st.Sessions.RemoveAll(s => s.Spid == session.Spid); });
        }

        /// <summary>False once the session was killed (KILL, or killed with its database).</summary>
        public bool IsAlive(SqlSession session)
        {
            return Snapshot().Sessions.Any(s => s.Spid == session.Spid);
        }

        /// <summary>USE database: changes the session's current database.</summary>
        public void UseDatabase(SqlSession session, string name)
        {
            session.Database = Update(st =>
            {
                var db = Find(st, name);
                // Any status other than ONLINE gives error 942 here, so a RESTORING database is
                // reported as offline; SQL Server gives error 927 for a database in the middle of
                // a restore, as FindOnline below does.
                if (db.Status != "ONLINE")
                {
                    throw new SqlStoreException(942, string.Format("Database '{0}' cannot be opened because it is offline.", db.Name), 4, 14);
                }
                var s = st.Sessions.FirstOrDefault(x => x.Spid == session.Spid);
                if (s != null) s.Database = db.Name;
                return db.Name;
            });
        }

        /// <summary>Server single-user mode (sqlservr -m): a second connection gets error 18461.</summary>
        public void SetSingleUser(bool on)
        {
            Update(st => { st.SingleUser = on; });
        }

        /// <summary>Ends every session whose current database is the given one; returns how many.</summary>
        public int KillSessions(string database, SqlSession except = null)
        {
            return Update(st => st.Sessions.RemoveAll(s => SameName(s.Database, database) && (except == null || s.Spid != except.Spid)));
        }

        public void KillSession(int spid)
        {
            Update(st =>
            {
                if (st.Sessions.RemoveAll(s => s.Spid == spid) == 0)
                {
                    throw new SqlStoreException(6106, string.Format("Process ID {0} is not an active process ID.", spid));
                }
            });
        }

        static void CheckNotInUse(InstanceState st, DatabaseState db, int number, string message)
        {
            PurgeDeadSessions(st);
            if (st.Sessions.Any(s => SameName(s.Database, db.Name)))
            {
                throw new SqlStoreException(number, message);
            }
        }

        // ---------------------------------------------------------------- files

        internal DatabaseState NewDatabaseState(InstanceState st, string name, string owner, int level, string dataFile, string logFile, string dataLogical, string logLogical)
        {
            long lsn = 1000;
            // Database ids only grow from NextDatabaseId, so a dropped database's id is never
            // handed out again; SQL Server gives a new database a free id, which can be one a
            // dropped database used.
            var db = new DatabaseState
            {
                Name = name, Id = st.NextDatabaseId++, Owner = owner, CompatibilityLevel = level,
                CreateDate = DateTime.Now, FamilyGuid = Guid.NewGuid(), Lsn = lsn
            };
            var model = st.Databases.FirstOrDefault(d => d.Name == "model");
            if (model != null)
            {
                db.Options = model.Options.Clone();
            }
            db.Options.ServiceBrokerGuid = Guid.NewGuid();
            // The data file is always 2048 KB here, whatever the size of model's primary file;
            // model's options are copied, but not its file sizes, whereas SQL Server takes an
            // unsized primary file's size from model.
            db.Files.Add(new DatabaseFileState { Id = 1, LogicalName = dataLogical, Type = "D", FileGroup = "PRIMARY", SizeKB = 2048, UniqueId = Guid.NewGuid(),
                PhysicalName = SqlStore.WindowsPath(Path.Combine(LocalDataDirectory, dataFile)) });
            db.Files.Add(new DatabaseFileState { Id = 2, LogicalName = logLogical, Type = "L", SizeKB = 1024, UniqueId = Guid.NewGuid(),
                PhysicalName = SqlStore.WindowsPath(Path.Combine(LocalDataDirectory, logFile)) });
            return db;
        }

        /// <summary>Creates the database's files; error 5170 when one exists already.</summary>
        internal void WriteNewFiles(DatabaseState db, bool overwrite)
        {
            if (!overwrite)
            {
                foreach (var f in db.Files)
                {
                    if (File.Exists(SqlStore.LocalPath(f.PhysicalName)))
                    {
                        throw new SqlStoreException(5170, string.Format("Cannot create file '{0}' because it already exists. Change the file path or the file name, and retry the operation.", f.PhysicalName))
                            .Then(1802, "CREATE DATABASE failed. Some file names listed could not be created. Check related errors.");
                    }
                }
            }
            foreach (var f in db.Files)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(SqlStore.LocalPath(f.PhysicalName)));
            }
            WritePrimary(db);
            File.WriteAllText(SqlStore.LocalPath(db.LogFile().PhysicalName), LogMagic + " " + db.FamilyGuid + "\n");
        }

        /// <summary>Writes the database's catalog entry into its primary file.</summary>
        static void WritePrimary(DatabaseState db)
        {
            string path = SqlStore.LocalPath(db.PrimaryFile().PhysicalName);
            using (var w = new StreamWriter(path, false, new UTF8Encoding(false)))
            {
                w.Write(PrimaryMagic + "\n");
                s_primaryXml.Serialize(w, db);
            }
        }

        /// <summary>Reads a primary data file; error 5120 when it is missing or not a data file.</summary>
        internal static DatabaseState ReadPrimary(string windowsPath)
        {
            string path = SqlStore.LocalPath(windowsPath);
            if (!File.Exists(path))
            {
                throw new SqlStoreException(5120, string.Format("Unable to open the physical file \"{0}\". Operating system error 2: \"2(The system cannot find the file specified.)\".", windowsPath));
            }
            string text = File.ReadAllText(path);
            if (!text.StartsWith(PrimaryMagic + "\n"))
            {
                throw new SqlStoreException(5172, string.Format("The header for file '{0}' is not a valid database file header. The FILE SIZE property is incorrect.", windowsPath));
            }
            using (var r = new StringReader(text.Substring(PrimaryMagic.Length + 1)))
            {
                return (DatabaseState)s_primaryXml.Deserialize(r);
            }
        }

        static void DeleteFiles(DatabaseState db)
        {
            foreach (var f in db.Files)
            {
                string p = SqlStore.LocalPath(f.PhysicalName);
                if (File.Exists(p)) File.Delete(p);
            }
        }

        // ---------------------------------------------------------------- databases

        /// <summary>CREATE DATABASE name: files name.mdf and name_log.ldf in the default data folder.</summary>
        public DatabaseState CreateDatabase(SqlSession session, string name)
        {
            return Update(st =>
            {
                if (st.Databases.Any(d => SameName(d.Name, name)))
                {
                    throw new SqlStoreException(1801, string.Format("Database '{0}' already exists. Choose a different database name.", name));
                }
                var db = NewDatabaseState(st, name, session != null ? session.Login : "sa", SqlStore.ParseMajor(st.Version) * 10,
                    name + ".mdf", name + "_log.ldf", name, name + "_log");
                WriteNewFiles(db, false);
                st.Databases.Add(db);
                return db;
            });
        }

        public void DropDatabase(string name)
        {
            Update(st =>
            {
                var db = Find(st, name);
                if (db.IsSystem)
                {
                    throw new SqlStoreException(3708, string.Format("Cannot drop the database '{0}' because it is a system database.", db.Name));
                }
                CheckNotInUse(st, db, 3702, string.Format("Cannot drop database \"{0}\" because it is currently in use.", db.Name));
                // An offline database's files stay on disk, as SQL Server leaves them.
                if (db.Status != "OFFLINE") DeleteFiles(db);
                st.Databases.Remove(db);
            });
        }

        /// <summary>sp_detach_db: the files stay, their primary file keeps the catalog entry.</summary>
        public void DetachDatabase(string name)
        {
            Update(st =>
            {
                var db = Find(st, name);
                if (db.IsSystem)
                {
                    throw new SqlStoreException(7940, string.Format("System databases master, model, msdb, and tempdb cannot be detached."));
                }
                CheckNotInUse(st, db, 3703, string.Format("Cannot detach the database '{0}' because it is currently in use.", db.Name));
                if (db.Status == "ONLINE") WritePrimary(db);
                st.Databases.Remove(db);
            });
        }

        /// <summary>CREATE DATABASE ... FOR ATTACH: reads the primary file (the first .mdf given, else the
        /// first file) for the database's files; given files replace the recorded paths by file id.</summary>
        public DatabaseState AttachDatabase(string name, IList<string> files, string owner, bool rebuildLog)
        {
            return Update(st =>
            {
                if (st.Databases.Any(d => SameName(d.Name, name)))
                {
                    throw new SqlStoreException(1801, string.Format("Database '{0}' already exists. Choose a different database name.", name));
                }
                if (files == null || files.Count == 0)
                {
                    throw new SqlStoreException(1813, string.Format("Could not open new database '{0}'. CREATE DATABASE is aborted.", name));
                }
                string primaryPath = files.FirstOrDefault(f => f.EndsWith(".mdf", StringComparison.OrdinalIgnoreCase)) ?? files[0];
                var db = ReadPrimary(primaryPath);
                db.Name = name;
                db.Id = st.NextDatabaseId++;
                db.Owner = string.IsNullOrEmpty(owner) ? db.Owner : owner;
                db.Status = "ONLINE";
                db.IsSystem = false;
                db.PrimaryFile().PhysicalName = SqlStore.WindowsPath(primaryPath);
                foreach (string given in files)
                {
                    if (given == primaryPath) continue;
                    string local = SqlStore.LocalPath(given);
                    if (!File.Exists(local))
                    {
                        throw new SqlStoreException(5120, string.Format("Unable to open the physical file \"{0}\". Operating system error 2: \"2(The system cannot find the file specified.)\".", given));
                    }
                    string head = File.ReadLines(local).FirstOrDefault() ?? "";
                    var log = db.LogFile();
                    // A given file counts as the log when its first line starts with LogMagic; the
                    // family GUID that follows is not compared with db.FamilyGuid, and any other
                    // file given is only checked for existence. SQL Server rejects a log file that
                    // belongs to another database.
                    if (head.StartsWith(LogMagic) && log != null)
                    {
                        log.PhysicalName = SqlStore.WindowsPath(given);
                    }
                }
                foreach (var f in db.Files)
                {
                    string local = SqlStore.LocalPath(f.PhysicalName);
                    foreach (var other in st.Databases)
                    {
                        if (other.Files.Any(o => SameName(SqlStore.LocalPath(o.PhysicalName), local)))
                        {
                            throw new SqlStoreException(5120, string.Format("Unable to open the physical file \"{0}\". Operating system error 32: \"32(The process cannot access the file because it is being used by another process.)\".", f.PhysicalName));
                        }
                    }
                    if (!File.Exists(local))
                    {
                        if (f.Type == "L" && rebuildLog)
                        {
                            f.PhysicalName = SqlStore.WindowsPath(Path.Combine(Path.GetDirectoryName(SqlStore.LocalPath(primaryPath)), name + "_log.ldf"));
                            File.WriteAllText(SqlStore.LocalPath(f.PhysicalName), LogMagic + " " + db.FamilyGuid + "\n");
                            continue;
                        }
                        throw new SqlStoreException(5120, string.Format("Unable to open the physical file \"{0}\". Operating system error 2: \"2(The system cannot find the file specified.)\".", f.PhysicalName));
                    }
                }
                WritePrimary(db);
                st.Databases.Add(db);
                return db;
            });
        }

        /// <summary>ALTER DATABASE old MODIFY NAME = new.</summary>
        public void RenameDatabase(string oldName, string newName)
        {
            Update(st =>
            {
                var db = Find(st, oldName);
                if (db.IsSystem)
                {
                    throw new SqlStoreException(5030, "The database could not be exclusively locked to perform the operation.");
                }
                if (!SameName(oldName, newName) && st.Databases.Any(d => SameName(d.Name, newName)))
                {
                    throw new SqlStoreException(1801, string.Format("Database '{0}' already exists. Choose a different database name.", newName));
                }
                // Sessions using the database are moved to the new name instead of blocking the
                // rename; SQL Server needs an exclusive lock and fails with error 5030 while other
                // connections use the database.
                foreach (var s in st.Sessions.Where(s => SameName(s.Database, db.Name))) s.Database = newName;
                db.Name = newName;
                if (db.Status == "ONLINE") WritePrimary(db);
            });
        }

        public void SetOnline(string name)
        {
            Update(st =>
            {
                var db = Find(st, name);
                if (db.Status == "RESTORING")
                {
                    throw new SqlStoreException(5052, string.Format("ALTER DATABASE is not permitted while a database is in the Restoring state."));
                }
                if (db.Status == "OFFLINE")
                {
                    foreach (var f in db.Files)
                    {
                        if (!File.Exists(SqlStore.LocalPath(f.PhysicalName)))
                        {
                            throw new SqlStoreException(5120, string.Format("Unable to open the physical file \"{0}\". Operating system error 2: \"2(The system cannot find the file specified.)\".", f.PhysicalName));
                        }
                    }
                }
                db.Status = "ONLINE";
            });
        }

        public void SetOffline(string name)
        {
            Update(st =>
            {
                var db = Find(st, name);
                if (db.IsSystem)
                {
                    throw new SqlStoreException(5058, "Option 'OFFLINE' cannot be set in database '" + db.Name + "'.");
                }
                if (db.Status == "RESTORING")
                {
                    throw new SqlStoreException(5052, "ALTER DATABASE is not permitted while a database is in the Restoring state.");
                }
                CheckNotInUse(st, db, 5061, "ALTER DATABASE failed because a lock could not be placed on database '" + db.Name + "'. Try again later.");
                if (db.Status == "ONLINE") WritePrimary(db);
                db.Status = "OFFLINE";
            });
        }

        static DatabaseState FindOnline(InstanceState st, string name)
        {
            var db = Find(st, name);
            if (db.Status == "OFFLINE")
            {
                throw new SqlStoreException(942, string.Format("Database '{0}' cannot be opened because it is offline.", db.Name), 4, 14);
            }
            if (db.Status == "RESTORING")
            {
                throw new SqlStoreException(927, string.Format("Database '{0}' cannot be opened. It is in the middle of a restore.", db.Name), 2, 14);
            }
            return db;
        }

        /// <summary>ALTER DATABASE SET ...: replaces the database's options.</summary>
        public void SetOptions(string name, DatabaseOptionsState options)
        {
            Update(st =>
            {
                var db = FindOnline(st, name);
                var o = options.Clone();
                o.ServiceBrokerGuid = db.Options.ServiceBrokerGuid;
                db.Options = o;
                db.Lsn++;
                WritePrimary(db);
            });
        }

        /// <summary>ALTER DATABASE SET COMPATIBILITY_LEVEL (SMO's Database.Alter): error 15048 outside the version's range.</summary>
        public void SetCompatibilityLevel(string name, int level)
        {
            Update(st =>
            {
                var db = FindOnline(st, name);
                int major = SqlStore.ParseMajor(st.Version);
                int[] valid = major == 9 ? new[] { 70, 80, 90 } : major == 10 ? new[] { 80, 90, 100 } : new[] { 90, 100, 110 };
                if (!valid.Contains(level))
                {
                    throw new SqlStoreException(15048, "Valid values of the database compatibility level are " + string.Join(", ", valid.Take(valid.Length - 1)) + ", or " + valid.Last() + ".");
                }
                db.CompatibilityLevel = level;
                WritePrimary(db);
            });
        }

        /// <summary>ALTER DATABASE SET FILESTREAM (NON_TRANSACTED_ACCESS, DIRECTORY_NAME); 11.0 and later.</summary>
        public void SetFilestream(string name, string directoryName, int nonTransactedAccess)
        {
            Update(st =>
            {
                var db = FindOnline(st, name);
                if (SqlStore.ParseMajor(st.Version) < 11)
                {
                    throw new SqlStoreException(102, "Incorrect syntax near 'FILESTREAM'.", 1, 15);
                }
                if (directoryName != null && st.Databases.Any(d => d != db && d.FilestreamDirectoryName == directoryName))
                {
                    throw new SqlStoreException(1828, "The logical file name \"" + directoryName + "\" is already in use. Choose a different name.");
                }
                db.FilestreamDirectoryName = directoryName;
                db.FilestreamNonTransactedAccess = nonTransactedAccess;
                WritePrimary(db);
            });
        }

        /// <summary>ALTER DATABASE SET NEW_BROKER: a new Service Broker identifier, broker enabled.</summary>
        public void NewBroker(string name)
        {
            Update(st =>
            {
                var db = FindOnline(st, name);
                db.Options.ServiceBrokerGuid = Guid.NewGuid();
                db.Options.BrokerEnabled = true;
                WritePrimary(db);
            });
        }
    }
}
