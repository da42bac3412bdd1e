/*
 * Wraps one SMO connection to a SQL Server instance and runs administrative work on its databases:
 * existence checks, renaming, listing, option changes, restore, attach, script execution, detach,
 * drop, ending sessions and full backup. A caller first logs in with LoginWithWindowsUser or
 * LoginWithDBUser, which store the connected Server in m_server; every later method that touches
 * the server reads that field, and all of them except DetachDataBase check it before use. Attach
 * and script execution work in two steps: paths or script texts are first collected into instance
 * lists by AddAttachFilePath or AddSqlScript, then AttachDataBase or ExecSqlScript hands the whole
 * list to SMO. Name listing is also two-step: EnumDataBasesName fills a cache that GetDbName reads
 * by index. Outcomes come back as small integer codes, null or sentinel strings rather than
 * exceptions, with failure details written through CRenvaZaLog.
 */
using System;
using System.Collections.Specialized;
using System.Collections.Generic;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;

using System.Data.SqlClient;

namespace GalmeTo
{
    /// <summary>
    /// Holds at most one live server connection at a time; logging in again or calling Disconnect
    /// drops the previous one, so callers must not share an instance across different target
    /// instances.
    /// </summary>
    public class CRenvaZaInstance
    {
        /// <summary>
        /// File paths gathered by AddAttachFilePath; they stay in the list after AttachDataBase
        /// runs, so the next attach reuses them unless the caller passes bClear on the first add.
        /// </summary>
        List<string>	m_lStrAttachFilePath	= new List<string>();
        /// <summary>
        /// Database names cached by EnumDataBasesName and read back by position through GetDbName;
        /// it holds whatever the last successful enumeration found.
        /// </summary>
        List<string>	m_lStrDbSName	        = new List<string>();

        /// <summary>
        /// Instance name of the current connection; null whenever m_server is null.
        /// </summary>
        string m_instance;
        /// <summary>
        /// Connected SMO server, or null when not logged in or after a failed login or Disconnect.
        /// </summary>
        Server m_server;
        /// <summary>
        /// Script texts gathered by AddSqlScript and run together by ExecSqlScript; like the attach
        /// list, it is only emptied by a clearing add.
        /// </summary>
        List<string> m_lStrSqlScript       = new List<string>();
        /// <summary>
        /// True while BackupDB waits for a backup to finish; BackupComplete sets it back to false,
        /// which ends that wait.
        /// </summary>
        protected bool m_bBackuping;

  

        /// <summary>
        /// Returns true only when ex is an SMO ConnectionFailureException wrapping a SqlException
        /// and one of that SqlException's errors has number 18461; any other exception type, or a
        /// missing inner exception, gives false.
        /// </summary>
        public bool IsSingleModeError(Exception ex)
        {
            bool bSinMode = false;
            ConnectionFailureException connEx = ex as ConnectionFailureException;
            if (connEx != null)
            {
                if (connEx.InnerException != null)
                {
                    // The inner exception is read through ex, which here is the same object as
                    // connEx.
                    SqlException sqlEx = ex.InnerException as SqlException;
                    if (sqlEx != null)
                    {
                        foreach (SqlError er in sqlEx.Errors)
                        {
                            // The loop stops at the first match, so one matching error among
                            // several is enough.
                            if (er.Number == 18461)//needs Multiple User OR Single User
                            {
                                bSinMode = true;
                                break;
                            }
                        }
                    }
                }
            }
            return bSinMode;
        }

        //return: -1 failed, 0 success, 1 AutoExitedSingleUserMode
        public int LoginWithWindowsUser(String instance)
        {
            // Any connection already open is closed first, so a failed login leaves the object
            // with no connection at all rather than the old one.
            try
            {
                if ((m_server != null) && m_server.ConnectionContext.IsOpen)
                {
                    m_server.ConnectionContext.Disconnect();
                }
                m_server = null; m_instance=null;

                if (m_server == null)
                {
                    m_instance = instance;
                    //
                    //1.Creat the serer class
                    ServerConnection sqlconn = new ServerConnection(m_instance);
                    sqlconn.LoginSecure = true;
                    //2.Connect
                    m_server = new Server(sqlconn);
                    // Connect raises on a bad instance name or refused login, which sends control
                    // to the catch and its -1 or 1 code.
                    m_server.ConnectionContext.Connect();
                    // With NoAutoDisconnect the connection stays open between calls, which the
                    // IsOpen checks in the query methods depend on.
                    m_server.ConnectionContext.AutoDisconnectMode = AutoDisconnectMode.NoAutoDisconnect;
                }
            }
            catch (Exception ex)
            {
                // Disconnect already clears both fields on success; clearing them again here also
                // covers the case where Disconnect itself fails and returns false.
                this.Disconnect(); m_server = null; m_instance = null;
                CRenvaZaLog.WriteLogFile("LoginWithWindows: " + ex.Message + " >>> " + ex.ToString());
                // A failure whose inner SqlException carries error 18461 returns 1 instead of -1,
                // letting the caller tell that case apart from other login failures.
                return IsSingleModeError(ex) ? 1 : -1;
            }
            return 0;
        }

