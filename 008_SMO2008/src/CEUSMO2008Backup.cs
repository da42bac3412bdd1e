/*
 * Runs SQL Server database and transaction log backups to a file through SMO, and can abort a
 * running backup. Each backup sets the database's recovery model and calls Alter first. It then
 * prepares one reused Backup object in InitBackup and runs it synchronously with SqlBackup.
 * Progress, informational and completion messages from that object are passed on to the inherited
 * m_event sink when one is set. Both backup paths rethrow a failure's inner exception when there
 * is one, so callers see the underlying server error.
 */
using System;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;
using EUSMOInterface;
using System.Data.SqlClient;

namespace SMO2008
{
    //backup file
    public class CEUSMO2008Backup:CVirtualEUSMOBackup
    {
        /// <summary>
        /// Created lazily by InitBackup and kept for later backups, so its event handlers are
        /// attached only once; OnAbort relies on it to reach a backup that is running.
        /// </summary>
        private Backup m_backup;

        protected override void OnAbort()
        {
            // Before any backup has been prepared the field is null and aborting does nothing.
            if (m_backup != null)
            {
                m_backup.Abort();
            }
        }

        protected override void OnBackupDataBase(IEUSMOInstance instance, string destFileName,RecoverMode modeRecover)
        {
            // Marks that the StatementExecuted handler may be attached, so the catch block removes
            // it only in that case.
            bool isConnection = false;
            Server server = (Server)instance.GetInstance();
            if (server == null)
            {
                throw new Exception("the server is null!");
            }
            // Captured before the try so that both the success and the failure paths can put the
            // connection's original timeout back.
            int oldTimeOut = server.ConnectionContext.StatementTimeout;
            try{
                // Must precede InitBackup, which reads this flag to choose NoTruncate for a
                // database backup.
                this.IsLogTruncation = false;
                CEULogFile.OutPutDebug("---1-backup init!----");

                InitBackup();

                if (!server.Databases.Contains(DataBaseName))
                {
                    throw new Exception("the database no found:" + DataBaseName);
                }
                Database database = server.Databases[DataBaseName];

                // Any unlisted mode falls back to the Full recovery model, the same as
                // FullRecover.
                switch (modeRecover)
                {
                    case RecoverMode.Simple:
                        database.DatabaseOptions.RecoveryModel = Microsoft.SqlServer.Management.Smo.RecoveryModel.Simple;
                        break;
                    case RecoverMode.FullRecover:
                        database.DatabaseOptions.RecoveryModel = Microsoft.SqlServer.Management.Smo.RecoveryModel.Full;
                        break;
                    case RecoverMode.LogRecover:
                        database.DatabaseOptions.RecoveryModel = Microsoft.SqlServer.Management.Smo.RecoveryModel.BulkLogged;
                        break;
                    default:
                        database.DatabaseOptions.RecoveryModel = Microsoft.SqlServer.Management.Smo.RecoveryModel.Full;
                        break;
                }
                // Sends the recovery model change to the server before the backup starts.
                database.Alter();

                CEULogFile.OutPutDebug("---2-set backup action");
                m_backup.Action = BackupActionType.Database;

                CEULogFile.OutPutDebug("---3-set backup devices");

                BackupDeviceItem deviceItem = new BackupDeviceItem(destFileName, DeviceType.File);
                // InitBackup has emptied the device list of the reused Backup object.
                m_backup.Devices.Add(deviceItem);

                CEULogFile.OutPutDebug("---4-set backup fullbackup");
                if (IsFullBackup)
                {
                    string text = "tb full backup";
                    m_backup.BackupSetDescription = text;
                    m_backup.BackupSetName = text;
                }
                else
                {
                    string text = "tb different backup";
                    m_backup.BackupSetDescription = text;
                    m_backup.BackupSetName = text;
                }
                // Asks SMO to raise PercentComplete at every one percent step, so
                // BackupPercentComplete can fire up to about 100 times.
                m_backup.PercentCompleteNotification = 1;

                isConnection = true;
                CEULogFile.OutPutDebug("---set backup timeout Begin----");
                
                // The large statement timeout applies to the shared server connection while the
                // backup runs. Both exit paths restore oldTimeOut.
                server.ConnectionContext.StatementTimeout = 1080000;
                CEULogFile.OutPutDebug(string.Format("TimeOut:old={0},set={1}", oldTimeOut, server.ConnectionContext.StatementTimeout));
    
                CEULogFile.OutPutDebug("---set backup timeout Over----");

                server.ConnectionContext.StatementExecuted += new StatementEventHandler(ConnectionContext_StatementExecuted);

                CEULogFile.OutPutDebug("---4-set backup run");
                // Blocks until the server finishes. Progress and completion arrive meanwhile
                // through the handlers InitBackup attached.
                m_backup.SqlBackup(server);

                CEULogFile.OutPutDebug("---5-set backup end");

                server.ConnectionContext.StatementExecuted -= new StatementEventHandler(ConnectionContext_StatementExecuted);
                server.ConnectionContext.StatementTimeout = oldTimeOut;
                
            }
            catch (System.Exception ex)
            {
                CEULogFile.OutPutDebug("****backup error:" + ex.Message + "****");
                if (ex.InnerException != null)
                {
                    CEULogFile.OutPutDebug("****backup error:" + ex.InnerException.Message + "****");
                }

                // Removing a handler that was never added has no effect, but the flag limits the
                // removal to runs that reached the subscription step.
                if (isConnection)
                {
                    server.ConnectionContext.StatementExecuted -= new StatementEventHandler(ConnectionContext_StatementExecuted);
                }

                server.ConnectionContext.StatementTimeout = oldTimeOut;

                // When SMO wraps the server's error, the inner exception is thrown in its place.
                // Otherwise the original exception is rethrown unchanged.
                if (ex.InnerException == null)
                {
                    throw;
                }
                throw ex.InnerException;
            }

        }

