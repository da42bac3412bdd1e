// Stand-in for SQL Server: the store of instances on disk that the SMO stand-in (and a TDS front)
// serve. Data lives under the folder named by the environment variable SQLSERVER_STANDIN_ROOT
// (read on every call): <root>/<INSTANCE>/instance.xml (catalog: version, logins, sessions,
// databases; guarded by instance.lock) and <root>/<INSTANCE>/DATA/*.mdf|*.ldf (real files).
//
// API summary (every failure is a SqlStoreException carrying SQL Server's error numbers):
//   SqlStore.Install(instance, version, sqlLogin, password) -> SqlInstance   (also the tool's `install`)
//   SqlStore.OpenInstance(serverName) -> SqlInstance  (".", "(local)", "localhost", machine name, "X\INST")
//   SqlStore.ListInstances(); SqlStore.Interpreter (the T-SQL interpreter, TSql.cs)
//   SqlInstance: Login(user, password) / LoginWindows(user) -> SqlSession (18456, 18461); Logout(session);
//     IsAlive(session); SetSingleUser(on); Snapshot() / GetDatabase(name) (copies of the catalog);
//     CreateDatabase(session, name) (1801, 5170); DropDatabase (3701, 3702); DetachDatabase (3701, 3703);
//     AttachDatabase(name, files, owner, rebuildLog) (1801, 5120, 1813); RenameDatabase (5030, 1801);
//     SetOnline / SetOffline; SetOptions(name, options); SetCompatibilityLevel (15048); SetFilestream;
//     NewBroker; KillSessions(database) / KillSession(spid); UseDatabase(session, name) (911, 942);
//     Backup(BackupRequest, StoreOperation) (3201, 3013, 3035, 4208, 4214); Restore(RestoreRequest,
//     StoreOperation) (3201, 3013, 3101, 3117, 3136, 3154, 4305, 4326, 1834); VerifyBackup;
//     ReadBackupHeader(file) / ReadFileList(file, n) -> DataTable in RESTORE HEADERONLY / FILELISTONLY
//     column order. StoreOperation carries STATS (percent step), a message callback (3211 percent,
//     4035 information, 3014 completion) and Abort.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;

namespace SqlServerStandIn
{
    public class SqlStoreError
    {
        public int Number;
        public string Message;
        public byte State;
        public byte Class;
    }

    /// <summary>A server error: Errors holds every message SQL Server would send (e.g. 3201 then 3013).</summary>
    public class SqlStoreException : Exception
    {
        public List<SqlStoreError> Errors = new List<SqlStoreError>();

        public SqlStoreException(int number, string message, byte state = 1, byte errorClass = 16)
            : base(message)
        {
            Errors.Add(new SqlStoreError { Number = number, Message = message, State = state, Class = errorClass });
        }

        public SqlStoreException Then(int number, string message, byte state = 1, byte errorClass = 16)
        {
            Errors.Add(new SqlStoreError { Number = number, Message = message, State = state, Class = errorClass });
            return this;
        }

        public int Number { get { return Errors[0].Number; } }
        public byte State { get { return Errors[0].State; } }
        public byte Class { get { return Errors[0].Class; } }
        public override string Message { get { return string.Join(Environment.NewLine, Errors.Select(e => e.Message)); } }
    }

    /// <summary>One connection to an instance.</summary>
    public class SqlSession
    {
        public SqlInstance Instance;
        public int Spid;
        public string Login;
        public string Database = "master";
    }

    /// <summary>The T-SQL interpreter's hook: runs one batch in a session, returning its result sets.</summary>
    public interface ISqlInterpreter
    {
        DataSet Execute(SqlSession session, string batch);
    }

    public static class SqlStore
    {
        public const string RootVariable = "SQLSERVER_STANDIN_ROOT";
        public const string DefaultInstance = "MSSQLSERVER";

        public static ISqlInterpreter Interpreter { get; set; } = new TSqlInterpreter();

        public static string Root
        {
            get
            {
                string root = Environment.GetEnvironmentVariable(RootVariable);
                if (string.IsNullOrEmpty(root))
                {
                    throw new InvalidOperationException(RootVariable + " is not set");
                }
                return Path.GetFullPath(LocalPath(root));
            }
        }

        /// <summary>Machine name as SQL Server reports it (upper case).</summary>
        public static string MachineName { get { return Environment.MachineName.ToUpperInvariant(); } }

