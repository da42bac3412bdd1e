/*
 * Runs SMO restores from a backup file for the restore base class, either over the database's
 * current files or relocated into a chosen folder, and reads backup headers. DataBasename,
 * IsActionDB and Replace are inherited settings read at restore time. When m_event is set, it
 * receives progress every 10 percent, informational messages and completion. If a restore fails,
 * the code tries to leave the database online, or removes one it created itself, and then rethrows
 * the underlying exception.
 */
using System;
using System.Linq;
using Microsoft.SqlServer.Management.Smo;
using EUSMOInterface;
using Microsoft.SqlServer.Management.Common;
using System.Data;

namespace SMO2008
{
    public class CEUSMO2008Restore : CVirtualEUSMORestore
    {
        /// <summary>
        /// Holds the restore in progress or the last one prepared; OnAbort cancels it and
        /// OnGetBackFileHead reuses it.
        /// </summary>
        private Restore m_Restore;

        protected override void OnRestore(IEUSMOInstance instance, string sourceFileName, int nFileNumber)
        {
            try
            {
                Microsoft.SqlServer.Management.Smo.Server server = (Microsoft.SqlServer.Management.Smo.Server)instance.GetInstance();
                m_Restore = new Restore();
                // Handlers go on a fresh Restore object each call, so events from one restore are
                // not forwarded twice.
                m_Restore.PercentComplete += new PercentCompleteEventHandler(RestorePercentComplete);
                m_Restore.Information += new ServerMessageEventHandler(RestoreInformation);
                m_Restore.Complete += new ServerMessageEventHandler(RestoreComplete);
                BackupDeviceItem deviceItem = new BackupDeviceItem(sourceFileName, DeviceType.File);
                m_Restore.Devices.Add(deviceItem);

                // FileNumber picks which backup set inside the file to restore, counting from 1.
                m_Restore.FileNumber = nFileNumber;
                m_Restore.Database = DataBasename;
                m_Restore.PercentCompleteNotification = 10;
                m_Restore.ReplaceDatabase = true;

                // IsActionDB selects a full database restore; otherwise a transaction log backup
                // is applied.
                if (IsActionDB)
                {
                    m_Restore.Action = RestoreActionType.Database;
                }
                else
                {
                    m_Restore.Action = RestoreActionType.Log;
                }
                // Without Replace, the database is left restoring so further log backups can be
                // applied, and the online and verify steps run only with Replace.
                if (!Replace)
                {
                    m_Restore.NoRecovery = true;
                }
                m_Restore.SqlRestore(server);
                if (Replace)
                {
                    server.Databases[DataBasename].SetOnline();

                    string message;
                    // SqlVerify checks the backup media and passes back a message, which becomes
                    // the thrown exception on failure.
                    if (!m_Restore.SqlVerify(server, true, out message))
                    {
                        throw new Exception(message);
                    }
                }
            }
            catch (Exception ex)
            {
                // Tries to bring the database back online before rethrowing, so a failed restore
                // does not leave it unusable. A failure here is only logged; the original exception
                // is rethrown.
                try
                {
                    Microsoft.SqlServer.Management.Smo.Server server = (Microsoft.SqlServer.Management.Smo.Server)instance.GetInstance();
                    server.Databases[DataBasename].SetOnline();
                }
                catch (Exception exc)
                {
                    CEULogFile.OutPutDebug("online error:" + (exc.InnerException ?? exc).Message);
                }
                throw ex.InnerException ?? ex;    
            }
        }

        void RestoreComplete(object sender, ServerMessageEventArgs e)
        {
            if (m_event != null)
            {
                // Completion and information arrive as server messages, and only their text is
                // forwarded.
                m_event.CommpleteEvent(e.Error.Message);
            }
        }

        void RestoreInformation(object sender, ServerMessageEventArgs e)
        {
            if (m_event != null)
            {
                m_event.NotifyEvent(e.Error.Message);
            }
        }

        void RestorePercentComplete(object sender, PercentCompleteEventArgs e)
        {
            if (m_event != null)
            {
                m_event.PercentEvent(e.Percent);
            }
        }


