/*
 * Runs full, differential and log backups of one database to a single file through the SMO Backup
 * held in m_backup, passing its progress, information and completion messages on to m_event. Each
 * backup resets that object with InitBackup, writes the requested recovery model to the database
 * with Alter, adds the file as the device and calls SqlBackup on the server taken from the
 * instance. OnAbort stops a backup that is running.
 */
using System;
using System.IO;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;
using EUSMOInterface;

namespace SMO2005
{
     /// <summary>
     /// Backs up a database or its log to a file; the Backup object is created once and reused, and
     /// each call starts from an empty device list.
     /// </summary>
     class CEUSMO2005Backup : CVirtualEUSMOBackup
    {
         /// <summary>
         /// Does nothing before the first backup, because m_backup is only created inside
         /// InitBackup.
         /// </summary>
         protected override void OnAbort() 
         {
             if (null != m_backup)
             {
                 m_backup.Abort( );
             }
         }
         protected override void OnBackupDataBase( IEUSMOInstance instance, string destFileName, RecoverMode modeRecover ) 
         {

             try
             {
                // A database backup never truncates the log; this has to be set before InitBackup,
                // which copies it into LogTruncation.
                this.IsLogTruncation = false;
                this.InitBackup( );
                Server server = (Server)instance.GetInstance();
                Database db = server.Databases[this.DataBaseName];
                // The chosen recovery model is saved before the backup; unknown modes fall back
                // to Full.
                switch (modeRecover)
                {
                    case RecoverMode.Simple:
                        db.DatabaseOptions.RecoveryModel = RecoveryModel.Simple;
                        break;
                    case RecoverMode.FullRecover:
                        db.DatabaseOptions.RecoveryModel = RecoveryModel.Full;
                        break;
                    case RecoverMode.LogRecover:
                        db.DatabaseOptions.RecoveryModel = RecoveryModel.BulkLogged;
                        break;
                    default:
                        db.DatabaseOptions.RecoveryModel = RecoveryModel.Full;
                        break;
                }
                // Alter sends the new recovery model to the server before the backup starts, so
                // the backup runs under the chosen model.
                db.Alter();
                 m_backup.Action = BackupActionType.Database;
                 BackupDeviceItem item = new BackupDeviceItem(destFileName, DeviceType.File);
                 m_backup.Devices.Add(item);

                 // IsFullBackup already chose Incremental in InitBackup; here it only picks the
                 // name and description stored with the backup set.
                 if ( this.IsFullBackup ) 
                 {
                     m_backup.BackupSetDescription = "tb full backup";
                     m_backup.BackupSetName = "tb full backup";
                 }
                 else
                 {
                     m_backup.BackupSetDescription = "tb different backup";
                     m_backup.BackupSetName = "tb different backup";
                 }

                 // A value of 1 raises PercentComplete at every percent, so BackupPercentComplete
                 // can run up to 100 times per backup.
                 m_backup.PercentCompleteNotification = 1;
                 m_backup.SqlBackup( server );
             }
             catch ( Exception ex )
             {
                 // Callers get the nested server error when SMO wrapped one, and otherwise the
                 // exception as caught.
                 throw ex.InnerException ?? ex;
             }
         }

         protected override void OnBackupLog( IEUSMOInstance instance, string destFileName, RecoverMode modeRecover ) 
         {
             try
             {
                // Forcing IsFullBackup makes InitBackup turn Incremental off for every log backup;
                // IsLogTruncation keeps whatever value the caller gave it.
                this.IsFullBackup = true;
                this.InitBackup( );
                Server server = (Server)instance.GetInstance( );
                Database db = server.Databases[this.DataBaseName];
                switch (modeRecover)
                {
                    case RecoverMode.Simple:
                        db.DatabaseOptions.RecoveryModel = RecoveryModel.Simple;
                        break;
                    case RecoverMode.FullRecover:
                        db.DatabaseOptions.RecoveryModel = RecoveryModel.Full;
                        break;
                    case RecoverMode.LogRecover:
                        db.DatabaseOptions.RecoveryModel = RecoveryModel.BulkLogged;
                        break;
                    default:
                        db.DatabaseOptions.RecoveryModel = RecoveryModel.Full;
                        break;
                }
                db.Alter();
                 m_backup.Action = BackupActionType.Log;
                 BackupDeviceItem item = new BackupDeviceItem(destFileName, DeviceType.File);
                 m_backup.Devices.Add(item);
                 m_backup.BackupSetDescription = "tb log backup";
                 m_backup.BackupSetName = "tb log backup";
 
                 m_backup.PercentCompleteNotification = 1;
                 m_backup.SqlBackup( server );
             }
             catch ( Exception ex )
             {
                 throw ex.InnerException ?? ex;
             }
         }

         /// <summary>
         /// 初始化备份
         /// </summary>
         private void InitBackup() 
         {
             // The Backup and its three handlers are created on the first call only, so the
             // handlers stay attached once however many backups run.
             if ( null == m_backup ) 
             {
                 m_backup = new Microsoft.SqlServer.Management.Smo.Backup( );
                 m_backup.Complete += new ServerMessageEventHandler( BackupComplete );
                 m_backup.PercentComplete += new PercentCompleteEventHandler( BackupPercentComplete );
                 m_backup.Information += new ServerMessageEventHandler( BackupInformation );
 
             }
             // This is reapplied on every call, so a truncation setting from an earlier backup
             // never carries over.
             if ( this.IsLogTruncation )
             {
                 m_backup.LogTruncation = BackupTruncateLogType.Truncate;
             }
             else
             {
                 m_backup.LogTruncation = BackupTruncateLogType.NoTruncate;
             }

             // Full backups are not incremental; otherwise SMO takes a differential backup.
             m_backup.Incremental = !this.IsFullBackup;
             m_backup.ExpirationDate = new DateTime( 2006, 10, 5 );
             // IsErrorNext decides whether the server keeps going after an error while reading the
             // database.
             m_backup.ContinueAfterError = this.IsErrorNext;
             m_backup.Database = this.DataBaseName;
             // Without this, files added by earlier calls would stay as devices and the next
             // backup would be split across all of them.
             m_backup.Devices.Clear();
         }

         private void BackupInformation( object sender, ServerMessageEventArgs e)
         {
             // Messages are dropped when m_event is not set; e.Error holds the server message
             // whose text is passed on.
             if ( null != m_event )
             {
                 m_event.NotifyEvent( e.Error.Message );
             }
         }

         private void BackupPercentComplete( object sender, PercentCompleteEventArgs e ) 
         {
             if ( null != m_event ) 
             {
                 m_event.PercentEvent( e.Percent );
             }
         }

         private void BackupComplete(object sender, ServerMessageEventArgs e)
         {
             if ( null != m_event ) 
             {
                 // The final server message text goes to CommpleteEvent.
                 m_event.CommpleteEvent( e.Error.Message );
             }
         }

         private Microsoft.SqlServer.Management.Smo.Backup m_backup;
    }
}