        /// <summary>A Windows-form path (backslashes, no drive letter; MONO_IOMAP=all maps it) to a local path.</summary>
        public static string LocalPath(string path)
        {
            if (path == null) return null;
            string p = path.Replace('\\', '/');
            if (p.Length >= 2 && p[1] == ':' && char.IsLetter(p[0])) p = p.Substring(2);
            return p;
        }

        /// <summary>A local path in the Windows form reported to callers.</summary>
        public static string WindowsPath(string path)
        {
            return path == null ? null : path.Replace('/', '\\');
        }

        /// <summary>Creates an instance (or updates its version and login) with its system databases
        /// and the registry key that SQL Server setup writes.</summary>
        public static SqlInstance Install(string instanceName, string version, string sqlLogin, string password)
        {
            string name = string.IsNullOrEmpty(instanceName) || instanceName == "." ? DefaultInstance : instanceName.ToUpperInvariant();
            int major = ParseMajor(version);
            if (major < 9 || major > 11)
            {
                throw new ArgumentException("version must be 9.x, 10.x or 11.x: " + version);
            }
            var inst = new SqlInstance(name);
            Directory.CreateDirectory(inst.LocalDataDirectory);
            inst.Update(st =>
            {
                st.Name = name;
                st.Version = NormalizeVersion(version);
                st.Logins.RemoveAll(l => !l.Windows && string.Equals(l.Name, sqlLogin, StringComparison.OrdinalIgnoreCase));
                if (!string.IsNullOrEmpty(sqlLogin))
                {
                    st.Logins.Add(new LoginState { Name = sqlLogin, Password = password ?? "" });
                }
                string windowsUser = MachineName + "\\" + Environment.UserName;
                if (!st.Logins.Any(l => l.Windows && string.Equals(l.Name, windowsUser, StringComparison.OrdinalIgnoreCase)))
                {
                    st.Logins.Add(new LoginState { Name = windowsUser, Windows = true });
                }
                int level = major * 10;
                string[] system = { "master", "tempdb", "model", "msdb" };
                for (int i = 0; i < system.Length; i++)
                {
                    if (st.Databases.Any(d => d.Name == system[i])) continue;
                    string stem = system[i] == "tempdb" ? "tempdb" : system[i] == "msdb" ? "MSDBData" : system[i];
                    string log = system[i] == "tempdb" ? "templog" : system[i] == "msdb" ? "MSDBLog" : system[i] + "log";
                    var db = inst.NewDatabaseState(st, system[i], "sa", level, stem + ".mdf", log + ".ldf",
                        system[i] == "tempdb" ? "tempdev" : system[i] == "msdb" ? "MSDBData" : system[i] == "master" ? "master" : "modeldev",
                        system[i] == "tempdb" ? "templog" : system[i] == "msdb" ? "MSDBLog" : system[i] == "master" ? "mastlog" : "modellog");
                    db.Id = i + 1;
                    db.IsSystem = true;
                    db.Options.RecoveryModel = system[i] == "model" ? 1 : 3;
                    inst.WriteNewFiles(db, true);
                    st.Databases.Add(db);
                }
            });
            WriteRegistry(name, major, inst.Snapshot().Version);
            return inst;
        }

