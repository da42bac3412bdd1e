// Stand-in for SQL Server Management Objects (SMO): databases, their options and files, read from
// and written to the SQL Server stand-in's store.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Microsoft.SqlServer.Management.Common;
using SqlServerStandIn;

namespace Microsoft.SqlServer.Management.Smo
{
    /// <summary>The server's databases; every access reads the store, keeping one object per name.</summary>
    public class DatabaseCollection
    {
        readonly Server m_server;
        readonly List<Database> m_items = new List<Database>();

        internal DatabaseCollection(Server server) { m_server = server; }

        /// <summary>
        /// SMO fills a collection once and keeps it until Refresh. Here each Count or indexer call
        /// takes a fresh snapshot, reusing Database objects by exact name and replacing their
        /// state.
        /// </summary>
        List<Database> Items
        {
            get
            {
                var states = m_server.Instance.Snapshot().Databases.OrderBy(d => d.Name, StringComparer.OrdinalIgnoreCase).ToList();
                var list = new List<Database>();
                foreach (var st in states)
                {
                    var db = m_items.FirstOrDefault(d => d.Name == st.Name) ?? new Database(m_server, st.Name);
                    db.State = st;
                    list.Add(db);
                }
                m_items.Clear();
                m_items.AddRange(list);
                return list;
            }
        }

        public void Refresh() { Refresh(false); }
        public void Refresh(bool refreshChildObjects)
        {
            var items = Items;
            if (refreshChildObjects) items.ForEach(d => d.Refresh());
        }

        public int Count { get { return Items.Count; } }
        public Database this[int index] { get { return Items[index]; } }
        public Database this[string name] { get { return Items.FirstOrDefault(d => SqlInstance.SameName(d.Name, name)); } }
        public bool Contains(string name) { return this[name] != null; }
    }

    public class Database
    {
        Server m_server;
        DatabaseOptions m_options;
        CompatibilityLevel? m_level;
        internal DatabaseState State;

        public Database() { }
        public Database(Server server, string name)
        {
            m_server = server;
            Name = name;
        }

        public Server Parent { get { return m_server; } set { m_server = value; } }
        public string Name { get; set; }

        DatabaseState Current
        {
            get
            {
                if (State == null)
                {
                    State = m_server.Instance.GetDatabase(Name);
                    if (State == null) throw new FailedOperationException("The database '" + Name + "' does not exist on the server.", null);
                }
                return State;
            }
        }

        string Failed(string operation)
        {
            return operation + " failed for Database '" + Name + "'. ";
        }

        public int ID { get { return Current.Id; } }
        public string Owner { get { return Current.Owner; } }
        public bool IsSystemObject { get { return Current.IsSystem; } }
        public DateTime CreateDate { get { return Current.CreateDate; } }

        public DatabaseStatus Status
        {
            get
            {
                // Only OFFLINE and RESTORING are mapped, and every other store status reads as
                // Normal, whereas SMO's DatabaseStatus also reports states such as Suspect,
                // Recovering and EmergencyMode.
                switch (Current.Status)
                {
                    case "OFFLINE": return DatabaseStatus.Offline;
                    case "RESTORING": return DatabaseStatus.Restoring;
                    default: return DatabaseStatus.Normal;
                }
            }
        }

        /// <summary>Set here, saved by Alter.</summary>
        public CompatibilityLevel CompatibilityLevel
        {
            get { return m_level ?? (CompatibilityLevel)Current.CompatibilityLevel; }
            set { m_level = value; }
        }

        public DatabaseOptions DatabaseOptions
        {
            get
            {
                if (m_options == null) m_options = new DatabaseOptions(this, Current.Options.Clone());
                return m_options;
            }
        }

        void CheckVersion11(string property)
        {
            if (m_server.Instance.VersionMajor < 11)
            {
                throw new UnknownPropertyException("Property " + property + " is not available for Database '[" + Name + "]'. This property may not exist for this object, or may not be retrievable due to insufficient access rights.");
            }
        }

