// Stand-in for SQL Server Management Objects (SMO): Backup and Restore over the SQL Server stand-in's
// store, raising PercentComplete (at each PercentCompleteNotification step), Information and
// Complete while SqlBackup / SqlRestore run, as SMO relays the server's messages.
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Microsoft.SqlServer.Management.Common;
using SqlServerStandIn;

namespace Microsoft.SqlServer.Management.Smo
{
    public class PercentCompleteEventArgs : ServerMessageEventArgs
    {
        public PercentCompleteEventArgs(System.Data.SqlClient.SqlError error, int percent) : base(error)
        {
            Percent = percent;
            Message = error.Message;
        }
        public int Percent { get; private set; }
        public string Message { get; private set; }
    }

    public delegate void PercentCompleteEventHandler(object sender, PercentCompleteEventArgs e);

    public class BackupDeviceItem
    {
        public BackupDeviceItem(string name, DeviceType deviceType) { Name = name; DeviceType = deviceType; }
        public string Name { get; set; }
        public DeviceType DeviceType { get; set; }
    }

    public class BackupDeviceList : List<BackupDeviceItem>
    {
    }

    public class RelocateFile
    {
        public RelocateFile(string logicalFileName, string physicalFileName) { LogicalFileName = logicalFileName; PhysicalFileName = physicalFileName; }
        public string LogicalFileName { get; set; }
        public string PhysicalFileName { get; set; }
    }

    public abstract class BackupRestoreBase
    {
        StoreOperation m_running;
        volatile bool m_abortRequested;

        protected BackupRestoreBase() { Devices = new BackupDeviceList(); }

        public BackupDeviceList Devices { get; private set; }
        public string Database { get; set; }
        public int PercentCompleteNotification { get; set; } = 10;
        /// <summary>
        /// This stub never reads ContinueAfterError, unlike SMO, which adds CONTINUE_AFTER_ERROR to
        /// the statement.
        /// </summary>
        public bool ContinueAfterError { get; set; }

        public event PercentCompleteEventHandler PercentComplete;
        public event ServerMessageEventHandler Information;
        public event ServerMessageEventHandler Complete;

        /// <summary>Stops the running SqlBackup / SqlRestore (or the next one to start), which then fails.</summary>
        public void Abort()
        {
            m_abortRequested = true;
            var op = m_running;
            if (op != null) op.Aborted = true;
        }

        /// <summary>
        /// This stub rejects any device other than a file with error 3206, while SMO passes tape,
        /// URL and logical backup devices on to the server.
        /// </summary>
        internal List<string> DeviceNames(Server server)
        {
            foreach (var d in Devices)
            {
                if (d.DeviceType != DeviceType.File)
                {
                    throw new SqlStoreException(3206, "No entry in sysdevices for backup device '" + d.Name + "'. Update sysdevices and rerun statement.");
                }
            }
            return Devices.Select(d => d.Name).ToList();
        }

        internal void RunOperation(Server server, string failure, string statement, Action<StoreOperation> action)
        {
            var op = new StoreOperation { Stats = PercentCompleteNotification };
            string name = server.ConnectionContext.ServerInstance;
            op.Message = (number, text) =>
            {
                var error = SmoErrors.ToSqlError(number, text, 1, 0, name);
                if (number == 3211)
                {
                    int percent;
                    int.TryParse(text.Split(' ')[0], out percent);
                    var h = PercentComplete;
                    if (h != null) h(this, new PercentCompleteEventArgs(error, percent));
                }
                else if (number == 3014)
                {
                    var h = Complete;
                    if (h != null) h(this, new ServerMessageEventArgs(error));
                }
                else
                {
                    var h = Information;
                    if (h != null) h(this, new ServerMessageEventArgs(error));
                }
            };
            m_running = op;
            try
            {
                server.Run(failure, () =>
                {
                    server.ConnectionContext.Executed(statement);
                    if (m_abortRequested) op.Aborted = true;
                    action(op);
                });
            }
            finally
            {
                m_running = null;
                m_abortRequested = false;
            }
        }
    }

    public class Backup : BackupRestoreBase
    {
        public BackupActionType Action { get; set; }
        public string BackupSetName { get; set; }
        public string BackupSetDescription { get; set; }
        public bool Incremental { get; set; }
        public bool Initialize { get; set; }
        public DateTime ExpirationDate { get; set; }
        public BackupTruncateLogType LogTruncation { get; set; } = BackupTruncateLogType.Truncate;
        public BackupCompressionOptions CompressionOption { get; set; }