        //return: -1 failed, 0 success, 1 AutoExitedSingleUserMode
        public int LoginWithDBUser(String instance, String strUser, String Password)
        {
            try
            {
                // Same sequence as LoginWithWindowsUser except that SQL authentication with the
                // given user name and password is used.
                if ((m_server != null) && m_server.ConnectionContext.IsOpen)
                {
                    m_server.ConnectionContext.Disconnect();
                }
                m_server = null; m_instance = null;

                if (m_server == null)
                {
                    m_instance = instance;
                    //
                    //1.Creat the serer class
                    ServerConnection sqlconn = new ServerConnection(m_instance);
                    // LoginSecure false makes the connection use the Login and Password set on the
                    // next two lines instead of the Windows identity.
                    sqlconn.LoginSecure = false;//by user/password login
                    sqlconn.Login = strUser;
                    sqlconn.Password = Password;
                    //2.Connect
                    m_server = new Server(sqlconn);
                    m_server.ConnectionContext.Connect();
                    m_server.ConnectionContext.AutoDisconnectMode = AutoDisconnectMode.NoAutoDisconnect;
                }
            }
            catch (Exception ex)
            {
                this.Disconnect();
                m_instance = null; m_server = null;
                CRenvaZaLog.WriteLogFile("LoginWithDBUser: " + ex.Message + " >>> " + ex.ToString());
                // Error codes match LoginWithWindowsUser: 1 for the 18461 case, -1 for every other
                // failure.
                return IsSingleModeError(ex) ? 1 : -1;
            }
            return 0;
        }