        public string FilestreamDirectoryName
        {
            get { CheckVersion11("FilestreamDirectoryName"); return Current.FilestreamDirectoryName; }
        }

        public FilestreamNonTransactedAccessType FilestreamNonTransactedAccess
        {
            get { CheckVersion11("FilestreamNonTransactedAccess"); return (FilestreamNonTransactedAccessType)Current.FilestreamNonTransactedAccess; }
        }

        /// <summary>Data and log size in MB.</summary>
        public double Size { get { return Current.Files.Sum(f => DataFile.SizeKB(f)) / 1024.0; } }

        public FileGroupCollection FileGroups
        {
            get
            {
                var groups = Current.Files.Where(f => f.Type == "D").GroupBy(f => f.FileGroup ?? "PRIMARY")
                    .Select(g => new FileGroup(g.Key, g.Select(f => new DataFile(f)).ToList())).ToList();
                return new FileGroupCollection(groups);
            }
        }

        public LogFileCollection LogFiles
        {
            get { return new LogFileCollection(Current.Files.Where(f => f.Type == "L").Select(f => new LogFile(f)).ToList()); }
        }

        /// <summary>Rereads the database from the server; unsaved changes are dropped.</summary>
        public void Refresh()
        {
            State = null;
            m_options = null;
            m_level = null;
        }

        public void Create()
        {
            m_server.Run(Failed("Create"), () =>
            {
                m_server.ConnectionContext.Executed("CREATE DATABASE [" + Name + "]");
                State = m_server.Instance.CreateDatabase(m_server.ConnectionContext.Session, Name);
            });
        }

        public void Drop()
        {
            m_server.Run(Failed("Drop"), () =>
            {
                m_server.ConnectionContext.Executed("DROP DATABASE [" + Name + "]");
                m_server.Instance.DropDatabase(Name);
            });
        }

        /// <summary>Saves a changed compatibility level and changed options.</summary>
        public void Alter()
        {
            m_server.Run(Failed("Alter"), () =>
            {
                if (m_level.HasValue && (int)m_level.Value != Current.CompatibilityLevel)
                {
                    m_server.ConnectionContext.Executed("ALTER DATABASE [" + Name + "] SET COMPATIBILITY_LEVEL = " + (int)m_level.Value);
                    m_server.Instance.SetCompatibilityLevel(Name, (int)m_level.Value);
                }
                if (m_options != null) m_options.Save();
                Refresh();
            });
        }

        public void Rename(string newName)
        {
            m_server.Run(Failed("Rename"), () =>
            {
                m_server.ConnectionContext.Executed("ALTER DATABASE [" + Name + "] MODIFY NAME = [" + newName + "]");
                m_server.Instance.RenameDatabase(Name, newName);
                Name = newName;
                Refresh();
            });
        }

        public void SetOnline()
        {
            m_server.Run(Failed("Set online"), () =>
            {
                m_server.ConnectionContext.Executed("ALTER DATABASE [" + Name + "] SET ONLINE");
                m_server.Instance.SetOnline(Name);
                Refresh();
            });
        }

        public void SetOffline()
        {
            m_server.Run(Failed("Set offline"), () =>
            {
                m_server.ConnectionContext.Executed("ALTER DATABASE [" + Name + "] SET OFFLINE");
                m_server.Instance.SetOffline(Name);
                Refresh();
            });
        }

        public void ExecuteNonQuery(string sqlCommand)
        {
            var sc = new StringCollection();
            sc.Add(sqlCommand);
            ExecuteNonQuery(sc);
        }

        public void ExecuteNonQuery(StringCollection sqlCommands)
        {
            m_server.Run(Failed("ExecuteNonQuery"), () =>
            {
                foreach (string batch in sqlCommands) Execute(batch);
            });
        }