        /// <summary>
        /// Echoes to the console each SQL statement SMO runs on the connection during the database
        /// backup, including the generated backup command.
        /// </summary>
        void ConnectionContext_StatementExecuted(object sender, StatementEventArgs e)
        {
            System.Console.WriteLine("==SqlStatement Begin===========================");
            System.Console.WriteLine(e.SqlStatement);
            System.Console.WriteLine("==SqlStatement End===========================");
        }

        protected override void OnBackupLog(IEUSMOInstance instance, string destFileName, RecoverMode modeRecover)
        {
            try
            {
                // A log backup is never differential: setting this makes InitBackup set
                // Incremental to false.
                this.IsFullBackup = true;
                InitBackup();
                Server server = (Server)instance.GetInstance();
                // As in the database backup, a missing database is reported by name; the statement
                // timeout keeps its current value.
                if (!server.Databases.Contains(DataBaseName))
                {
                    throw new Exception("the database no found:" + DataBaseName);
                }
                Database database = server.Databases[DataBaseName];
                switch (modeRecover)
                {
                    case RecoverMode.Simple:
                        database.DatabaseOptions.RecoveryModel = Microsoft.SqlServer.Management.Smo.RecoveryModel.Simple;
                        break;
                    case RecoverMode.FullRecover:
                        database.DatabaseOptions.RecoveryModel = Microsoft.SqlServer.Management.Smo.RecoveryModel.Full;
                        break;
                    case RecoverMode.LogRecover:
                        database.DatabaseOptions.RecoveryModel = Microsoft.SqlServer.Management.Smo.RecoveryModel.BulkLogged;
                        break;
                    default:
                        database.DatabaseOptions.RecoveryModel = Microsoft.SqlServer.Management.Smo.RecoveryModel.Full;
                        break;
                }
                database.Alter();

                // Reuses the settings InitBackup applied. Only the action, device and set names
                // differ from the database path.
                m_backup.Action = BackupActionType.Log;
                BackupDeviceItem deviceItem = new BackupDeviceItem(destFileName, DeviceType.File);
                m_backup.Devices.Add(deviceItem);
                string text = "tb log backup";
                m_backup.BackupSetDescription = text;
                m_backup.BackupSetName = text;
                m_backup.PercentCompleteNotification = 1;
                m_backup.SqlBackup(server);

            }
            catch (System.Exception ex)
            {
                if (ex.InnerException == null)
                {
                    throw;
                }
                throw ex.InnerException;
            }
        }

        //init m_backup
        private void InitBackup()
        {
            // Handlers are attached only when the object is first created. Later calls reset just
            // the per-run properties, so handlers never pile up.
            if (m_backup == null)
            {
                m_backup = new Backup();
                m_backup.Complete += new ServerMessageEventHandler(BackupComplete);
                m_backup.PercentComplete += new PercentCompleteEventHandler(BackupPercentComplete);
                m_backup.Information += new ServerMessageEventHandler(BackupInformation);
            }
            // TruncateOnly is chosen only when IsLogTruncation is already set when this runs; the
            // database path clears it beforehand.
            if (IsLogTruncation)
            {
                m_backup.LogTruncation = BackupTruncateLogType.TruncateOnly;
            }
            else
            {
                m_backup.LogTruncation = BackupTruncateLogType.NoTruncate;
            }
            // Initialize overwrites any existing backup sets in the destination file; in append
            // mode the new set is added after them.
            m_backup.Initialize = !IsAppendMode;
            // With IsFullBackup false, the backup is differential, holding only changes since the
            // last full backup.
            m_backup.Incremental = !IsFullBackup;
            m_backup.ExpirationDate = new DateTime(2006, 10, 5);
            // When IsErrorNext is set, the server is asked to keep going past errors it meets
            // while reading the database.
            m_backup.ContinueAfterError = IsErrorNext;
            m_backup.Database = DataBaseName;
            // Compression is switched on or off explicitly on every run, so a setting from an
            // earlier backup does not carry over.
            m_backup.CompressionOption = IsCompression ? BackupCompressionOptions.On : BackupCompressionOptions.Off;
            m_backup.Devices.Clear();
        }

        //backup information
        private void BackupInformation(object sender, ServerMessageEventArgs e)
        {
            if (m_event != null)
            {
                // Server informational messages arrive in e.Error; only their text is forwarded.
                m_event.NotifyEvent(e.Error.Message);
            }
        }

        //backup percent
        private void BackupPercentComplete(object sender, PercentCompleteEventArgs e)
        {
            if (m_event != null)
            {

                // Progress is echoed to the console only when an event sink exists, because the
                // whole body sits inside the null check.
                System.Console.WriteLine(string.Format(" backup percent :{0}", e.Percent));

                m_event.PercentEvent(e.Percent);
            }
        }

        //backup complete
        private void BackupComplete(object sender, ServerMessageEventArgs e)
        {
            if (m_event != null)
            {
                CEULogFile.OutPutDebug("bakcup complete!");
                // The completion message text from the server is handed to the sink. With no sink,
                // completion is neither logged nor reported.
                m_event.CommpleteEvent(e.Error.Message);
            }
        }
    }
}