        /// <summary>
        /// Returns true and clears both fields when there was nothing to close or the close
        /// succeeded; if the SMO disconnect throws, it logs, returns false and leaves m_server and
        /// m_instance as they were.
        /// </summary>
        public bool Disconnect()
        {
            try
            {
                if (m_server != null)
                {
                    m_server.ConnectionContext.Disconnect();
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("Disconnect: " + ex.Message);
                return false;
            }

            m_instance = null;
            m_server = null;
            return true;
        }

        //return: -1 failed, 0 NO , 1 exist
        public int InsHaveDBforName(String dbName)
        {
            // -1 also results when there is no open connection, because the branch that assigns 0
            // or 1 is then skipped.
            int iRet = -1;
            try
            {
                if ((m_server != null) && m_server.ConnectionContext.IsOpen)
                {
                    // The collection is refreshed first so a database created or dropped since the
                    // last read is seen.
                    m_server.Databases.Refresh();
                    iRet = m_server.Databases.Contains(dbName) ? 1 : 0;
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("InsHaveDBforName: " + ex.Message);
                iRet = -1;
                return iRet;
            }
            return iRet;
        }

        //return: -1 failed, 0 NO , 1 exist
        public int HaveDBFsDirNameInIns(String DBFsDirName)
        {
            // Scans every database for one whose FilestreamDirectoryName equals the argument;
            // returns 1 on the first match, 0 if none, -1 without a connection or on an exception.
            int iRet = -1;
            try
            {
                if ((m_server != null) && m_server.ConnectionContext.IsOpen)
                {
                    m_server.Databases.Refresh();
                    Boolean bHave = false;
                    for (int i = 0, iCount = m_server.Databases.Count; i < iCount; i++)
                    {
                        // Comparison is ordinal and case-sensitive; a null argument matches a
                        // database whose FilestreamDirectoryName is null.
                        if (DBFsDirName == m_server.Databases[i].FilestreamDirectoryName)
                        {
                            bHave = true;
                            break;
                        }
                    }
                    iRet = bHave ? 1 : 0;
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("InsHaveDBforName: " + ex.Message);
                iRet = -1;
            }
            return iRet;
        }

        public string GetInsDefaultWorkPath()
        {
            // "ERROR" is the sentinel callers get both when not connected and when the lookup
            // throws.
            String strPath = "ERROR";
            try
            {
                if ((m_server != null) && m_server.ConnectionContext.IsOpen)
                {
                    m_server.Databases.Refresh();
                    // Returns the full path of the first file in master's first filegroup, file
                    // name included, not just its folder.
                    strPath = m_server.Databases["master"].FileGroups[0].Files[0].FileName;//master.mdf
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("GetInsDefaultWorkPath: " + ex.Message);
                return strPath;
            }
            return strPath;
        }

        // -1: error, 0: success; 1: no found old database; 2: new name databse exist; 3:None Process.
        public int ChangeDBName(String OldDbName, String NewDbName)
        {
            // Return codes are checked in order: old name missing gives 1 before the new name is
            // checked, so when both conditions hold the caller sees 1, not 2.
            int iRet = -1;
            try
            {
                if ((m_server != null) && m_server.ConnectionContext.IsOpen)
                {
                    m_server.Databases.Refresh();
                    if (!m_server.Databases.Contains(OldDbName))
                    {
                        iRet = 1;
                    }
                    else if (m_server.Databases.Contains(NewDbName))
                    {
                        iRet = 2;
                    }
                    else
                    {
                        // After the rename the collection is refreshed and both names are checked
                        // again, so success means the old name is gone and the new one is present;
                        // anything else gives 3.
                        m_server.Databases[OldDbName].Rename(NewDbName);
                        m_server.Databases.Refresh();
                        if (!m_server.Databases.Contains(OldDbName) && m_server.Databases.Contains(NewDbName))
                        {
                            iRet = 0;
                        }
                        else
                        {
                            iRet = 3;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("ChangeDBName: " + ex.Message);
                iRet = -1;
                return iRet;
            }
            // Reached for 0, 1, 2, 3 and for -1 when not connected; an exception returns earlier,
            // so that path is not logged with END.
            CRenvaZaLog.WriteLogFile(string.Format("ChangeDBName END {0}", iRet));
            return iRet;
        }


        // enum every databases name
        public CRenvaZaDatabase EnumDataBases(bool bIncTempDB)
        {
            // Stays null when there is no server or an exception occurs; a connected server with
            // no matching databases gives an empty, non-null container instead.
            CRenvaZaDatabase dbs = null;
            try
            {
                if ((m_server != null) && (m_server.Databases != null))
                {
                    m_server.Databases.Refresh();

                    CRenvaZaDatabase newDbs = new CRenvaZaDatabase();
                    for (int i = 0; i < m_server.Databases.Count; i++)
                    {
                        // tempdb is left out unless the caller asks for it; the name match is
                        // exact and case-sensitive.
                        if (!bIncTempDB && ("tempdb" == m_server.Databases[i].Name))            
                            continue;

                        // Status is a flag set, so the Offline bit is masked out and compared; a
                        // database is added only when that bit is clear, e.g. Normal passes,
                        // Offline or Offline combined with another flag is skipped.
                        if (Microsoft.SqlServer.Management.Smo.DatabaseStatus.Offline != (Microsoft.SqlServer.Management.Smo.DatabaseStatus.Offline & m_server.Databases[i].Status))
                        {
                            newDbs.AddDBtoList(m_server.Databases[i]);
                        }
                    }
                    // The container is assigned only after the whole loop, so a throw mid-loop
                    // returns null rather than a partial list.
                    dbs = newDbs;
                }
                else
                {
                    CRenvaZaLog.WriteLogFile("<<<* the property Databases is null *>>>");
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("EnumDataBases: " + ex.Message);
                return dbs;
            }
            // Logged only for the null result, not for an empty container.
            if (dbs == null)
            {
                CRenvaZaLog.WriteLogFile("Enum 0 Data");
            }
            return dbs;
        }

        // enum every databases name
        public int EnumDataBasesName()
        {
            // Unlike EnumDataBases, this lists every database, including tempdb and offline ones,
            // and returns the count, or -1 when not connected or on failure.
            int iRet = -1;
            try
            {
                if ((m_server != null) && (m_server.Databases != null))
                {
                    m_server.Databases.Refresh();

                    // The cache is cleared before filling, so if an exception stops the loop
                    // midway it holds only the names read so far while the method returns -1.
                    m_lStrDbSName.Clear();
                    for (int i = 0; i < m_server.Databases.Count; i++)
                    {
                        m_lStrDbSName.Add(m_server.Databases[i].Name);
                    }
                    iRet = m_lStrDbSName.Count;
                }
                else
                {
                    CRenvaZaLog.WriteLogFile("<<<* the property Databases is null *>>>");
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("EnumDataBases: " + ex.Message);
            }

            return iRet;
        }
        /// <summary>
        /// Reads from the cache built by EnumDataBasesName; an index below 0 or at or past the
        /// cached count returns null instead of throwing.
        /// </summary>
        public String GetDbName(int index)
        {
            String strName = null;
            if ((index >= 0) && (index < m_lStrDbSName.Count))
            {
                strName = m_lStrDbSName[index];
            }
            return strName;
        }


        // enum one database
        public CRenvaZaDatabase EnumOneDataBase(String DbName)
        {
            // Returns a container holding just the named database, or null when it does not exist,
            // the server is missing or an exception occurs; no offline filter is applied here.
            CRenvaZaDatabase dbs = null;
            try
            {
                if ((m_server != null) && (m_server.Databases != null))
                {
                    m_server.Databases.Refresh();

                    if (m_server.Databases.Contains(DbName))
                    {
                        CRenvaZaDatabase newDbs = new CRenvaZaDatabase();
                        newDbs.AddDBtoList(m_server.Databases[DbName]);
                        dbs = newDbs;
                    }
                    else
                    {
                        CRenvaZaLog.WriteLogFile("No find DB: " + DbName);
                    }
                }
                else
                {
                    CRenvaZaLog.WriteLogFile("<<<* the property Databases is null *>>>");
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("EnumOneDataBase: " + ex.Message);
                return dbs;
            }
            if (dbs == null)
            {
                CRenvaZaLog.WriteLogFile("Enum 0 Data");
            }
            return dbs;
        }

        /// <summary>
        /// Sets each boolean option to the opposite of its bit in u64DBOptions: true when the bit
        /// is clear, false when it is set. Page verify, read-only, recovery model and user access
        /// are not touched here. A null name, a zero mask, no connection or an unknown database
        /// returns without change.
        /// </summary>
        public void SetDBAgainstAttribute(String strDbName, ulong u64DBOptions)
        {
            if (strDbName == null)
                return;
            // Because of this early return a zero mask does nothing, although under the inverted
            // mapping it would otherwise have turned every listed option on.
            if (0 == u64DBOptions)
                return;

            if (m_server != null)
            {
                if (m_server.Databases == null)
                    return;
                m_server.Databases.Refresh();
                if (!m_server.Databases.Contains(strDbName))
                    return;
                // The database object is refreshed so the options edited below start from the
                // current server values.
                m_server.Databases[strDbName].Refresh();

                m_server.Databases[strDbName].DatabaseOptions.AnsiNullDefault = ((u64DBOptions & (ulong)dbOptEnums.eAnsiNullDefaultOn) != (ulong)dbOptEnums.eAnsiNullDefaultOn);
                m_server.Databases[strDbName].DatabaseOptions.AnsiNullsEnabled = ((u64DBOptions & (ulong)dbOptEnums.eAnsiNullEnabled) != (ulong)dbOptEnums.eAnsiNullEnabled);
                m_server.Databases[strDbName].DatabaseOptions.AnsiPaddingEnabled = ((u64DBOptions & (ulong)dbOptEnums.eAnsiPadEnabled) != (ulong)dbOptEnums.eAnsiPadEnabled);
                m_server.Databases[strDbName].DatabaseOptions.AnsiWarningsEnabled = ((u64DBOptions & (ulong)dbOptEnums.eAnsiWarnEnabled) != (ulong)dbOptEnums.eAnsiWarnEnabled);
                m_server.Databases[strDbName].DatabaseOptions.ArithmeticAbortEnabled = ((u64DBOptions & (ulong)dbOptEnums.eArithAbortEnabled) != (ulong)dbOptEnums.eArithAbortEnabled);
                m_server.Databases[strDbName].DatabaseOptions.AutoClose = ((u64DBOptions & (ulong)dbOptEnums.eAutoCloseOn) != (ulong)dbOptEnums.eAutoCloseOn);
                m_server.Databases[strDbName].DatabaseOptions.AutoCreateStatistics = ((u64DBOptions & (ulong)dbOptEnums.eAutoCreateStatsOn) != (ulong)dbOptEnums.eAutoCreateStatsOn);
                m_server.Databases[strDbName].DatabaseOptions.AutoShrink = ((u64DBOptions & (ulong)dbOptEnums.eAutoShrinkOn) != (ulong)dbOptEnums.eAutoShrinkOn);
                m_server.Databases[strDbName].DatabaseOptions.AutoUpdateStatistics = ((u64DBOptions & (ulong)dbOptEnums.eAutoUpdateStatsOn) != (ulong)dbOptEnums.eAutoUpdateStatsOn);
                m_server.Databases[strDbName].DatabaseOptions.AutoUpdateStatisticsAsync = ((u64DBOptions & (ulong)dbOptEnums.eAutoUpdateAsyncOn) != (ulong)dbOptEnums.eAutoUpdateAsyncOn);
                m_server.Databases[strDbName].DatabaseOptions.BrokerEnabled = ((u64DBOptions & (ulong)dbOptEnums.eBrokerEnabled) != (ulong)dbOptEnums.eBrokerEnabled);
                m_server.Databases[strDbName].DatabaseOptions.CloseCursorsOnCommitEnabled = ((u64DBOptions & (ulong)dbOptEnums.eCloseCsrCommitOn) != (ulong)dbOptEnums.eCloseCsrCommitOn);
                m_server.Databases[strDbName].DatabaseOptions.ConcatenateNullYieldsNull = ((u64DBOptions & (ulong)dbOptEnums.eConcatNullOn) != (ulong)dbOptEnums.eConcatNullOn);
                m_server.Databases[strDbName].DatabaseOptions.DatabaseOwnershipChaining = ((u64DBOptions & (ulong)dbOptEnums.eDbOwnChainOn) != (ulong)dbOptEnums.eDbOwnChainOn);
                m_server.Databases[strDbName].DatabaseOptions.DateCorrelationOptimization = ((u64DBOptions & (ulong)dbOptEnums.eDateCorrelOptOn) != (ulong)dbOptEnums.eDateCorrelOptOn);
                m_server.Databases[strDbName].DatabaseOptions.IsParameterizationForced = ((u64DBOptions & (ulong)dbOptEnums.eParamForced) != (ulong)dbOptEnums.eParamForced);
                m_server.Databases[strDbName].DatabaseOptions.NumericRoundAbortEnabled = ((u64DBOptions & (ulong)dbOptEnums.eNumRoundAbortOn) != (ulong)dbOptEnums.eNumRoundAbortOn);
                m_server.Databases[strDbName].DatabaseOptions.QuotedIdentifiersEnabled = ((u64DBOptions & (ulong)dbOptEnums.eQuotedIdentifierOn) != (ulong)dbOptEnums.eQuotedIdentifierOn);
                m_server.Databases[strDbName].DatabaseOptions.RecursiveTriggersEnabled = ((u64DBOptions & (ulong)dbOptEnums.eRecursiveTrigOn) != (ulong)dbOptEnums.eRecursiveTrigOn);
                // Alter sends all option changes to the server at once; until it runs, the
                // assignments above only change the in-memory SMO object.
                m_server.Databases[strDbName].DatabaseOptions.Alter();
                // Both refreshes make later reads on this Server see the altered options.
                m_server.Databases[strDbName].Refresh();
                m_server.Databases.Refresh();
            }
        }

        /// <summary>
        /// Sets each boolean option to true exactly when its bit is set in u64DBOptions, chooses
        /// page verify, recovery model and user access from masked bit groups, and can first give
        /// the database a new broker. The same early returns as SetDBAgainstAttribute apply, and
        /// exceptions are not caught here but reach the caller.
        /// </summary>
        public void ChangeDBAttribute(String strDbName, ulong u64DBOptions,Boolean bNew_Broker)
        {
            if (strDbName == null)
                return;
            if (0 == u64DBOptions)
                return;

            if (m_server != null)
            {
                if (m_server.Databases == null)
                    return;
                m_server.Databases.Refresh();
                if (!m_server.Databases.Contains(strDbName))
                    return;
                m_server.Databases[strDbName].Refresh();
                if (bNew_Broker)
                {
                    // The name goes inside square brackets with each ] doubled, so a database
                    // named a]b is written as [a]]b]. WITH ROLLBACK IMMEDIATE rolls back other
                    // sessions' open transactions so the change is not blocked by them.
                    m_server.Databases[strDbName].ExecuteNonQuery("ALTER DATABASE [" + strDbName.Replace("]", "]]") + "] SET  NEW_BROKER WITH ROLLBACK IMMEDIATE");
                    m_server.Databases[strDbName].Alter();
                    // Refreshed after the broker change so the option edits that follow start from
                    // the server's current state.
                    m_server.Databases[strDbName].Refresh();
                }

                m_server.Databases[strDbName].DatabaseOptions.AnsiNullDefault = ((u64DBOptions & (ulong)dbOptEnums.eAnsiNullDefaultOn) == (ulong)dbOptEnums.eAnsiNullDefaultOn);
                m_server.Databases[strDbName].DatabaseOptions.AnsiNullsEnabled = ((u64DBOptions & (ulong)dbOptEnums.eAnsiNullEnabled) == (ulong)dbOptEnums.eAnsiNullEnabled);
                m_server.Databases[strDbName].DatabaseOptions.AnsiPaddingEnabled = ((u64DBOptions & (ulong)dbOptEnums.eAnsiPadEnabled) == (ulong)dbOptEnums.eAnsiPadEnabled);
                m_server.Databases[strDbName].DatabaseOptions.AnsiWarningsEnabled = ((u64DBOptions & (ulong)dbOptEnums.eAnsiWarnEnabled) == (ulong)dbOptEnums.eAnsiWarnEnabled);
                m_server.Databases[strDbName].DatabaseOptions.ArithmeticAbortEnabled = ((u64DBOptions & (ulong)dbOptEnums.eArithAbortEnabled) == (ulong)dbOptEnums.eArithAbortEnabled);
                m_server.Databases[strDbName].DatabaseOptions.AutoClose = ((u64DBOptions & (ulong)dbOptEnums.eAutoCloseOn) == (ulong)dbOptEnums.eAutoCloseOn);
                m_server.Databases[strDbName].DatabaseOptions.AutoCreateStatistics = ((u64DBOptions & (ulong)dbOptEnums.eAutoCreateStatsOn) == (ulong)dbOptEnums.eAutoCreateStatsOn);
                m_server.Databases[strDbName].DatabaseOptions.AutoShrink = ((u64DBOptions & (ulong)dbOptEnums.eAutoShrinkOn) == (ulong)dbOptEnums.eAutoShrinkOn);
                m_server.Databases[strDbName].DatabaseOptions.AutoUpdateStatistics = ((u64DBOptions & (ulong)dbOptEnums.eAutoUpdateStatsOn) == (ulong)dbOptEnums.eAutoUpdateStatsOn);
                m_server.Databases[strDbName].DatabaseOptions.AutoUpdateStatisticsAsync = ((u64DBOptions & (ulong)dbOptEnums.eAutoUpdateAsyncOn) == (ulong)dbOptEnums.eAutoUpdateAsyncOn);
                m_server.Databases[strDbName].DatabaseOptions.BrokerEnabled = ((u64DBOptions & (ulong)dbOptEnums.eBrokerEnabled) == (ulong)dbOptEnums.eBrokerEnabled);
                m_server.Databases[strDbName].DatabaseOptions.CloseCursorsOnCommitEnabled = ((u64DBOptions & (ulong)dbOptEnums.eCloseCsrCommitOn) == (ulong)dbOptEnums.eCloseCsrCommitOn);
                m_server.Databases[strDbName].DatabaseOptions.ConcatenateNullYieldsNull = ((u64DBOptions & (ulong)dbOptEnums.eConcatNullOn) == (ulong)dbOptEnums.eConcatNullOn);
                m_server.Databases[strDbName].DatabaseOptions.DatabaseOwnershipChaining = ((u64DBOptions & (ulong)dbOptEnums.eDbOwnChainOn) == (ulong)dbOptEnums.eDbOwnChainOn);
                m_server.Databases[strDbName].DatabaseOptions.DateCorrelationOptimization = ((u64DBOptions & (ulong)dbOptEnums.eDateCorrelOptOn) == (ulong)dbOptEnums.eDateCorrelOptOn);
                m_server.Databases[strDbName].DatabaseOptions.IsParameterizationForced = ((u64DBOptions & (ulong)dbOptEnums.eParamForced) == (ulong)dbOptEnums.eParamForced);
                m_server.Databases[strDbName].DatabaseOptions.NumericRoundAbortEnabled = ((u64DBOptions & (ulong)dbOptEnums.eNumRoundAbortOn) == (ulong)dbOptEnums.eNumRoundAbortOn);

                // The masked value is compared with three dbOptEnums members in turn; if it
                // matches none of them, PageVerify keeps its current value.
                if ((u64DBOptions & 786432ul) == (ulong)dbOptEnums.ePageVerifyChecksum)
                {
                    m_server.Databases[strDbName].DatabaseOptions.PageVerify = PageVerify.Checksum;
                }
                else if ((u64DBOptions & 786432ul) == (ulong)dbOptEnums.ePageVerifyNone)
                {
                    m_server.Databases[strDbName].DatabaseOptions.PageVerify = PageVerify.None;
                }
                else if ((u64DBOptions & 786432ul) == (ulong)dbOptEnums.ePageVerifyTornpage)
                {
                    m_server.Databases[strDbName].DatabaseOptions.PageVerify = PageVerify.TornPageDetection;
                }

                m_server.Databases[strDbName].DatabaseOptions.QuotedIdentifiersEnabled = ((u64DBOptions & (ulong)dbOptEnums.eQuotedIdentifierOn) == (ulong)dbOptEnums.eQuotedIdentifierOn);
                // ReadOnly is set here but not in SetDBAgainstAttribute.
                m_server.Databases[strDbName].DatabaseOptions.ReadOnly = ((u64DBOptions & (ulong)dbOptEnums.eReadOnlyOn) == (ulong)dbOptEnums.eReadOnlyOn);
                m_server.Databases[strDbName].DatabaseOptions.RecursiveTriggersEnabled = ((u64DBOptions & (ulong)dbOptEnums.eRecursiveTrigOn) == (ulong)dbOptEnums.eRecursiveTrigOn);

                // Same pattern for the recovery model: the masked value must equal one of three
                // members exactly, otherwise RecoveryModel is left unchanged.
                if ((u64DBOptions & 25165824ul) == (ulong)dbOptEnums.eRecoveryModeFull)
                {
                    m_server.Databases[strDbName].DatabaseOptions.RecoveryModel = RecoveryModel.Full;
                }
                else if ((u64DBOptions & 25165824ul) == (ulong)dbOptEnums.eRecoveryModeBulkLogged)
                {
                    m_server.Databases[strDbName].DatabaseOptions.RecoveryModel = RecoveryModel.BulkLogged;
                }
                else if ((u64DBOptions & 25165824ul) == (ulong)dbOptEnums.eRecoveryModeSimple)
                {
                    m_server.Databases[strDbName].DatabaseOptions.RecoveryModel = RecoveryModel.Simple;
                }

                // The user access group uses members named ePageVerify...User; as above, a value
                // matching none of the three leaves UserAccess unchanged.
                if ((u64DBOptions & 100663296ul) == (ulong)dbOptEnums.ePageVerifyMultiUser)
                {
                    m_server.Databases[strDbName].DatabaseOptions.UserAccess = DatabaseUserAccess.Multiple;
                }
                else if ((u64DBOptions & 100663296ul) == (ulong)dbOptEnums.ePageVerifyRestrictUser)
                {
                    m_server.Databases[strDbName].DatabaseOptions.UserAccess = DatabaseUserAccess.Restricted;
                }
                else if ((u64DBOptions & 100663296ul) == (ulong)dbOptEnums.ePageVerifySingleUser)
                {
                    m_server.Databases[strDbName].DatabaseOptions.UserAccess = DatabaseUserAccess.Single;
                }
                // All option changes, including the three chosen groups, reach the server in this
                // single Alter.
                m_server.Databases[strDbName].DatabaseOptions.Alter();
                m_server.Databases[strDbName].Refresh();
                m_server.Databases.Refresh();
            }
        }





        //return 0=success,1=other error,2=have file but no in server
        public int RestoreDataBase(String strDbName, String strBkFile)
        {
            // The result is whatever CEUSQLRestore.OnRestore returns, except that a missing
            // connection or any exception gives 1.
            int iRet = 0;
            try
            {
                CRenvaZaLog.WriteLogFile(string.Format("RestoreDataBase  {0} from {1}", strDbName, strBkFile));
                if (m_server == null)
                {
                    // Thrown rather than returned so the missing connection is logged and mapped
                    // to 1 by the same catch.
                    throw new Exception("no init server");
                }
                CEUSQLRestore cEURestore = new CEUSQLRestore();
                iRet = cEURestore.OnRestore(m_server, strDbName, strBkFile);
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("AttachDataBase: " + ex.Message);
                iRet = 1;
            }
            return iRet;
        }





        // add attach file
        public int AddAttachFilePath(String strFilePath, bool bClear)
        {
            // Returns the list length after adding, e.g. 1 after a clearing add and 2 after the
            // next non-clearing add; -1 only if the add throws.
            int iRet = -1;
            try
            {
                if (bClear == true)
                {
                    // Passing bClear on the first path of a new attach set discards paths left
                    // from an earlier attach.
                    m_lStrAttachFilePath.Clear();
                }

                m_lStrAttachFilePath.Add(strFilePath);
                iRet = m_lStrAttachFilePath.Count;
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("AddAttachFilePath: " + ex.Message);
                iRet = -1;
            }
            return iRet;
        }

        //return 0=success,1=Attach error
        public int AttachDataBase(String strDbName)
        {
            // Needs at least two collected paths; with fewer, or with no connection, it logs and
            // returns 1 without calling the server.
            int iRet = 0;
            try
            {
                if (m_server == null)
                {
                    throw new Exception("no init server");
                }
                if (m_lStrAttachFilePath.Count < 2)
                {
                    throw new Exception("Attach Files number < 2");
                }
                // The paths are copied into a StringCollection because that is the type SMO's
                // AttachDatabase accepts; their order is kept.
                StringCollection scFilePath = new StringCollection();
                for (int i = 0, iCount = m_lStrAttachFilePath.Count; i < iCount; i++)
                {
                    scFilePath.Add(m_lStrAttachFilePath[i]);
                }
                // The attach runs under strDbName with all collected files; any failure it raises
                // becomes return code 1.
                m_server.AttachDatabase(strDbName, scFilePath);
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("AttachDataBase: " + ex.Message);
                iRet = 1;
            }
            return iRet;
        }


        // AddSqlScriptS
        public int AddSqlScript(String StrSqlScript, bool bClear)
        {
            // Works like AddAttachFilePath: optional clear, then append, returning the new count
            // or -1 if the add throws.
            int iRet = -1;
            try
            {
                if (bClear == true)
                {
                    m_lStrSqlScript.Clear();
                }

                m_lStrSqlScript.Add(StrSqlScript);
                iRet = m_lStrSqlScript.Count;
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("AddSqlScript: " + ex.Message);
                iRet = -1;
            }
            return iRet;
        }

        //success return 0 ,error return 1
        public int ExecSqlScript(String strDbName, bool bUserMaster)
        {
            // Runs every collected script as one batch list against one database; returns 0 on
            // success and 1 when not connected or on any exception.
            int iRet = 0;
            try
            {
                if (m_server == null)
                {
                    throw new Exception("no init server");
                }
                // An empty script list produces an empty collection, which is still handed to
                // ExecuteNonQuery.
                StringCollection sqlScriptCl = new StringCollection();
                for (int i = 0, iCount = m_lStrSqlScript.Count; i < iCount; i++)
                {
                    sqlScriptCl.Add(m_lStrSqlScript[i]);
                }
                // When bUserMaster is true the scripts run in master and strDbName is ignored.
                if (bUserMaster)
                {
                    m_server.Databases["master"].ExecuteNonQuery(sqlScriptCl);
                }
                else
                {
                    m_server.Databases[strDbName].ExecuteNonQuery(sqlScriptCl);
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("ExecSqlScript: " + ex.Message);
                iRet = 1;
            }
            return iRet;
        }

        // detach database , 0=success, 1=have error
        public int DetachDataBase(String strDbName)
        {
            // There is no connection check here; with m_server null the call throws a
            // NullReferenceException, which the catch turns into 1.
            int iRet = 0;
            try
            {
                // The second argument true is SMO's flag to update statistics before the detach.
                m_server.DetachDatabase(strDbName, true);
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("DetachDataBase: " + ex.Message);
                iRet = 1;
            }
            return iRet;
        }

        //return : 1 no found database or error;success return 0
        public int DeleteDdByOffLine(String strDbName)
        {
            // Starts at 1, so no connection and an unknown database both return 1 without an error
            // being logged.
            int iRet = 1;
            try
            {
                if ((m_server != null) && (m_server.Databases != null))
                {
                    m_server.Databases.Refresh();
                    if (m_server.Databases.Contains(strDbName))
                    {
                        // The database is taken offline first and then dropped, in that order; if
                        // either step throws, the catch returns 1, and a failed drop can leave the
                        // database offline.
                        m_server.Databases[strDbName].SetOffline();
                        m_server.Databases[strDbName].Drop();
                        iRet = 0;
                    }
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("DeleteDdByOffLine: " + ex.Message);
                iRet = 1;
            }
            return iRet;
        }

        /// <summary>
        /// Does nothing when not logged in; otherwise SMO ends every process connected to the named
        /// database. Exceptions are not caught here.
        /// </summary>
        public void KillAllProcesses(String strDbName)
        {
            CRenvaZaLog.WriteLogFile(string.Format("KillAllProcesses {0}", strDbName)); 
            if (m_server == null)
                return;
            CRenvaZaLog.WriteLogFile(string.Format("KillAllProcesses"));
            m_server.KillAllProcesses(strDbName);
        }


        /// <summary>
        /// Handler for informational server messages raised during a backup; only logs them.
        /// </summary>
        private void BackupInformation(Object sender, ServerMessageEventArgs e)
        {
            CRenvaZaLog.WriteLogFile("BackupInformation: " + e.Error.Message);
        }
        /// <summary>
        /// Logs each progress step; BackupDB sets the notification interval to 1, so this can fire
        /// once per percent.
        /// </summary>
        private void BackupPercentComplete(Object sender, PercentCompleteEventArgs e)
        {
            CRenvaZaLog.WriteLogFile("BackupPercentComplete: " + e.Percent.ToString());
        }

        /// <summary>
        /// Clearing m_bBackuping here is what lets the wait loop in BackupDB finish.
        /// </summary>
        private void BackupComplete(Object sender, ServerMessageEventArgs e)
        {
            CRenvaZaLog.WriteLogFile("BackupComplete: " + e.Error.Message);
            m_bBackuping = false;
        }

        /// <summary>
        /// Builds a full database backup of strDbName with log truncation and the chosen
        /// compression, wiring the three handlers above. The flag is reset here and only set true
        /// by BackupDB just before the backup starts.
        /// </summary>
        private Backup InitBackup(String strDbName, Boolean bCompression)
        {
            m_bBackuping = false;
            Backup bk = new Backup();
            bk.Complete += new ServerMessageEventHandler(BackupComplete);
            bk.PercentComplete += new PercentCompleteEventHandler(BackupPercentComplete);
            bk.Information += new ServerMessageEventHandler(BackupInformation);
            bk.LogTruncation = BackupTruncateLogType.Truncate;
            // Initialize true makes the backup overwrite existing backup sets on the device
            // instead of appending to them.
            bk.Initialize = true;
            // Incremental false gives a full backup rather than a differential one.
            bk.Incremental = false;
            bk.ExpirationDate = new DateTime(2006, 10, 5);
            bk.ContinueAfterError = false;
            bk.Database = strDbName;

            bk.CompressionOption = bCompression ? BackupCompressionOptions.On : BackupCompressionOptions.Off;
            return bk;
        }
        /// <summary>
        /// Returns 1 when not logged in, 0 after the backup completes, and 2 when any step throws.
        /// A missing database is only logged, and the lookup two steps later then fails and leads
        /// to code 2.
        /// </summary>
        public int BackupDB(String strDbName, String strBkFile, Boolean bCompression)
        {
            int iRet = 1;
            CRenvaZaLog.WriteLogFile("BackupDB " + strDbName + " to " + strBkFile);
            if (m_server == null)
            {
                CRenvaZaLog.WriteLogFile("not login.");
                return iRet;
            }

            Backup bkbackup = null;
            // Saved before the try so both the success path and the catch can put the connection's
            // timeout back.
            int oldStatementTimeout = m_server.ConnectionContext.StatementTimeout;

            try
            {
                if (m_server.Databases.Contains(strDbName) == false)
                {
                    CRenvaZaLog.WriteLogFile("the database no found:" + strDbName);
                }
                //1.init
                bkbackup = InitBackup(strDbName, bCompression);

                Database db = m_server.Databases[strDbName];
                // This sets the recovery model on the in-memory database object; no Alter call on
                // this object follows in this method.
                db.DatabaseOptions.RecoveryModel = RecoveryModel.Full;

                //2.backup DataBase
                bkbackup.Action = BackupActionType.Database;
                //3register to bkFile
                BackupDeviceItem bkItem = new BackupDeviceItem(strBkFile, DeviceType.File);
                bkbackup.Devices.Add(bkItem);
                //4to bk
                CRenvaZaLog.WriteLogFile("---4-set backup fullbackup");
                String strDescription = "tb full backup";
                bkbackup.BackupSetDescription = strDescription;
                bkbackup.BackupSetName = strDescription;
                // A notification step of 1 raises PercentComplete at each percent, each one logged
                // by BackupPercentComplete.
                bkbackup.PercentCompleteNotification = 1;

                CRenvaZaLog.WriteLogFile("---set backup timeout Begin----");
                // The statement timeout is raised for the length of the backup and put back on
                // success and on failure.
                m_server.ConnectionContext.StatementTimeout = 1080000;
                CRenvaZaLog.WriteLogFile(string.Format("TimeOut:old={0},set={1}", oldStatementTimeout, m_server.ConnectionContext.StatementTimeout));
                CRenvaZaLog.WriteLogFile("---set backup timeout Over----");
                // Every statement SMO sends during the backup is logged through
                // ConnectionContext_StatementExecuted while this handler is attached.
                m_server.ConnectionContext.StatementExecuted += new StatementEventHandler(this.ConnectionContext_StatementExecuted);
                CRenvaZaLog.WriteLogFile("---4-set backup run");
                // Set immediately before SqlBackup so the wait loop below has something to wait
                // on; BackupComplete clears it.
                m_bBackuping = true;
                bkbackup.SqlBackup(m_server);

                // Polls once a second and leaves only after BackupComplete has set the flag to
                // false.
                while (m_bBackuping)
                {
                    System.Threading.Thread.Sleep(1000);
                }
                CRenvaZaLog.WriteLogFile("---5-set backup end");
                // Removing a freshly created delegate works because C# treats delegates with the
                // same target and method as equal, so this detaches the handler added earlier.
                m_server.ConnectionContext.StatementExecuted -= new StatementEventHandler(this.ConnectionContext_StatementExecuted);
                m_server.ConnectionContext.StatementTimeout = oldStatementTimeout;
                iRet = 0;
            }
            catch (System.Exception ex)
            {
                CRenvaZaLog.WriteLogFile("****backup error:" + ex.Message + "****");
                if (ex.InnerException != null)
                {
                    CRenvaZaLog.WriteLogFile("****backup error:" + ex.InnerException.Message + "****");
                }
                // The catch undoes the same two connection changes as the success path, so a
                // failed backup does not leave statement logging on or the raised timeout in
                // place.
                m_server.ConnectionContext.StatementExecuted -= new StatementEventHandler(this.ConnectionContext_StatementExecuted);
                m_server.ConnectionContext.StatementTimeout = oldStatementTimeout;
                iRet = 2;
            }
            return iRet;
        }
        /// <summary>
        /// Logs each SQL statement SMO executes, wrapped in begin and end markers; it is attached
        /// only while BackupDB runs.
        /// </summary>
        private void ConnectionContext_StatementExecuted(Object sender, StatementEventArgs e)
        {
            CRenvaZaLog.WriteLogFile("==SqlStatement Begin===========================");
            CRenvaZaLog.WriteLogFile(e.SqlStatement);
            CRenvaZaLog.WriteLogFile("==SqlStatement End===========================");
        }
    }
}
