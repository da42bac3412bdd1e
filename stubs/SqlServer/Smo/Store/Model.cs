// Stand-in for SQL Server: the catalog kept on disk for one instance (instance.xml under the folder
// named by SQLSERVER_STANDIN_ROOT) and for one database (the header of its primary data file).
using System;
using System.Collections.Generic;

namespace SqlServerStandIn
{
    public class InstanceState
    {
        public string Name;                 // MSSQLSERVER for the default instance
        public string Version;              // e.g. 9.00.5000.00, 10.0.5500.0, 10.50.6000.34, 11.0.7001.0
        public int NextDatabaseId = 5;
        public int NextSpid = 51;
        public bool SingleUser;             // started with -m: one connection at a time
        public List<LoginState> Logins = new List<LoginState>();
        public List<DatabaseState> Databases = new List<DatabaseState>();
        public List<SessionState> Sessions = new List<SessionState>();
    }

    public class LoginState
    {
        public string Name;
        public string Password;             // null for a Windows login
        public bool Windows;
    }

    public class SessionState
    {
        public int Spid;
        public string Login;
        public string Database;
        public int ProcessId;
        public DateTime LoginTime;
    }

    public class DatabaseState
    {
        public string Name;
        public int Id;
        public string Owner;
        public string Status = "ONLINE";    // ONLINE, OFFLINE, RESTORING
        public int CompatibilityLevel;
        public bool IsSystem;
        public DateTime CreateDate;
        public Guid FamilyGuid;
        public DatabaseOptionsState Options = new DatabaseOptionsState();
        public string FilestreamDirectoryName;
        public int FilestreamNonTransactedAccess;   // 0 off, 1 read only, 2 full
        public List<DatabaseFileState> Files = new List<DatabaseFileState>();
        public long Lsn = 1000;             // last log sequence number used
        public long DiffBaseLsn;            // checkpoint LSN of the last full backup (0: none)
        public Guid DiffBaseGuid;
        public long LastLogBackupLsn;       // where the next log backup starts
        public long RestoredLsn;            // while RESTORING: how far the restore sequence got
        public Guid RestoredBaseGuid;

        public DatabaseFileState PrimaryFile()
        {
            return Files.Find(f => f.Type == "D");
        }
        public DatabaseFileState LogFile()
        {
            return Files.Find(f => f.Type == "L");
        }
    }

    /// <summary>Field names are SMO's DatabaseOptions property names; enum values are SMO's.</summary>
    public class DatabaseOptionsState
    {
        public bool AnsiNullDefault, AnsiNullsEnabled, AnsiPaddingEnabled, AnsiWarningsEnabled, ArithmeticAbortEnabled;
        public bool AutoClose, AutoCreateStatistics = true, AutoShrink, AutoUpdateStatistics = true, AutoUpdateStatisticsAsync;
        public bool BrokerEnabled, CloseCursorsOnCommitEnabled, ConcatenateNullYieldsNull, DatabaseOwnershipChaining;
        public bool DateCorrelationOptimization, IsParameterizationForced, LocalCursorsDefault, NumericRoundAbortEnabled;
        public bool QuotedIdentifiersEnabled, ReadOnly, RecursiveTriggersEnabled;
        public int PageVerify = 2;          // 0 None, 1 TornPageDetection, 2 Checksum
        public int RecoveryModel = 1;       // 1 Full, 2 BulkLogged, 3 Simple
        public int UserAccess;              // 0 Multiple, 1 Single, 2 Restricted
        public Guid ServiceBrokerGuid;

        public DatabaseOptionsState Clone()
        {
            return (DatabaseOptionsState)MemberwiseClone();
        }
    }

    public class DatabaseFileState
    {
        public int Id;
        public string LogicalName;
        public string PhysicalName;         // Windows form, with backslashes
        public string Type;                 // D data, L log
        public string FileGroup;            // PRIMARY for data files, null for the log
        public long SizeKB;
        public long CreateLsn;
        public Guid UniqueId;
    }

    /// <summary>One backup set of a backup file (the stand-in's own media format).</summary>
    public class BackupSetRecord
    {
        public string BackupName, BackupDescription, UserName, ServerName, MachineName, DatabaseName;
        public int BackupType;              // 1 database, 2 log, 5 differential database
        public DateTime? ExpirationDate;
        public bool Compressed;
        public int DatabaseVersion;
        public DateTime DatabaseCreationDate, BackupStartDate, BackupFinishDate;
        public long BackupSize, CompressedBackupSize;
        public long FirstLsn, LastLsn, CheckpointLsn, DatabaseBackupLsn, DifferentialBaseLsn;
        public Guid DifferentialBaseGuid, BackupSetGuid, FamilyGuid;
        public int CompatibilityLevel, RecoveryModel;
        public string SoftwareVersion;
        public bool IsReadOnly, IsSingleUser;
        public DatabaseState Database;      // the catalog entry at backup time
        public List<BackupFileImage> Files = new List<BackupFileImage>();
    }

    public class BackupFileImage
    {
        public int FileId;
        public byte[] Data;                 // the file's bytes (gzip when the set is compressed)
    }
}
