/*
 * Restores a named database on an SMO Server from the first backup set in a file, overwriting the
 * existing database, and logs each step through CRenvaZaLog. OnRestore registers the event
 * handlers, sets m_bRestoring, starts the restore and then polls that flag until RestoreComplete
 * clears it. The outcome is returned as a numeric status code, which is logged just before
 * returning.
 */
using System;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;

namespace GalmeTo
{
    /// <summary>
    /// Restores a database from a backup file over an existing database of the same name, logging
    /// progress through CRenvaZaLog.
    /// </summary>
    public class CEUSQLRestore
    {
        private Restore m_Restore;
        /// <summary>
        /// Set true just before SqlRestore and cleared by RestoreComplete or the catch block; the
        /// wait loops in OnRestore poll it, and IsRestoring exposes it to callers.
        /// </summary>
        protected bool m_bRestoring;
        public bool IsRestoring()
        {
            return m_bRestoring;
        }
        private void RestoreComplete(object sender, ServerMessageEventArgs e)
        {
            CRenvaZaLog.WriteLogFile(e.Error.Message);
            // Clearing the flag here is what lets the wait loops in OnRestore finish.
            m_bRestoring = false;
        }
        private void RestoreInformation(object sender, ServerMessageEventArgs e)
        {
            CRenvaZaLog.WriteLogFile(e.Error.Message);
        }
        private void RestorePercentComplete(object sender, PercentCompleteEventArgs e)
        {
            CRenvaZaLog.WriteLogFile(string.Format("RestorePercentComplete {0}", e.Percent));
        }
        ////return 0:ok 1:error 2:DB is not exist 3:restore fail
        public int OnRestore(Server svr, string strDbName, string sourceFileName)
        {
            int iRet = 1;
            try
            {
                const int percentCompleteNotification = 10;
                // Checked first so that a missing database yields 2 rather than the generic 3;
                // iRet is set before the throw so the catch block keeps it.
                if (!svr.Databases.Contains(strDbName))
                {
                    iRet = 2;
                    throw new Exception("database is not exist");
                }
                Database dbRestore = svr.Databases[strDbName];
                m_Restore = new Restore();
                //complete notify
                m_Restore.PercentComplete += new PercentCompleteEventHandler(RestorePercentComplete);
                m_Restore.Information += new ServerMessageEventHandler(RestoreInformation);
                m_Restore.Complete += new ServerMessageEventHandler(RestoreComplete);

                const DeviceType deviceType = DeviceType.File;
                BackupDeviceItem bdi = new BackupDeviceItem(sourceFileName, deviceType);
                m_Restore.Devices.Add(bdi);
                const int fileNumber = 1; //the number that has one only
                m_Restore.FileNumber = fileNumber;
                CRenvaZaLog.WriteLogFile("restore database name:" + strDbName);
                m_Restore.Database = strDbName;
                // With a value of 10, PercentComplete is asked to fire in steps of ten percent
                // (10, 20 … 100), and RestorePercentComplete logs each step.
                m_Restore.PercentCompleteNotification = percentCompleteNotification;
                const int iTimeout = 200;
                m_Restore.ReplaceDatabase = true;       // overwrite the same name db when restore
                CRenvaZaLog.WriteLogFile("<<<smo restore start>>>");
                m_bRestoring = true;
                m_Restore.SqlRestore(svr);
                // For "master" the wait below is capped; for any other name the first loop keeps
                // sleeping, with no limit, until Complete clears the flag.
                bool bIsMasterDB = (strDbName == "master");

                //wait for the end of restore
                while (m_bRestoring && !bIsMasterDB)
                {
                    System.Threading.Thread.Sleep(1000);
                }

                int iLoop = 0;
                // Runs at most iTimeout (200) one-second sleeps, about 200 seconds. If the flag is
                // still set when this ends, iRet still becomes 0.
                while (m_bRestoring && bIsMasterDB && (iLoop < iTimeout))
                {
                    iLoop++;
                    System.Threading.Thread.Sleep(1000);
                }
                CRenvaZaLog.WriteLogFile("<<<smo restore end>>>");
                iRet = 0;
            }
            catch (Exception)
            {
                // A missing database keeps its 2; any other failure is 3. No restore runs any more.
                m_bRestoring = false;
                if (iRet != 2)
                    iRet = 3;
            }

            CRenvaZaLog.WriteLogFile(string.Format("OnRestore ret={0}", iRet));
            return iRet;
        }

    }
}
