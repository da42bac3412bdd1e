// Stand-in for SQL Server Management Objects (SMO): the enumerations the callers use, with SMO's
// numeric values.
using System;

namespace Microsoft.SqlServer.Management.Smo
{
    /// <summary>
    /// The SMO enumerations the callers use; each DatabaseStatus value is a single bit, so one
    /// status can combine several.
    /// </summary>
    [Flags]
    public enum DatabaseStatus
    {
        Normal = 1, Restoring = 2, RecoveryPending = 4, Recovering = 8, Suspect = 16, Offline = 32,
        Standby = 64, Shutdown = 128, EmergencyMode = 256, AutoClosed = 512
    }

    public enum RecoveryModel { Full = 1, BulkLogged = 2, Simple = 3 }

    public enum PageVerify { None = 0, TornPageDetection = 1, Checksum = 2 }

    public enum DatabaseUserAccess { Multiple = 0, Single = 1, Restricted = 2 }

    public enum CompatibilityLevel
    {
        Version60 = 60, Version65 = 65, Version70 = 70, Version80 = 80, Version90 = 90, Version100 = 100, Version110 = 110
    }

    public enum AttachOptions { None = 0, EnableBroker = 1, NewBroker = 2, ErrorBrokerConversations = 3, RebuildLog = 4 }

    public enum BackupActionType { Database = 0, Files = 1, Log = 2 }

    public enum RestoreActionType { Database = 0, Files = 1, OnlinePage = 2, OnlineFiles = 3, Log = 4 }

    public enum DeviceType { LogicalDevice = 0, Tape = 1, File = 2, Pipe = 3, VirtualDevice = 4 }

    public enum BackupTruncateLogType { TruncateOnly = 0, NoTruncate = 1, Truncate = 2 }

    public enum BackupCompressionOptions { Default = 0, On = 1, Off = 2 }

    public enum FilestreamNonTransactedAccessType { Off = 0, ReadOnly = 1, Full = 2 }
}