        /// <summary>Runs a batch in this database through the store's T-SQL interpreter.</summary>
        void Execute(string batch)
        {
            // SMO sends batches to the server itself. This stub needs an interpreter set on
            // SqlStore and otherwise fails with error 50000.
            if (SqlStore.Interpreter == null)
            {
                throw new SqlStoreException(50000, "The SQL Server stand-in has no T-SQL interpreter (SqlStore.Interpreter is not set).");
            }
            var session = m_server.ConnectionContext.Session;
            string previous = session.Database;
            m_server.Instance.UseDatabase(session, Name);
            try
            {
                m_server.ConnectionContext.Executed(batch);
                SqlStore.Interpreter.Execute(session, batch);
            }
            finally
            {
                try { m_server.Instance.UseDatabase(session, previous); } catch (SqlStoreException) { }
            }
        }
    }

    /// <summary>Options are set here and saved by Alter (of these options or of the database).</summary>
    public class DatabaseOptions
    {
        readonly Database m_db;
        readonly DatabaseOptionsState m_state;

        internal DatabaseOptions(Database db, DatabaseOptionsState state) { m_db = db; m_state = state; }

        public bool AnsiNullDefault { get { return m_state.AnsiNullDefault; } set { m_state.AnsiNullDefault = value; } }
        public bool AnsiNullsEnabled { get { return m_state.AnsiNullsEnabled; } set { m_state.AnsiNullsEnabled = value; } }
        public bool AnsiPaddingEnabled { get { return m_state.AnsiPaddingEnabled; } set { m_state.AnsiPaddingEnabled = value; } }
        public bool AnsiWarningsEnabled { get { return m_state.AnsiWarningsEnabled; } set { m_state.AnsiWarningsEnabled = value; } }
        public bool ArithmeticAbortEnabled { get { return m_state.ArithmeticAbortEnabled; } set { m_state.ArithmeticAbortEnabled = value; } }
        public bool AutoClose { get { return m_state.AutoClose; } set { m_state.AutoClose = value; } }
        public bool AutoCreateStatistics { get { return m_state.AutoCreateStatistics; } set { m_state.AutoCreateStatistics = value; } }
        public bool AutoShrink { get { return m_state.AutoShrink; } set { m_state.AutoShrink = value; } }
        public bool AutoUpdateStatistics { get { return m_state.AutoUpdateStatistics; } set { m_state.AutoUpdateStatistics = value; } }
        public bool AutoUpdateStatisticsAsync { get { return m_state.AutoUpdateStatisticsAsync; } set { m_state.AutoUpdateStatisticsAsync = value; } }
        public bool BrokerEnabled { get { return m_state.BrokerEnabled; } set { m_state.BrokerEnabled = value; } }
        public bool CloseCursorsOnCommitEnabled { get { return m_state.CloseCursorsOnCommitEnabled; } set { m_state.CloseCursorsOnCommitEnabled = value; } }
        public bool ConcatenateNullYieldsNull { get { return m_state.ConcatenateNullYieldsNull; } set { m_state.ConcatenateNullYieldsNull = value; } }
        public bool DatabaseOwnershipChaining { get { return m_state.DatabaseOwnershipChaining; } set { m_state.DatabaseOwnershipChaining = value; } }
        public bool DateCorrelationOptimization { get { return m_state.DateCorrelationOptimization; } set { m_state.DateCorrelationOptimization = value; } }
        public bool IsParameterizationForced { get { return m_state.IsParameterizationForced; } set { m_state.IsParameterizationForced = value; } }
        public bool LocalCursorsDefault { get { return m_state.LocalCursorsDefault; } set { m_state.LocalCursorsDefault = value; } }
        public bool NumericRoundAbortEnabled { get { return m_state.NumericRoundAbortEnabled; } set { m_state.NumericRoundAbortEnabled = value; } }
        public bool QuotedIdentifiersEnabled { get { return m_state.QuotedIdentifiersEnabled; } set { m_state.QuotedIdentifiersEnabled = value; } }
        public bool ReadOnly { get { return m_state.ReadOnly; } set { m_state.ReadOnly = value; } }
        public bool RecursiveTriggersEnabled { get { return m_state.RecursiveTriggersEnabled; } set { m_state.RecursiveTriggersEnabled = value; } }
        public PageVerify PageVerify { get { return (PageVerify)m_state.PageVerify; } set { m_state.PageVerify = (int)value; } }
        public RecoveryModel RecoveryModel { get { return (RecoveryModel)m_state.RecoveryModel; } set { m_state.RecoveryModel = (int)value; } }
        public DatabaseUserAccess UserAccess { get { return (DatabaseUserAccess)m_state.UserAccess; } set { m_state.UserAccess = (int)value; } }