        protected override void OnRestore(IEUSMOInstance instance, string sourceFileName, string destFolder, int nFileNumber)
        {
            // Records whether this call created the database, which decides whether a failure
            // removes it or only brings it back online.
            bool bCreateDB = false;
            try
            {

                Microsoft.SqlServer.Management.Smo.Server server = (Microsoft.SqlServer.Management.Smo.Server)instance.GetInstance();
                //如果没有创建db,创建db
                if (!server.Databases.Contains(DataBasename))
                {
                    // CreateDataBase makes an empty placeholder that the restore then overwrites.
                    instance.CreateDataBase(DataBasename);
                    bCreateDB = true;
                }
                m_Restore = new Restore();
                m_Restore.PercentComplete += new PercentCompleteEventHandler(RestorePercentComplete);
                m_Restore.Information += new ServerMessageEventHandler(RestoreInformation);
                m_Restore.Complete += new ServerMessageEventHandler(RestoreComplete);
                BackupDeviceItem deviceItem = new BackupDeviceItem(sourceFileName, DeviceType.File);
                m_Restore.Devices.Add(deviceItem);
                CEULogFile.OutPutDebug("<<<smo restore create RelocateFile bengin>>>");
                m_Restore.FileNumber = nFileNumber;
                // ReadFileList gives one row per file in the chosen backup set: column 0 is the
                // logical name and column 1 the original physical path.
                DataTable tableFiles = m_Restore.ReadFileList(server);
                foreach (DataRow row in tableFiles.Rows)
                {
                    string logicalName = row[0].ToString();
                    CDBFileName dbFileName = new CDBFileName();
                    dbFileName.Path = row[1].ToString();

                    // Files are renamed by position. With DataBasename Sales and two files, the
                    // first becomes Sales0 and the second Sales1, because RelocateFiles.Count
                    // grows after each add.
                    string newFile = string.Format("{0}{1}", DataBasename, m_Restore.RelocateFiles.Count);

                    // The extension is the ExtName of the original path held in CDBFileName, and a
                    // backslash is inserted after destFolder.
                    string newPath = string.Format(@"{0}\{1}.{2}", destFolder, newFile, dbFileName.ExtName);

                    RelocateFile relocate = new RelocateFile(logicalName, newPath);

                    m_Restore.RelocateFiles.Add(relocate);
                }
                CEULogFile.OutPutDebug("<<<smo restore create RelocateFile end>>>");
                CEULogFile.OutPutDebug("restore database name:" + DataBasename);
                m_Restore.Database = DataBasename;
                m_Restore.PercentCompleteNotification = 10;
                // ReplaceDatabase lets the restore overwrite the placeholder or an existing
                // database of the same name.
                m_Restore.ReplaceDatabase = true;
                CEULogFile.OutPutDebug("<<<smo restore start>>>");
                m_Restore.SqlRestore(server);
                CEULogFile.OutPutDebug("<<<smo restore end>>>");

                server.Databases[DataBasename].SetOnline();

                string message;
                if (!m_Restore.SqlVerify(server, true, out message))
                {
                    throw new Exception(message);
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (bCreateDB)
                    {
                        // A database created by this call is removed entirely rather than left
                        // partly restored.
                        instance.KillDataBase(DataBasename);
                    }
                    else
                    {
                        Microsoft.SqlServer.Management.Smo.Server server = (Microsoft.SqlServer.Management.Smo.Server)instance.GetInstance();
                        server.Databases[DataBasename].SetOnline();
                        
                    }
                }
                catch (Exception exc)
                {
                    CEULogFile.OutPutDebug("cleanup error:" + (exc.InnerException ?? exc).Message);
                }
                // Cleanup errors are only logged, and the original failure is rethrown, unwrapped
                // to its inner exception when there is one.
                throw ex.InnerException ?? ex;    

            }
        }

        protected override void OnAbort()
        {
            // With no restore prepared there is nothing to cancel.
            if (m_Restore != null)
            {
                m_Restore.Abort();
            }
        }

        /// <summary>
        /// Reuses m_Restore when it exists, with its devices replaced by this file.
        /// </summary>
        protected override System.Data.DataTable OnGetBackFileHead(IEUSMOInstance instance, string sourceFileName)
        {
            if (m_Restore == null)
            {
                m_Restore = new Restore();
            }

            Microsoft.SqlServer.Management.Smo.Server server = (Microsoft.SqlServer.Management.Smo.Server)instance.GetInstance();

            BackupDeviceItem deviceItem = new BackupDeviceItem(sourceFileName, DeviceType.File);
            m_Restore.Devices.Clear();
            m_Restore.Devices.Add(deviceItem);
            // Each row of the header describes one backup set in the file, which are the sets that
            // FileNumber chooses among.
            return m_Restore.ReadBackupHeader(server);
        }
    }
}