        static void WriteRegistry(string instanceName, int major, string version)
        {
            try
            {
                string key = @"SOFTWARE\Microsoft\Microsoft SQL Server\" + (major == 9 ? "90" : major == 10 ? "100" : "110");
                using (var k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key))
                {
                    k.SetValue("VerSpecificRootDir", Root);
                }
                using (var k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL"))
                {
                    k.SetValue(instanceName, "MSSQL" + major + "." + instanceName);
                }
                using (var k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server\MSSQL" + major + "." + instanceName + @"\Setup"))
                {
                    k.SetValue("Version", version);
                    k.SetValue("SQLDataRoot", WindowsPath(Path.Combine(Root, instanceName)));
                }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("registry not written: " + ex.Message);
            }
        }

        public static int ParseMajor(string version)
        {
            int major;
            int.TryParse((version ?? "").Split('.')[0], out major);
            return major;
        }

        static string NormalizeVersion(string version)
        {
            string[] p = version.Split('.');
            if (p.Length >= 4) return version;
            if (p[0] == "9") return "9.00.5000.00";
            if (p[0] == "10") return (p.Length > 1 && p[1] == "50") ? "10.50.6000.34" : "10.0.6000.29";
            return "11.0.7001.0";
        }

        /// <summary>Resolves a server name as SQL Server clients do: host part ".", "(local)",
        /// "localhost", "127.0.0.1" or this machine's name, then an optional "\INSTANCE".</summary>
        public static SqlInstance OpenInstance(string serverName)
        {
            string s = (serverName ?? "").Trim();
            if (s.StartsWith("tcp:", StringComparison.OrdinalIgnoreCase) || s.StartsWith("np:", StringComparison.OrdinalIgnoreCase) || s.StartsWith("lpc:", StringComparison.OrdinalIgnoreCase))
            {
                s = s.Substring(s.IndexOf(':') + 1);
            }
            int comma = s.IndexOf(',');
            if (comma >= 0) s = s.Substring(0, comma);
            string host = s, inst = DefaultInstance;
            int slash = s.IndexOf('\\');
            if (slash >= 0)
            {
                host = s.Substring(0, slash);
                inst = s.Substring(slash + 1).ToUpperInvariant();
            }
            string[] local = { ".", "(local)", "localhost", "127.0.0.1", MachineName };
            bool isLocal = local.Any(h => string.Equals(h, host, StringComparison.OrdinalIgnoreCase));
            var instance = new SqlInstance(inst);
            if (!isLocal || !File.Exists(instance.StateFile))
            {
                throw new SqlStoreException(-1, "A network-related or instance-specific error occurred while establishing a connection to SQL Server. The server was not found or was not accessible. Verify that the instance name is correct and that SQL Server is configured to allow remote connections. (provider: SQL Network Interfaces, error: 26 - Error Locating Server/Instance Specified)", 0, 20);
            }
            return instance;
        }

        public static List<SqlInstance> ListInstances()
        {
            var list = new List<SqlInstance>();
            if (!Directory.Exists(Root)) return list;
            foreach (string dir in Directory.GetDirectories(Root).OrderBy(d => d))
            {
                if (File.Exists(Path.Combine(dir, "instance.xml")))
                {
                    list.Add(new SqlInstance(Path.GetFileName(dir)));
                }
            }
            return list;
        }

        /// <summary>Pause between two percent steps of a backup or restore (SQLSERVER_STANDIN_STEP_MS, default 5).</summary>
        internal static int StepMilliseconds
        {
            get
            {
                int ms;
                return int.TryParse(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_STEP_MS"), out ms) ? ms : 5;
            }
        }
    }

    /// <summary>A running backup or restore: STATS step, message sink and abort flag.</summary>
    public class StoreOperation
    {
        public int Stats;                               // percent step (0: no percent messages)
        public Action<int, string> Message;             // (error number, text): 3211, 4035, 3014
        public volatile bool Aborted;

        internal void Send(int number, string text)
        {
            if (Message != null) Message(number, text);
        }

        /// <summary>Walks 1..100 percent, pausing per step and sending 3211 at each STATS multiple.</summary>
        internal void Progress(string verb)
        {
            int ms = SqlStore.StepMilliseconds;
            for (int p = 1; p <= 100; p++)
            {
                if (Aborted)
                {
                    throw new SqlStoreException(0, "Operation cancelled by user.", 0, 11)
                        .Then(3013, verb + " is terminating abnormally.");
                }
                if (ms > 0) Thread.Sleep(ms);
                if (Stats > 0 && p % Stats == 0)
                {
                    Send(3211, p + " percent processed.");
                }
            }
        }
    }

    public class BackupRequest
    {
        public string Database;
        public int Action;                      // SMO BackupActionType: 0 database, 2 log
        public bool Incremental;                // differential
        public List<string> Devices = new List<string>();
        public bool Initialize;
        public string Name, Description;
        public DateTime? ExpirationDate;
        public bool Compression;
        public bool TruncateOnly;               // BACKUP LOG WITH TRUNCATE_ONLY (2005)
        public string UserName;
    }

    public class RestoreRequest
    {
        public string Database;
        public int Action;                      // SMO RestoreActionType: 0 database, 4 log
        public List<string> Devices = new List<string>();
        public int FileNumber = 1;
        public bool Replace;
        public bool NoRecovery;
        public Dictionary<string, string> Relocate = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public string UserName;
    }
}