        public void Alter()
        {
            m_db.Alter();
        }

        internal void Save()
        {
            // Only a SET RECOVERY statement is reported to StatementExecuted, even when no option
            // changed, though every option in m_state is written. SMO scripts a SET clause for
            // each changed option.
            m_db.Parent.ConnectionContext.Executed("ALTER DATABASE [" + m_db.Name + "] SET RECOVERY " + (RecoveryModel == RecoveryModel.Simple ? "SIMPLE" : RecoveryModel == RecoveryModel.BulkLogged ? "BULK_LOGGED" : "FULL"));
            m_db.Parent.Instance.SetOptions(m_db.Name, m_state);
        }
    }

    public class FileGroupCollection
    {
        readonly List<FileGroup> m_items;
        internal FileGroupCollection(List<FileGroup> items) { m_items = items; }
        public int Count { get { return m_items.Count; } }
        public FileGroup this[int index] { get { return m_items[index]; } }
        public FileGroup this[string name] { get { return m_items.FirstOrDefault(g => g.Name == name); } }
    }

    public class FileGroup
    {
        internal FileGroup(string name, List<DataFile> files) { Name = name; Files = new DataFileCollection(files); }
        public string Name { get; private set; }
        public DataFileCollection Files { get; private set; }
        /// <summary>
        /// This stub always returns false, while SMO reports true for a FILESTREAM filegroup.
        /// </summary>
        public bool IsFileStream { get { return false; } }
    }

    public class DataFileCollection
    {
        readonly List<DataFile> m_items;
        internal DataFileCollection(List<DataFile> items) { m_items = items; }
        public int Count { get { return m_items.Count; } }
        public DataFile this[int index] { get { return m_items[index]; } }
    }

    public class DataFile
    {
        readonly DatabaseFileState m_file;
        internal DataFile(DatabaseFileState file) { m_file = file; }
        public string Name { get { return m_file.LogicalName; } }
        public string FileName { get { return m_file.PhysicalName; } }
        public int ID { get { return m_file.Id; } }
        /// <summary>Size in KB: the catalog's size, or the file's when it grew larger.</summary>
        public double Size { get { return SizeKB(m_file); } }

        internal static double SizeKB(DatabaseFileState f)
        {
            var info = new System.IO.FileInfo(SqlStore.LocalPath(f.PhysicalName));
            long actual = info.Exists ? (info.Length + 1023) / 1024 : 0;
            return Math.Max(f.SizeKB, actual);
        }
    }

    public class LogFileCollection
    {
        readonly List<LogFile> m_items;
        internal LogFileCollection(List<LogFile> items) { m_items = items; }
        public int Count { get { return m_items.Count; } }
        public LogFile this[int index] { get { return m_items[index]; } }
    }

    public class LogFile
    {
        readonly DatabaseFileState m_file;
        internal LogFile(DatabaseFileState file) { m_file = file; }
        public string Name { get { return m_file.LogicalName; } }
        public string FileName { get { return m_file.PhysicalName; } }
        public int ID { get { return m_file.Id; } }
        public double Size { get { return DataFile.SizeKB(m_file); } }
    }
}
