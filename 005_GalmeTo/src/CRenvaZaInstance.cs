/*
 * Wraps a single SQL Server connection and exposes connect, inspect and administer operations as
 * methods that return status codes and catch their own exceptions; the two attribute setters let
 * theirs propagate. A login method must succeed first: it opens m_server and stores m_connString,
 * and every other database method checks that m_server is open before sending T-SQL over it.
 * Several queries keep a reader open while running more commands on the same connection, so the
 * MultipleActiveResultSets setting in both connection strings is required. Attach file paths, SQL
 * scripts and database names are collected in instance lists by Add or Enum calls, and later calls
 * consume those lists.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;

namespace GalmeTo
{
    public class CRenvaZaInstance
    {
        // current server instance
        private string m_instanceName = null;
        // connect string
        private string m_connString;
        // server
        private SqlConnection m_server = null;

        //Attach File Path
        private List<String> m_lStrAttachFilePath = new List<string>();

        //DB name list
        private List<String> m_lStrDbSName = new List<string>();

        //运行脚本
        private List<String> m_lStrSqlScript = new List<string>();
        #region Func_Link

        /// <summary>
        /// Returns true only when the exception, or its inner exception, is a SqlException carrying
        /// error 18461 (SqlConnection.Open throws the SqlException itself). The login methods use
        /// this to return 1 instead of -1.
        /// </summary>
        public bool IsSingleModeError(Exception ex)
        {
            bool bSingle = false;

            //:: Check if细节信息exists
            if (ex is SqlException || ex.InnerException is SqlException)
            {
                // When both the exception and its inner exception are SqlExceptions, the ?? picks
                // the outer one, so only its Errors collection is searched.
                SqlException sqlEx =
                ex as SqlException ?? ex.InnerException as SqlException;

                //::Iterate thru细节信息
                foreach (SqlError Err
                in sqlEx.Errors)
                {
                    if (Err.Number == 18461)
                    {
                        bSingle = true;
                        break;
                    }
                }
            }
            return bSingle;
        }
        /**<
        \brief
        \return 0: sucess;1: single;-1: other error
        */
        public Int32 LoginWithWindowsUser(String instance)
        {
            try
            {
                // Any earlier connection is closed and the fields are cleared first, so a failed
                // login never leaves the previous session in use.
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    m_server.Close();
                }
                m_server = null;
                m_instanceName = null;

                // The fields were just set to null, so this branch is taken on every call.
                if (m_server == null)
                {
                    m_instanceName = instance;
                    m_server = new SqlConnection();
                    // The instance name is wrapped in single quotes with each embedded quote
                    // doubled, so a name such as a'b becomes 'a''b' in the connection string.
                    // MultipleActiveResultSets lets EnumOneDataBase_private, EnumDataBases and
                    // KillAllProcesses run commands while another reader on m_server is still
                    // open.
                    m_connString = String.Format("Persist Security Info = False; " +
                                        "Integrated Security = SSPI; MultipleActiveResultSets=True; " +
                                        "server = '{0}'",
                                        m_instanceName.Replace("'", "''"));
                    m_server.ConnectionString = m_connString;
                    m_server.Open();
                }
            }
            catch (Exception ex)
            {
                // Disconnect and the two assignments leave the object as if no login had happened,
                // so database methods called afterwards skip their work or report "no init
                // server".
                Disconnect();
                m_server = null;
                m_instanceName = null;
                CRenvaZaLog.WriteLogFile("LoginWithWindows: " + ex.Message + " >>> " + ex.ToString());

                // Result codes: 0 means connected, 1 means error 18461 was reported, and -1 means
                // any other failure. For every failure the full exception text goes to the log.
                return IsSingleModeError(ex) ? 1 : -1;
            }
            return 0;
        }
        public Int32 LoginWithDBUser(String instance, String strUser, String Password)
        {
            try
            {
                // Same reset as LoginWithWindowsUser, so a previous session is closed before SQL
                // authentication is tried.
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    m_server.Close();
                }
                m_server = null;
                m_instanceName = null;

                if (m_server == null)
                {
                    m_instanceName = instance;
                    m_server = new SqlConnection();
                    // Server, user and password are each single-quoted with embedded quotes
                    // doubled. The resulting m_connString holds the credentials, and
                    // EnumOneDataBase_private reuses it to open a second connection to a specific
                    // database.
                    m_connString = String.Format("Persist Security Info = False; " +
                                        "Integrated Security = false; MultipleActiveResultSets=True; " +
                                        "server = '{0}'; user id = '{1}'; pwd = '{2}'",
                                        m_instanceName.Replace("'", "''"),
                                        strUser.Replace("'", "''"), Password.Replace("'", "''"));
                    m_server.ConnectionString = m_connString;
                    m_server.Open();
                }
            }
            catch (Exception ex)
            {
                // On failure the state is cleared the same way as in LoginWithWindowsUser and the
                // same 0 / 1 / -1 codes apply.
                Disconnect();
                m_instanceName = null;
                m_server = null;
                CRenvaZaLog.WriteLogFile("LoginWithDBUser: " + ex.Message + " >>> " + ex.ToString());
                return IsSingleModeError(ex) ? 1 : -1;

            }
            return 0;
        }
        public bool Disconnect()
        {
            try
            {
                // Calling this with no connection still returns true and clears the fields.
                if (m_server != null)
                {
                    m_server.Close();
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("Disconnect: " + ex.Message);
                return false;
            }

            // The fields are cleared only when Close succeeded. When Close throws, the method
            // returns false and m_server keeps its old reference.
            m_instanceName = null;
            m_server = null;
            return true;
        }
#endregion //Link
#region func_DB
        /// <summary>
        /// Returns 1 when a row with exactly this name is in sys.databases, 0 when none is, and -1
        /// when not connected or when a query throws. Several other methods treat only 1 as
        /// "exists".
        /// </summary>
        public Int32  InsHaveDBforName(String dbName)
        {
            Int32 Have = -1;
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {                    
                    // This switches the shared connection's current database to master and issues
                    // a CHECKPOINT there. Later queries on m_server that depend on the current
                    // database, such as GetInsDefaultWorkPath, therefore run against master after
                    // any call to this method.
                    SqlCommand commandUse = new SqlCommand("use [master] checkpoint", m_server);
                    SqlDataReader reader1 = commandUse.ExecuteReader();
                    reader1.Close();

                    // The name is embedded as a string literal with quotes doubled, and the
                    // comparison follows the server's collation.
                    String strSql = String.Format("SELECT name FROM sys.databases WHERE name = '{0}'", dbName.Replace("'","''"));
                    SqlCommand command = new SqlCommand(strSql, m_server);
                    SqlDataReader reader = command.ExecuteReader();
                    // At most one row is expected, so a single Read decides the result.
                    Boolean bHav = reader.Read() && (!reader.IsDBNull(0));
                    reader.Close();
                    Have = bHav ? 1 : 0;
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("InsHaveDBforName: " + ex.Message);
                Have = -1;
                return Have;
            }
            return Have;
        }
        /// <summary>
        /// Returns 1 when some database's FILESTREAM directory_name equals DBFsDirName, 0 when none
        /// does, and -1 when not connected or on error. It also moves the shared connection to
        /// master first.
        /// </summary>
        public Int32  HaveDBFsDirNameInIns(String DBFsDirName)
        {
            Int32 Have = -1;
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    // Same master switch and CHECKPOINT as in InsHaveDBforName.
                    SqlCommand commandUse = new SqlCommand("use [master] checkpoint", m_server);
                    SqlDataReader reader1 = commandUse.ExecuteReader();
                    reader1.Close();

                    Boolean bFind = false;
                    String strSql = String.Format("SELECT directory_name FROM sys.database_filestream_options");
                    SqlCommand command = new SqlCommand(strSql, m_server);
                    SqlDataReader reader = command.ExecuteReader();
                    List<String> lDirName = new List<string>();
                    while (reader.Read())
                    {
                        // A database without a FILESTREAM directory has a NULL directory_name.
                        if (!reader.IsDBNull(0))
                            lDirName.Add(reader.GetString(0));
                    }
                    reader.Close();

                    // The match uses C# string equality, which is ordinal and case-sensitive, so
                    // "Docs" does not match a stored "docs" even if the server collation would
                    // treat them as equal.
                    foreach (String str in lDirName)
                    {
                        if (DBFsDirName == str)
                        {
                            bFind = true;
                            break;
                        }
                    }
                    Have = bFind ? 1 : 0;
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("InsHaveDBforName: " + ex.Message);
                Have = -1;
            }
            return Have;
        }
        /// <summary>
        /// Returns the first non-empty physical_name from sys.database_files of whatever database
        /// the shared connection is currently using. The result is "ERROR" when not connected, when
        /// no path is found, or on an exception.
        /// </summary>
        public String GetInsDefaultWorkPath()
        {
            String dbWorkPath = "ERROR";
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    // sys.database_files is scoped to the current database, which is master after
                    // any call to InsHaveDBforName or HaveDBFsDirNameInIns.
                    String strSql = String.Format("SELECT physical_name FROM sys.database_files");
                    SqlCommand command = new SqlCommand(strSql, m_server);
                    SqlDataReader reader = command.ExecuteReader();
                    List<String> lFilePath = new List<string>();
                    while (reader.Read())
                    {
                        lFilePath.Add(reader.GetString(0));
                    }
                    reader.Close();

                    foreach (String str in lFilePath)
                    {
                        // Any() on a string is true when it has at least one character, so empty
                        // paths are skipped and the first real path wins.
                        if (str.Any())
                        {
                            dbWorkPath = str;
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("GetInsDefaultWorkPath: " + ex.Message);
                return dbWorkPath;
            }
            return dbWorkPath;
        }
        /// <summary>
        /// Result codes: 1 when the old name is not found, 2 when the new name is taken, 0 when the
        /// rename is confirmed, 3 when the confirmation fails, and -1 when not connected or on an
        /// exception. A -1 from the first lookup is not treated as "missing", so control falls
        /// through to the next check.
        /// </summary>
        public int ChangeDBName(String OldDbName,String NewDbName)
        {
            int r = -1;
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    // Each lookup through InsHaveDBforName also switches m_server to master, so
                    // sp_renamedb below runs from master.
                    if (0 == InsHaveDBforName(OldDbName))
                    {
                        r = 1;//Error043010 没有这个数据库
                    }
                    else if (1 == InsHaveDBforName(NewDbName))
                    {
                        r = 2;//Error043011 新名字的数据库已存在
                    }
                    else
                    {
                        // Both names go into N'...' literals with single quotes doubled.
                        // sp_renamedb works on the name only and does not move files.
                        String strSql = String.Format("EXEC sys.sp_renamedb N'{0}', N'{1}'", OldDbName.Replace("'", "''"), NewDbName.Replace("'", "''"));
                        SqlCommand command = new SqlCommand(strSql, m_server);
                        SqlDataReader reader = command.ExecuteReader();
                        reader.Close();
                        // Success is judged by looking both names up again after the procedure
                        // finishes, not by any return value from sp_renamedb.
                        if (0 == InsHaveDBforName(OldDbName) && 1 == InsHaveDBforName(NewDbName))//新名字找到，老名字没找到认为成功
                        {
                            r = 0;//Ok043012 ChangeDBName名字成功
                        }
                        else
                        {
                            r = 3;//ChangeDBName名字失败
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("ChangeDBName: " + ex.Message);
                r = -1;
                return r;
            }
            // The end marker and result code are logged only on paths that do not throw.
            CRenvaZaLog.WriteLogFile(String.Format("ChangeDBName END {0}", r));
            return r;
        }
        
        /// <summary>
        /// Reads the server's ProductVersion string and checks its first characters. "11.0.2100.60"
        /// gives true because it starts with '1' followed by a non-'0'. "10.50.1600.1" and
        /// "9.00.5000.00" give false. The result stays true when not connected, when no row comes
        /// back, or when an exception occurs.
        /// </summary>
        public bool IsSqlVerHigher2008R2()
        {
            bool bRet = true;
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    // The reader is closed once the version is read.
                    SqlCommand command = new SqlCommand("use [master] \n select SERVERPROPERTY('ProductVersion') AS ProductVersion", m_server);
                    // The command also runs USE [master], so the shared connection's current
                    // database changes as a side effect.
                    SqlDataReader reader = command.ExecuteReader();
                    if (reader.Read())
                    {
                        String ver = reader.GetString(0);
                        // The Length > 3 test guards the two index reads and rejects strings of
                        // four characters or fewer.
                        if (ver.Length > 3 && ver[0]=='1' && ver[1] != '0')
                        {
                            bRet = true;
                        }
                        else
                        {
                            bRet = false;
                        }
                    }
                    reader.Close();
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("IsSqlVerHigher2008R2: " + ex.Message);
                return bRet;
            }
            return bRet;
        }

        /// <summary>
        /// Builds a CEuDatabase for one database. The sys.databases row comes from m_server;
        /// FILESTREAM details come from m_server when the version check allows. Size, log files and
        /// filegroups come from a second connection opened on that database. Returns null when the
        /// name has no row, when not connected, or when any step throws. In the throwing case the
        /// partly filled object is dropped and the second connection is not closed by this method.
        /// </summary>
        public CEuDatabase EnumOneDataBase_private(String strDBName)
        {
            CEuDatabase db = null;
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    // The object is built in newDb and copied to db only at the end, so callers
                    // never receive a half-filled result.
                    CEuDatabase newDb = new CEuDatabase();
                    //1
                    SqlCommand commandDb = new SqlCommand("SELECT name, database_id,is_ansi_null_default_on,is_ansi_nulls_on,is_ansi_padding_on,is_ansi_warnings_on,is_arithabort_on,is_auto_close_on,is_auto_create_stats_on,is_auto_shrink_on,is_auto_update_stats_on,is_auto_update_stats_async_on,is_broker_enabled,is_cursor_close_on_commit_on,is_concat_null_yields_null_on,is_db_chaining_on,is_date_correlation_on,is_parameterization_forced,is_local_cursor_default,is_numeric_roundabort_on,is_quoted_identifier_on,is_read_only,is_recursive_triggers_on,page_verify_option,recovery_model,user_access,state_desc"
                    + String.Format(" FROM sys.databases where name = '{0}'", strDBName.Replace("'", "''")),
                        m_server);

                    // readerDb is still needed for column 26 in the log-file loop and for the
                    // option columns at the end. So it stays open while the other commands run,
                    // which relies on MultipleActiveResultSets.
                    SqlDataReader readerDb = commandDb.ExecuteReader();
                    // Column indexes used below follow the SELECT list: 0 name, 1 database_id, 2
                    // to 22 booleans, 23 to 25 tinyint codes read as bytes, and 26 state_desc.
                    if (readerDb.Read())
                    {
                        newDb.m_strDbName = readerDb.GetString(0);
                        // System databases are recognised by exact, case-sensitive name
                        // comparison.
                        newDb.m_IsSystemObject = ("master" == newDb.m_strDbName || "msdb" == newDb.m_strDbName
                            || "model" == newDb.m_strDbName || "tempdb" == newDb.m_strDbName);

                        // This check runs on m_server while readerDb is still open, so it also
                        // depends on MultipleActiveResultSets. When it returns false, the
                        // FILESTREAM catalog is not queried and empty defaults are stored.
                        if (IsSqlVerHigher2008R2())
                        {
                            //FS
                            SqlCommand commandFs = new SqlCommand(String.Format( "SELECT directory_name,non_transacted_access FROM sys.database_filestream_options where database_id = {0}",readerDb.GetInt32(1))
                            , m_server);
                            SqlDataReader readerFs = commandFs.ExecuteReader();

                            if (readerFs.Read() && readerFs.IsDBNull(0) == false)
                            {
                                newDb.ms_strFilestreamDirectoryName = readerFs.GetString(0);
                                // non_transacted_access is a tinyint column, so it is read as a byte.
                                newDb.m_i32FsNonTransAccess = readerFs.GetByte(1);
                            }
                            else
                            {
                                newDb.ms_strFilestreamDirectoryName = "";
                                newDb.m_i32FsNonTransAccess = 0;
                            }
                            readerFs.Close();
                        }
                        else
                        {
                            newDb.ms_strFilestreamDirectoryName = "";
                            newDb.m_i32FsNonTransAccess = 0;
                        }

                        // A separate connection is needed because sp_spaceused and
                        // sys.database_files report on the connection's current database. It
                        // reuses the login's connection string with the database name appended.
                        SqlConnection serverDb = new SqlConnection();
                        serverDb.ConnectionString = m_connString + "; database = " + newDb.m_strDbName;
                        serverDb.Open();

                        SqlCommand commandSpUsed = new SqlCommand("exec sp_spaceused", serverDb);
                        SqlDataReader readerSpUsed = commandSpUsed.ExecuteReader();
                        if (readerSpUsed.Read())
                        {
                            // database_size is text such as "16.00 MB". Cutting before the last
                            // "MB" leaves "16.00 ", which parses as 16.0. If "MB" were missing,
                            // LastIndexOf would give -1, Substring would throw, and the whole
                            // method would return null.
                            String DbSize = readerSpUsed.GetString(readerSpUsed.GetOrdinal("database_size"));
                            // sp_spaceused writes the size with a dot, whatever this process's locale.
                            newDb.m_dwDBSize = Convert.ToDouble(DbSize.Substring(0, DbSize.LastIndexOf("MB")), System.Globalization.CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            newDb.m_dwDBSize = 0.0;
                        }
                        readerSpUsed.Close();
                        
                        // Rows with data_space_id = 0 are the log files, which belong to no
                        // filegroup.
                        SqlCommand commandLog = new SqlCommand("SELECT file_id,name,physical_name,size from sys.database_files where data_space_id = 0", serverDb);
                        SqlDataReader readerLog = commandLog.ExecuteReader();
                        Dictionary<int, CEuDBLogFile> DbLogFiles = new Dictionary<int, CEuDBLogFile>();
                        int logCount = 0;
                        while (readerLog.Read())
                        {
                            CEuDBLogFile LogFile = new CEuDBLogFile();
                            LogFile.m_ID = readerLog.GetInt32(0);
                            LogFile.m_FileLogicName = readerLog.GetString(1);
                            LogFile.m_FilePath = readerLog.GetString(2);
                            // size is a count of 8 KB pages, so multiplying by 8 gives kilobytes.
                            // For example, 128 pages gives 1024.
                            LogFile.m_dwFileSize = readerLog.GetInt32(3) * 8;

                            // Column 26 of readerDb is state_desc. A zero-size log file in a
                            // database whose state is exactly "EMERGENCY" is reported as 8192
                            // instead.
                            if (0.0 == LogFile.m_dwFileSize
                                && String.Compare("EMERGENCY",readerDb.GetString(26)) == 0)
                            {
                                LogFile.m_dwFileSize = 8192;
                                CRenvaZaLog.WriteLogFile(newDb.m_strDbName + "Is EMERGENCY");
                            }

                            // The dictionaries are keyed by a running index 0, 1, 2 and so on, not
                            // by file_id. file_id is kept in m_ID.
                            DbLogFiles.Add(logCount, LogFile);
                            logCount++;
                        }
                        newDb.m_LogFiles = DbLogFiles;
                        readerLog.Close();
                        
                        // Every data space becomes one CEuDBFileGroup entry, and its files are
                        // fetched by a nested query per data space.
                        SqlCommand commandSpaces = new SqlCommand("SELECT data_space_id,type from sys.data_spaces", serverDb);
                        SqlDataReader readerSpaces = commandSpaces.ExecuteReader();

                        int FgCount = 0;
                        Dictionary<int, CEuDBFileGroup> DbFileGroups = new Dictionary<int, CEuDBFileGroup>();
                        while (readerSpaces.Read())
                        {
                            CEuDBFileGroup fGroup = new CEuDBFileGroup();
                            // A data space whose type is exactly "FD" is flagged as FILESTREAM.
                            fGroup.m_IsFileStream = (0==String.Compare(readerSpaces.GetString(1),"FD"));
                            // This runs one query per data space while readerSpaces is still open.
                            SqlCommand commandFiles = new SqlCommand(String.Format("SELECT file_id,name,physical_name,size from sys.database_files where data_space_id = {0}", readerSpaces.GetInt32(0)), serverDb);
                            SqlDataReader readerFiles = commandFiles.ExecuteReader();
                            int fileCount = 0;
                            Dictionary<int, CEuDBFile> Files = new Dictionary<int, CEuDBFile>();
                            while (readerFiles.Read())
                            {
                                CEuDBFile f = new CEuDBFile();
                                f.m_ID = readerFiles.GetInt32(0);
                                f.m_FileLogicName = readerFiles.GetString(1);
                                f.m_strFilePath = readerFiles.GetString(2);
                                // Data file sizes are converted from pages to kilobytes in the
                                // same way as log file sizes.
                                f.m_dwFileSize = readerFiles.GetInt32(3) * 8;
                                Files.Add(fileCount, f);
                                fileCount++;
                            }
                            fGroup.m_Files = Files;
                            readerFiles.Close();
                            DbFileGroups.Add(FgCount, fGroup);
                            FgCount++;
                        }
                        readerSpaces.Close();
                        newDb.m_FileGroups = DbFileGroups;

                        // The second connection is closed here, but readerDb on m_server remains
                        // open until the options are copied.
                        serverDb.Close();
                        // The option flags are read only now, after all nested queries, because
                        // readerDb is still positioned on the database's row.
                        CEuDatabaseOptions newOptions = new CEuDatabaseOptions();
                        newOptions.m_AnsiNullDefault                     = readerDb.GetBoolean(2);              
                        newOptions.m_AnsiNullsEnabled                    = readerDb.GetBoolean(3);              
                        newOptions.m_AnsiPaddingEnabled                  = readerDb.GetBoolean(4);              
                        newOptions.m_AnsiWarningsEnabled                 = readerDb.GetBoolean(5);            
                        newOptions.m_ArithmeticAbortEnabled              = readerDb.GetBoolean(6);              
                        newOptions.m_AutoClose                           = readerDb.GetBoolean(7);            
                        newOptions.m_AutoCreateStatistics                = readerDb.GetBoolean(8);              
                        newOptions.m_AutoShrink                          = readerDb.GetBoolean(9);            
                        newOptions.m_AutoUpdateStatistics                = readerDb.GetBoolean(10);              
                        newOptions.m_AutoUpdateStatisticsAsync           = readerDb.GetBoolean(11);              
                        newOptions.m_BrokerEnabled                       = readerDb.GetBoolean(12);              
                        newOptions.m_CloseCursorsOnCommitEnabled         = readerDb.GetBoolean(13);              
                        newOptions.m_ConcatenateNullYieldsNull           = readerDb.GetBoolean(14);              
                        newOptions.m_DatabaseOwnershipChaining           = readerDb.GetBoolean(15);              
                        newOptions.m_DateCorrelationOptimization         = readerDb.GetBoolean(16);              
                        newOptions.m_IsParameterizationForced            = readerDb.GetBoolean(17);              
                        newOptions.m_LocalCursorsDefault                 = readerDb.GetBoolean(18);              
                        newOptions.m_NumericRoundAbortEnabled            = readerDb.GetBoolean(19);              
                        newOptions.m_QuotedIdentifiersEnabled            = readerDb.GetBoolean(20);              
                        newOptions.m_ReadOnly                            = readerDb.GetBoolean(21);              
                        newOptions.m_RecursiveTriggersEnabled            = readerDb.GetBoolean(22);              
                        newOptions.m_PageVerify                          = readerDb.GetByte(23);
                        newOptions.m_RecoveryModel                       = readerDb.GetByte(24);
                        newOptions.m_UserAccess                          = readerDb.GetByte(25);
                        newDb.m_DBOptions = newOptions;
                        readerDb.Close();

                        db = newDb;
                    }
                    else
                    {
                        // No row means the name did not match, and db stays null.
                        readerDb.Close();
                        CRenvaZaLog.WriteLogFile("<<<EnumOneDataBase_private is null *>>>");
                    }
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("EnumOneDataBase_private: " + ex.Message);
                return db;
            }
            return db;
        }

        /// <summary>
        /// Enumerates every database whose state is not OFFLINE, excluding tempdb unless bIncTempDB
        /// is true, and builds a full CEuDatabase for each. Returns null when not connected or when
        /// an exception escapes; in that case any databases already collected are discarded.
        /// </summary>
        public CRenvaZaDatabase EnumDataBases(bool bIncTempDB)
        {
            CRenvaZaDatabase dbs = null;
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    CRenvaZaDatabase newDbs = new CRenvaZaDatabase();
                    newDbs.Init();

                    // The per-database calls below run while this reader is open, which relies on
                    // MultipleActiveResultSets.
                    SqlCommand command = new SqlCommand("SELECT name FROM sys.databases where state_desc != 'OFFLINE'", m_server);
                    int count = 0;
                    SqlDataReader reader = command.ExecuteReader();
                    while (reader.Read())
                    {
                        String strDbName = reader.GetString(0);
                        // The tempdb check is an exact, case-sensitive comparison.
                        if (bIncTempDB || 0 != String.Compare("tempdb",strDbName))
                        {
                            CEuDatabase db = EnumOneDataBase_private(strDbName);
                            if (db != null)
                            {
                                // Databases whose enumeration returns null are skipped without
                                // using an index, so the stored indexes stay contiguous. For
                                // example, three rows with the second failing give indexes 0 and
                                // 1.
                                newDbs.AddDBtoList(count, db);
                                count++;
                            }
                        }
                    }
                    reader.Close();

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
            // The null case is reached after the not-connected log or after an exception inside
            // the try.
            if (null==dbs)
            {
                CRenvaZaLog.WriteLogFile("Enum 0 Data");
            }
            return dbs;
        }

        /// <summary>
        /// Refills the m_lStrDbSName cache with every name in sys.databases, including offline
        /// ones, and returns how many there are. Returns -1 when not connected or on error.
        /// GetDbName reads from this cache, so this method must be called first.
        /// </summary>
        public Int32  EnumDataBasesName()
        {
            int count = -1;
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    // The cache is cleared first. If a read throws partway through, the list keeps
                    // the rows read so far while the method returns -1.
                    m_lStrDbSName.Clear();

                    SqlCommand command = new SqlCommand("SELECT name FROM sys.databases",m_server);
                    SqlDataReader reader = command.ExecuteReader();
                    while (reader.Read())
                    {
                        m_lStrDbSName.Add(reader.GetString(0));
                    }
                    reader.Close();

                    // The returned count is the valid index range for GetDbName: 0 to count - 1.
                    count = m_lStrDbSName.Count;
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
            return count;
        }
        /// <summary>
        /// Returns null for an index outside the cached list, including when EnumDataBasesName has
        /// not been called yet.
        /// </summary>
        public String GetDbName(Int32 index)
        {
            String name = null;
            if (index >= 0 && index < m_lStrDbSName.Count)
            {
                name = m_lStrDbSName[index];
            }
            return name;
        }
        /// <summary>
        /// Looks up a single database by name and wraps it in a container at index 0. The container
        /// is created before any check, so callers receive an empty container, not null, when the
        /// name is missing, when not connected, or on failure.
        /// </summary>
        public CRenvaZaDatabase EnumOneDataBase(string DbName)
        {
            CRenvaZaDatabase dbs = new CRenvaZaDatabase();
            dbs.Init();

            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open)
                {
                    // Only a lookup result of exactly 1 proceeds. A -1 from a failed lookup is
                    // logged as "No find DB" just like a missing database.
                    if (1 == InsHaveDBforName(DbName))
                    {
                        CEuDatabase db = EnumOneDataBase_private(DbName);
                        if (null != db)
                        {
                            dbs.AddDBtoList(0, db);
                        }
                    }
                    else
                    {
                        CRenvaZaLog.WriteLogFile("No find DB: " +DbName);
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
            if (null == dbs)
            {
                CRenvaZaLog.WriteLogFile("Enum 0 Data");
            }
            return dbs;
        }
        

        /// <summary>
        /// Applies the complement of each single-bit option: a set bit turns the setting OFF and a
        /// clear bit turns it ON. For example, u64DBOptions = 3 sets ANSI_NULL_DEFAULT OFF,
        /// ANSI_NULLS OFF, and every other listed option ON, including ENABLE_BROKER and
        /// PARAMETERIZATION FORCED. Read-only, page verify, recovery and user access bits are not
        /// handled here. Exceptions from the final batch reach the caller.
        /// </summary>
        public void SetDBAgainstAttribute(String strDbName, UInt64 u64DBOptions)
        {
            if (null == strDbName)
            {
                return;
            }
            // A zero mask returns before anything is sent, even though zero would otherwise mean
            // "every option ON".
            if (0UL == u64DBOptions)
            {
                return;
            }
            if (m_server != null)
            {
                if (ConnectionState.Open != m_server.State)
                {
                    return;
                }

                if (1 != InsHaveDBforName(strDbName))
                {
                    return;
                }
                // A closing bracket is doubled so the name stays inside [ ] when concatenated into
                // the batch.
                strDbName = strDbName.Replace("]", "]]");

                String sqlString = "USE [master]";

                // Every ALTER uses WITH NO_WAIT. All statements are sent as one batch, so the
                // first failing statement raises an exception from ExecuteReader below.
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 1UL) != 1UL) ? "ANSI_NULL_DEFAULT ON" : "ANSI_NULL_DEFAULT OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 2UL) != 2UL) ? "ANSI_NULLS ON" : "ANSI_NULLS OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 4UL) != 4UL) ? "ANSI_PADDING ON" : "ANSI_PADDING OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 8UL) != 8UL) ? "ANSI_WARNINGS ON" : "ANSI_WARNINGS OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 16UL) != 16UL) ? "ARITHABORT ON" : "ARITHABORT OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 32UL) != 32UL) ? "AUTO_CLOSE ON" : "AUTO_CLOSE OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 64UL) != 64UL) ? "AUTO_CREATE_STATISTICS ON" : "AUTO_CREATE_STATISTICS OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 128UL) != 128UL) ? "AUTO_SHRINK ON" : "AUTO_SHRINK OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 256UL) != 256UL) ? "AUTO_UPDATE_STATISTICS ON" : "AUTO_UPDATE_STATISTICS OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 512UL) != 512UL) ? "AUTO_UPDATE_STATISTICS_ASYNC ON" : "AUTO_UPDATE_STATISTICS_ASYNC OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 1024UL) != 1024UL) ? "ENABLE_BROKER" : "DISABLE_BROKER") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 2048UL) != 2048UL) ? "CURSOR_CLOSE_ON_COMMIT ON" : "CURSOR_CLOSE_ON_COMMIT OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 4096UL) != 4096UL) ? "CONCAT_NULL_YIELDS_NULL ON" : "CONCAT_NULL_YIELDS_NULL OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 8192UL) != 8192UL) ? "DB_CHAINING ON" : "DB_CHAINING OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 16384UL) != 16384UL) ? "DATE_CORRELATION_OPTIMIZATION ON" : "DATE_CORRELATION_OPTIMIZATION OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 32768UL) != 32768UL) ? "PARAMETERIZATION FORCED" : "PARAMETERIZATION SIMPLE") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 131072UL) != 131072UL) ? "NUMERIC_ROUNDABORT ON" : "NUMERIC_ROUNDABORT OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 1048576UL) != 1048576UL) ? "QUOTED_IDENTIFIER ON" : "QUOTED_IDENTIFIER OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 4194304UL) != 4194304UL) ? "RECURSIVE_TRIGGERS ON" : "RECURSIVE_TRIGGERS OFF") + " WITH NO_WAIT";

                // This runs after InsHaveDBforName has already moved m_server to master. The batch
                // also begins with USE [master].
                SqlCommand command = new SqlCommand(sqlString,m_server);
                SqlDataReader reader = command.ExecuteReader();
                reader.Close();
            } 
        }
        
        /// <summary>
        /// Applies u64DBOptions directly: a set bit turns a setting ON and a clear bit turns it
        /// OFF. Bit 2097152 chooses READ_ONLY or READ_WRITE, and three two-bit fields select page
        /// verify, recovery model and user access. A zero mask, a null name, a closed connection,
        /// or a name not reported as existing makes the method return without doing anything.
        /// Exceptions from the ALTER statements reach the caller.
        /// </summary>
        public void ChangeDBAttribute(String strDbName, UInt64 u64DBOptions,bool bNew_Broker)
        {
            if (null == strDbName)
            {
                return;
            }
            if (0UL == u64DBOptions)
            {
                return;
            }
            if (m_server != null)
            {
                if (ConnectionState.Open != m_server.State)
                {
                    return;
                }

                if (1 != InsHaveDBforName(strDbName))
                {
                    return;
                }
                strDbName = strDbName.Replace("]", "]]");
                // NEW_BROKER runs as its own statement before the option batch. ROLLBACK IMMEDIATE
                // rolls back other sessions' open transactions in that database so the change can
                // proceed.
                if (bNew_Broker)
                {
                    SqlCommand commandNb = new SqlCommand("ALTER DATABASE [" + strDbName + "] SET  NEW_BROKER WITH ROLLBACK IMMEDIATE" , m_server);
                    SqlDataReader readerNb = commandNb.ExecuteReader();
                    readerNb.Close();
                }
                
                String sqlString = "USE [master]";

                // The single-bit options use bit values 1 through 32768, then 131072, 1048576,
                // 2097152 and 4194304. Each maps to one ALTER statement.
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 1UL) == 1UL) ? "ANSI_NULL_DEFAULT ON" : "ANSI_NULL_DEFAULT OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 2UL) == 2UL) ? "ANSI_NULLS ON" : "ANSI_NULLS OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 4UL) == 4UL) ? "ANSI_PADDING ON" : "ANSI_PADDING OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 8UL) == 8UL) ? "ANSI_WARNINGS ON" : "ANSI_WARNINGS OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 16UL) == 16UL) ? "ARITHABORT ON" : "ARITHABORT OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 32UL) == 32UL) ? "AUTO_CLOSE ON" : "AUTO_CLOSE OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 64UL) == 64UL) ? "AUTO_CREATE_STATISTICS ON" : "AUTO_CREATE_STATISTICS OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 128UL) == 128UL) ? "AUTO_SHRINK ON" : "AUTO_SHRINK OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 256UL) == 256UL) ? "AUTO_UPDATE_STATISTICS ON" : "AUTO_UPDATE_STATISTICS OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 512UL) == 512UL) ? "AUTO_UPDATE_STATISTICS_ASYNC ON" : "AUTO_UPDATE_STATISTICS_ASYNC OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 1024UL) == 1024UL) ? "ENABLE_BROKER" : "DISABLE_BROKER") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 2048UL) == 2048UL) ? "CURSOR_CLOSE_ON_COMMIT ON" : "CURSOR_CLOSE_ON_COMMIT OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 4096UL) == 4096UL) ? "CONCAT_NULL_YIELDS_NULL ON" : "CONCAT_NULL_YIELDS_NULL OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 8192UL) == 8192UL) ? "DB_CHAINING ON" : "DB_CHAINING OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 16384UL) == 16384UL) ? "DATE_CORRELATION_OPTIMIZATION ON" : "DATE_CORRELATION_OPTIMIZATION OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 32768UL) == 32768UL) ? "PARAMETERIZATION FORCED" : "PARAMETERIZATION SIMPLE") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 131072UL) == 131072UL) ? "NUMERIC_ROUNDABORT ON" : "NUMERIC_ROUNDABORT OFF") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 1048576UL) == 1048576UL) ? "QUOTED_IDENTIFIER ON" : "QUOTED_IDENTIFIER OFF") + " WITH NO_WAIT";
                // Only this method sets READ_ONLY or READ_WRITE. A clear bit 2097152 makes the
                // database read-write.
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 2097152UL) == 2097152UL) ? "READ_ONLY" : "READ_WRITE") + " WITH NO_WAIT";
                sqlString += "\n ALTER DATABASE [" + strDbName + "] SET " + ( ((u64DBOptions & 4194304UL) == 4194304UL) ? "RECURSIVE_TRIGGERS ON" : "RECURSIVE_TRIGGERS OFF") + " WITH NO_WAIT";
                
                // 786432 is 262144 + 524288, a two-bit field. Value 262144 selects CHECKSUM,
                // 524288 selects NONE, and both bits together select TORN_PAGE_DETECTION. When
                // neither bit is set, no PAGE_VERIFY statement is added and the current setting
                // stays.
                if ( (786432UL & u64DBOptions ) == 262144UL)
                        {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET PAGE_VERIFY CHECKSUM WITH NO_WAIT";
                    }
                    else if ((786432UL & u64DBOptions ) == 524288UL)
                        {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET PAGE_VERIFY NONE WITH NO_WAIT";
                }
                else if ((786432UL & u64DBOptions ) == 786432UL)
                       {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET PAGE_VERIFY TORN_PAGE_DETECTION WITH NO_WAIT";
                    }

                // 25165824 is 8388608 + 16777216. Value 8388608 selects FULL, 16777216 selects
                // BULK_LOGGED, and both bits select SIMPLE. When neither bit is set, the recovery
                // model is left as it is.
                if ((25165824UL & u64DBOptions ) == 8388608UL)
                        {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET RECOVERY FULL WITH NO_WAIT";
                    }
                    else if ((25165824UL & u64DBOptions ) == 16777216UL)
                        {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET RECOVERY BULK_LOGGED WITH NO_WAIT";
                }
                else if ((25165824UL & u64DBOptions ) == 25165824UL)
                        {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET RECOVERY SIMPLE WITH NO_WAIT";
                    }

                // 100663296 is 33554432 + 67108864. Value 33554432 selects MULTI_USER, 67108864
                // selects RESTRICTED_USER, and both bits select SINGLE_USER. When neither bit is
                // set, no user-access statement is added. For example, 1 | 262144 | 8388608 |
                // 33554432 yields ANSI_NULL_DEFAULT ON, the other single-bit options OFF,
                // CHECKSUM, FULL and MULTI_USER.
                if ((100663296UL & u64DBOptions ) == 33554432UL)
                       {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET MULTI_USER WITH NO_WAIT";
                    }
                    else if ((100663296UL & u64DBOptions ) == 67108864UL)
                    {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET RESTRICTED_USER WITH NO_WAIT";
                    }
                    else if ((100663296UL & u64DBOptions ) == 100663296UL)
                    {
                    sqlString += "\n ALTER DATABASE [" + strDbName + "] SET SINGLE_USER WITH NO_WAIT";
                }

                // The whole option batch runs as one command on m_server.
                SqlCommand command = new SqlCommand(sqlString, m_server);
                SqlDataReader reader = command.ExecuteReader();
                reader.Close();
            }
        }
        /// <summary>
        /// Kills every session whose database is strDbName, as listed in sysprocesses. Errors are
        /// logged and not returned, so a failure partway through leaves the sessions killed up to
        /// that point.
        /// </summary>
        public void KillAllProcesses(String strDbName)
        {
            try
            {
                if (m_server != null && m_server.State == ConnectionState.Open && strDbName != null)
                {
                    CRenvaZaLog.WriteLogFile("KillAllProcesses:" + strDbName);
                    // DB_ID resolves the name on the server, so a name that does not exist yields
                    // NULL and matches no rows.
                    SqlCommand command = new SqlCommand(String.Format("select spid from master.dbo.sysprocesses where dbid = DB_ID('{0}')", strDbName.Replace("'", "''")), m_server);
                    SqlDataReader reader = command.ExecuteReader();
                    while (reader.Read())
                    {
                      
                        // spid is a smallint, hence GetInt16. Each KILL runs while the list reader
                        // is still open, which relies on MultipleActiveResultSets.
                        SqlCommand commandKill = new SqlCommand(String.Format("kill {0}", reader.GetInt16(0)), m_server);
                        SqlDataReader readerKill = commandKill.ExecuteReader();
                        readerKill.Close();
                    }
                    reader.Close();
                }
                else
                {
                    CRenvaZaLog.WriteLogFile("KillAllProcesses strDbName is null");
                }
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("KillAllProcesses: " + ex.Message);
            }
        }
        

        /// <summary>
        /// Result codes: 1 when not connected or when the database is not reported as existing, 0
        /// when the backup file exists afterwards, and 2 when it does not or when the backup
        /// throws.
        /// </summary>
        public Int32 BackupDB(String strDbName, String strBkFile,bool bCompression)
        {
            int r = 1;
            CRenvaZaLog.WriteLogFile("BackupDB " + strDbName + " to " + strBkFile);
            // This check comes before the try, so it returns 1 without touching the connection.
            if (m_server == null || m_server.State != ConnectionState.Open)
            {
                CRenvaZaLog.WriteLogFile("not login.");
                return r;
            }
            try
            {
                // InsHaveDBforName also switches m_server to master. A -1 from a failed lookup is
                // treated the same as "not found".
                if (1 != InsHaveDBforName(strDbName))
                {
                    CRenvaZaLog.WriteLogFile("the database no found:" + strDbName);
                    return r;
                }
                CRenvaZaLog.WriteLogFile("set backup run");
                // The database name is bracket-escaped for the identifier and quote-escaped for
                // the N'...' backup name. NOINIT appends to an existing file instead of
                // overwriting it, and STATS = 10 makes the server report progress every ten
                // percent.
                String bkString = "BACKUP DATABASE [" + strDbName.Replace("]", "]]") + "] TO  DISK = N'" + strBkFile.Replace("'", "''")
                    + "' WITH NOFORMAT, NOINIT,  NAME = N'" + strDbName.Replace("'", "''")
                    + "-Full Database Backup', SKIP, NOREWIND, NOUNLOAD,  STATS = 10";
                // Only NO_COMPRESSION is ever added. When bCompression is true, no compression
                // option is written, so the server's default compression setting decides.
                if (!bCompression)
                {
                    bkString += ", NO_COMPRESSION";
                }
                SqlCommand command = new SqlCommand(bkString, m_server);
                SqlDataReader reader = command.ExecuteReader();
                reader.Close();
                CRenvaZaLog.WriteLogFile("set backup end");
                // File.Exists runs in this process, so 0 is returned only when the server-side
                // path is also visible from the client machine under the same name.
                r = System.IO.File.Exists(strBkFile) ? 0 : 2;
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("****backup error:" + ex.Message + "****");
                if (ex.InnerException != null)
                {
                    CRenvaZaLog.WriteLogFile("****backup error:" + ex.InnerException.Message + "****");
                }
                r = 2;
            }
            return r;
        }

        /// <summary>
        /// Returns 0 when the restore batch completes and 1 when not connected or when any
        /// statement throws. A null strDbName also ends in 1, because ToLower throws inside the
        /// try.
        /// </summary>
        public Int32 RestoreDataBase(String strDbName, String strBkFile)
        {
            int r = 0;
            try
            {
                CRenvaZaLog.WriteLogFile(String.Format("RestoreDataBase  {0} from {1}",strDbName , strBkFile));
                if (m_server == null || m_server.State != ConnectionState.Open)
                {
                    throw new Exception("no init server");
                }

                String sqlStr = null;
                // The master comparison ignores case. master is restored with a single RESTORE ...
                // WITH REPLACE and no user-mode changes.
                if (String.Compare(strDbName.ToLower(), "master") == 0)
                {
                    sqlStr = @"restore database [master] from disk = N'" + strBkFile.Replace("'", "''") + @"' with replace";
                }
                else
                {
                    // sqlStr starts as null, and C# concatenation treats null as empty, so the
                    // batch begins with "USE [master]". The database is put in single-user mode
                    // with immediate rollback, restored from backup set 1 with REPLACE, and then
                    // returned to multi-user mode.
                    sqlStr += @"USE [master]";
                    sqlStr += "\n ALTER DATABASE [" + strDbName.Replace("]", "]]") + "] SET  SINGLE_USER WITH ROLLBACK IMMEDIATE";
                    sqlStr += "\n RESTORE DATABASE [" + strDbName.Replace("]", "]]") + "] FROM  DISK = N'" + strBkFile.Replace("'", "''") + "' WITH  FILE = 1,  NOUNLOAD,  STATS = 10, replace";
                    sqlStr += "\n USE [master]";
                    sqlStr += "\n ALTER DATABASE [" + strDbName.Replace("]", "]]") + "] SET MULTI_USER";
                }
                // All steps go in one batch. If the restore fails, the remaining statements may
                // not run and the database can stay in single-user mode.
                SqlCommand command = new SqlCommand(sqlStr, m_server);
                SqlDataReader reader = command.ExecuteReader();
                reader.Close();
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("AttachDataBase: " + ex.Message);
                r = 1;
            }
            return r;
        }

        /// <summary>
        /// Returns 0 when the detach batch completes and 1 when not connected or when a statement
        /// throws.
        /// </summary>
        public Int32  DetachDataBase(String strDbName)
        {
            int r = 0;
            try
            {
                if (m_server == null || m_server.State != ConnectionState.Open)
                {
                    throw new Exception("no init server");
                }
                String sqlStr = @"USE [master]";
                // Forcing single-user mode with immediate rollback ends other sessions' work in
                // the database so the detach can proceed.
                sqlStr += "\n ALTER DATABASE [" + strDbName.Replace("]", "]]") + "] SET  SINGLE_USER WITH ROLLBACK IMMEDIATE";
                sqlStr += "\n USE [master]";
                // The name is quote-escaped for the N'...' literal, and @keepfulltextindexfile is
                // passed as N'true'.
                sqlStr += "\n EXEC master.dbo.sp_detach_db @dbname = N'"+strDbName.Replace("'", "''")+"', @skipchecks = 'false', @keepfulltextindexfile=N'true'";
                SqlCommand command = new SqlCommand(sqlStr, m_server);
                SqlDataReader reader = command.ExecuteReader();
                reader.Close();
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("DetachDataBase: " + ex.Message);
                r = 1;
            }
            return r;
        }
        /// <summary>
        /// Runs the whole batch (backup history, USE master, MULTI_USER, OFFLINE, DROP DATABASE).
        /// Returns 0 on success and 1 on failure.
        /// </summary>
        public Int32  DeleteDdByOffLine(String strDbName)
        {
            int r = 1;
            try
            {
                if (m_server == null || m_server.State != ConnectionState.Open)
                {
                    throw new Exception("no init server");
                }
                // Backup history in msdb is removed first, and the database is then made
                // multi-user, taken offline and dropped. Taking a database offline before DROP
                // DATABASE leaves its data and log files on disk.
                String sqlStr = "EXEC msdb.dbo.sp_delete_database_backuphistory @database_name = N'"+ strDbName.Replace("'", "''") + "'";
                sqlStr += "\n USE [master]";
                sqlStr += "\n ALTER DATABASE [" + strDbName.Replace("]", "]]") + "] SET  MULTI_USER WITH NO_WAIT";
                sqlStr += "\n ALTER DATABASE [" + strDbName.Replace("]", "]]") + "] SET OFFLINE";
                sqlStr += "\n DROP DATABASE [" + strDbName.Replace("]", "]]") + "]";
                SqlCommand command = new SqlCommand(sqlStr, m_server);
                SqlDataReader reader = command.ExecuteReader();
                reader.Close();
                // r becomes 0 only after the whole batch has run without an exception.
                r = 0;
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("DeleteDdByOffLine: " + ex.Message);
                r = 1;
            }
            return r;
        }

        
        /// <summary>
        /// Runs every queued script from m_lStrSqlScript as one batch, preceded by USE on master or
        /// on strDbName. Returns 0 on completion and 1 when not connected or on error. The queue is
        /// not cleared afterwards, so the same scripts run again on the next call.
        /// </summary>
        public Int32  ExecSqlScript(String strDbName, Boolean bUserMaster)
        {
            int r = 0;
            try
            {
                if (m_server == null || m_server.State != ConnectionState.Open)
                {
                    throw new Exception("no init server");
                }
                // Starting from null works because += treats null as empty. For example, with
                // strDbName "x", bUserMaster false and scripts "A" and "B", the batch is "USE
                // [x]\nA\nB".
                String SqlString =null;
                if (bUserMaster)
                {
                    SqlString += "USE [master]";
                }
                else
                {
                    SqlString += "USE [" + strDbName.Replace("]", "]]") + "]";
                }
                // The scripts are joined with newlines and sent as one SqlCommand. GO is
                // interpreted only by client tools, so a script containing GO is sent to the
                // server unchanged.
                int c = m_lStrSqlScript.Count;
                int index;
                for (index = 0; index < c; index++)
                {
                    SqlString += "\n";
                    SqlString += m_lStrSqlScript[index];
                }
                // Scripts queued through AddSqlScript reach the server exactly as added, with no
                // escaping.
                SqlCommand command = new SqlCommand(SqlString, m_server);
                SqlDataReader reader = command.ExecuteReader();
                reader.Close();
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("ExecSqlScript: " + ex.Message);
                r = 1;
            }
            return r;
        }

        /// <summary>
        /// Appends a script to the queue used by ExecSqlScript and returns the new queue length.
        /// With bClear true the queue is emptied first, so the first script of a new run should be
        /// added with bClear true and later ones with false.
        /// </summary>
        public int AddSqlScript(String StrSqlScript, bool bClear)
        {
            int count = -1;
            try
            {
                // For example, AddSqlScript(s1, true) returns 1 and AddSqlScript(s2, false) then
                // returns 2.
                if (bClear)
                {
                    m_lStrSqlScript.Clear();
                }
                m_lStrSqlScript.Add(StrSqlScript);
                count = m_lStrSqlScript.Count;
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("AddSqlScript: " + ex.Message);
                count = -1;
            }
            return count;
        }

        /// <summary>
        /// Attaches a database from the paths queued by AddAttachFilePath. Returns 0 when the
        /// CREATE ... FOR ATTACH completes, and 1 when not connected, when fewer than two paths are
        /// queued, or when the server rejects the files. The path list is kept afterwards.
        /// </summary>
        public Int32  AttachDataBase(String strDbName)
        {
            int r = 0;
            try
            {
                if (m_server == null || m_server.State != ConnectionState.Open)
                {
                    throw new Exception("no init server");
                }
                // At least two files are required, so a single-file attach is refused here before
                // anything is sent.
                if (m_lStrAttachFilePath.Count < 2)
                {
                    throw new Exception("Attach Files number < 2");
                }
                // USE [master] and CREATE DATABASE go in one batch. The database name is
                // bracket-escaped, and each path is quote-escaped inside N'...'.
                String strSql = "USE [master] CREATE DATABASE [" + strDbName.Replace("]", "]]") + "] ON ";
                int c = m_lStrAttachFilePath.Count;
                int index;
                for (index = 0; index < c; index++)
                {
                    strSql += " ( FILENAME = N'" + m_lStrAttachFilePath[index].Replace("'", "''") + "' )";
                    if (index != c - 1)
                    {
                        strSql += ',';
                    }
                }
                // For example, paths a.mdf and a.ldf produce "... ON  ( FILENAME = N'a.mdf' ), (
                // FILENAME = N'a.ldf' ) FOR ATTACH". A comma follows every entry except the last.
                strSql += " FOR ATTACH";
                SqlCommand command = new SqlCommand(strSql, m_server);
                SqlDataReader reader = command.ExecuteReader();
                reader.Close();
            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("AttachDataBase: " + ex.Message);
                r = 1;
            }
            return r;
        }
        /// <summary>
        /// Queues a file path for AttachDataBase and returns the new count. Passing bClear true on
        /// the first path starts a fresh list, so paths from an earlier attach are not reused.
        /// </summary>
        public int AddAttachFilePath(String strFilePath, bool bClear)
        {
            int count = -1;
            try
            {
                // For example, AddAttachFilePath(mdf, true) returns 1 and AddAttachFilePath(ldf,
                // false) returns 2, which meets AttachDataBase's minimum of two paths.
                if (bClear)
                {
                    m_lStrAttachFilePath.Clear();
                }
                m_lStrAttachFilePath.Add(strFilePath);
                count = m_lStrAttachFilePath.Count;

            }
            catch (Exception ex)
            {
                CRenvaZaLog.WriteLogFile("AddAttachFilePath: " + ex.Message);
                count = -1;
            }
            return count;
        }
#endregion //DB
    }
}