        public void SqlBackup(Server srv)
        {
            var req = new BackupRequest
            {
                Database = Database, Action = (int)Action, Incremental = Incremental, Initialize = Initialize,
                Name = BackupSetName, Description = BackupSetDescription,
                ExpirationDate = ExpirationDate == DateTime.MinValue ? (DateTime?)null : ExpirationDate,
                Compression = CompressionOption == BackupCompressionOptions.On,
                TruncateOnly = Action == BackupActionType.Log && LogTruncation == BackupTruncateLogType.TruncateOnly,
            };
            string statement = (Action == BackupActionType.Log ? "BACKUP LOG [" : "BACKUP DATABASE [") + Database + "] TO "
                + string.Join(", ", Devices.Select(d => "DISK = N'" + d.Name + "'")) + " WITH "
                + (Incremental ? "DIFFERENTIAL , " : "") + (Initialize ? "INIT , " : "NOINIT , ")
                + "NAME = N'" + BackupSetName + "', STATS = " + PercentCompleteNotification;
            RunOperation(srv, srv.Failed("Backup"), statement, op =>
            {
                req.Devices = DeviceNames(srv);
                req.UserName = srv.ConnectionContext.Session.Login;
                srv.Instance.Backup(req, op);
            });
        }
    }

    public class Restore : BackupRestoreBase
    {
        public Restore() { RelocateFiles = new List<RelocateFile>(); }

        public RestoreActionType Action { get; set; }
        public int FileNumber { get; set; }
        public bool ReplaceDatabase { get; set; }
        public bool NoRecovery { get; set; }
        public List<RelocateFile> RelocateFiles { get; private set; }

        public void SqlRestore(Server srv)
        {
            var req = new RestoreRequest
            {
                Database = Database, Action = (int)Action, FileNumber = FileNumber, Replace = ReplaceDatabase, NoRecovery = NoRecovery
            };
            foreach (var r in RelocateFiles) req.Relocate[r.LogicalFileName] = r.PhysicalFileName;
            string statement = (Action == RestoreActionType.Log ? "RESTORE LOG [" : "RESTORE DATABASE [") + Database + "] FROM "
                + string.Join(", ", Devices.Select(d => "DISK = N'" + d.Name + "'")) + " WITH  FILE = " + FileNumber + ", "
                + string.Concat(RelocateFiles.Select(r => " MOVE N'" + r.LogicalFileName + "' TO N'" + r.PhysicalFileName + "', "))
                + (NoRecovery ? " NORECOVERY, " : "") + (ReplaceDatabase ? " REPLACE, " : "") + " STATS = " + PercentCompleteNotification;
            RunOperation(srv, srv.Failed("Restore"), statement, op =>
            {
                req.Devices = DeviceNames(srv);
                req.UserName = srv.ConnectionContext.Session.Login;
                srv.Instance.Restore(req, op);
            });
        }

        /// <summary>RESTORE VERIFYONLY of the set at FileNumber.</summary>
        public bool SqlVerify(Server srv, bool loadHistory, out string errorMessage)
        {
            // This stub ignores loadHistory, whereas SMO adds LOADHISTORY to the verify statement
            // when it is true.
            string message = null;
            bool ok = srv.Run(srv.Failed("Verify"), () => srv.Instance.VerifyBackup(DeviceNames(srv), FileNumber, out message));
            errorMessage = ok ? null : message;
            return ok;
        }

        public DataTable ReadBackupHeader(Server srv)
        {
            // Only the first device is read, and an empty device list passes null. SMO reads the
            // header from all devices of the media set.
            return srv.Run(srv.Failed("Read backup header"), () =>
            {
                var names = DeviceNames(srv);
                srv.ConnectionContext.Executed("RESTORE HEADERONLY FROM DISK = N'" + names.FirstOrDefault() + "'");
                return srv.Instance.ReadBackupHeader(names.FirstOrDefault());
            });
        }

        public DataTable ReadFileList(Server srv)
        {
            return srv.Run(srv.Failed("Read file list"), () =>
            {
                var names = DeviceNames(srv);
                srv.ConnectionContext.Executed("RESTORE FILELISTONLY FROM DISK = N'" + names.FirstOrDefault() + "'");
                return srv.Instance.ReadFileList(names.FirstOrDefault(), FileNumber);
            });
        }
    }
}
