/*
 * Keeps a list of SMO Database objects in the order they are added and answers index-based
 * questions about them as plain values: strings, ints, doubles, bools and one packed bit mask of
 * options. Callers walk the data by counts: first the database count, then for each database the
 * log-file count or the file-group count, then the files inside each group. Indexes are positions
 * in insertion order, so AddDBtoList has to run before any query, and HaveDBinServer turns a
 * database name back into such an index. Most accessors check every index they take and return a
 * sentinel (null, -1, false or 0) instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SqlServer.Management.Smo;

namespace GalmeTo
{
    public class CRenvaZaDatabase
    {
        /// <summary>
        /// Insertion order fixes every index the other methods use. Entries are never removed, so
        /// an index stays valid once handed out.
        /// </summary>
        private List<Database> m_listDBs = new List<Database>();
        /// <summary>
        /// Appends without checking for null or duplicates, so the new database's index equals the
        /// count before the call.
        /// </summary>
        public void AddDBtoList(Database db)
        {
            m_listDBs.Add(db);
        }
        public int GetDBsCount()
        {
            return m_listDBs.Count;
        }
        /// <summary>
        /// An out-of-range index returns null. For example, with 3 databases added, index 3 or -1
        /// gives null.
        /// </summary>
        public String GetDbName(int index)
        {
            String wstrRet = null;
            if (index < 0 || index >= m_listDBs.Count)
            {
                return wstrRet;
            }
            wstrRet = m_listDBs[index].Name;
            return wstrRet;
        }
        /// <summary>
        /// Has no range check. An invalid index lets the List indexer throw
        /// ArgumentOutOfRangeException to the caller.
        /// </summary>
        public bool IsSystemDB(int index)
        {
            return m_listDBs[index].IsSystemObject;
        }
        /// <summary>
        /// Has no range check either, so a bad index throws here as well.
        /// </summary>
        public String GetDBFsDirName(int index)
        {
            return m_listDBs[index].FilestreamDirectoryName;
        }
        /// <summary>
        /// Maps the SMO non-transacted FILESTREAM access setting to 0 for Off, 1 for ReadOnly and 2
        /// for Full. The result stays -1 if the value is none of these or if reading it throws.
        /// </summary>
        public int GetDBFsNonTransAccess(int index)
        {
            int iRet = -1;
            try
            {
                // The list access sits inside the try, so an invalid index is logged and yields -1
                // rather than escaping as an exception.
                FilestreamNonTransactedAccessType fsTranType = m_listDBs[index].FilestreamNonTransactedAccess;
                if(fsTranType == FilestreamNonTransactedAccessType.Off)
                {
                    iRet = 0;
                }
                else if (FilestreamNonTransactedAccessType.ReadOnly == fsTranType)
                {
                    iRet = 1;
                }
                else if (FilestreamNonTransactedAccessType.Full == fsTranType)
                {
                    iRet = 2;
                }
            }
            catch (Exception e)
            {
                // The full exception text goes to the log. The caller only sees the -1 result.
                CRenvaZaLog.WriteLogFile("GetDBFsNonTransAccess: " + e.ToString());
            }
            return iRet;
        }
        /// <summary>
        /// Builds a mask by OR-ing one dbOptEnums flag for each boolean option that is on, then
        /// adds exactly one flag from each of three multi-way settings: page verify, recovery model
        /// and user access. An out-of-range index returns 0 without touching SMO.
        /// </summary>
        public UInt64 GetDbOptions(int indexDB)
        {
            UInt64 dbOptions = 0;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return dbOptions;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AnsiNullDefault)
            {
                dbOptions |= (UInt64)dbOptEnums.eAnsiNullDefaultOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AnsiNullsEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eAnsiNullEnabled;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AnsiPaddingEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eAnsiPadEnabled;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AnsiWarningsEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eAnsiWarnEnabled;
            }
            if (m_listDBs[indexDB].DatabaseOptions.ArithmeticAbortEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eArithAbortEnabled;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AutoClose)
            {
                dbOptions |= (UInt64)dbOptEnums.eAutoCloseOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AutoCreateStatistics)
            {
                dbOptions |= (UInt64)dbOptEnums.eAutoCreateStatsOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AutoShrink)
            {
                dbOptions |= (UInt64)dbOptEnums.eAutoShrinkOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AutoUpdateStatistics)
            {
                dbOptions |= (UInt64)dbOptEnums.eAutoUpdateStatsOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.AutoUpdateStatisticsAsync)
            {
                dbOptions |= (UInt64)dbOptEnums.eAutoUpdateAsyncOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.BrokerEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eBrokerEnabled;
            }
            if (m_listDBs[indexDB].DatabaseOptions.CloseCursorsOnCommitEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eCloseCsrCommitOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.ConcatenateNullYieldsNull)
            {
                dbOptions |= (UInt64)dbOptEnums.eConcatNullOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.DatabaseOwnershipChaining)
            {
                dbOptions |= (UInt64)dbOptEnums.eDbOwnChainOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.DateCorrelationOptimization)
            {
                dbOptions |= (UInt64)dbOptEnums.eDateCorrelOptOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.IsParameterizationForced)
            {
                dbOptions |= (UInt64)dbOptEnums.eParamForced;
            }
            if (m_listDBs[indexDB].DatabaseOptions.LocalCursorsDefault)
            {
                dbOptions |= (UInt64)dbOptEnums.eLocalCsrDefaultOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.NumericRoundAbortEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eNumRoundAbortOn;
            }
            // Only Checksum and None are tested by name. Any other PageVerify value falls into the
            // torn-page flag.
            if (PageVerify.Checksum == m_listDBs[indexDB].DatabaseOptions.PageVerify)
            {
                dbOptions |= (UInt64)dbOptEnums.ePageVerifyChecksum;
            }
            else if(PageVerify.None == m_listDBs[indexDB].DatabaseOptions.PageVerify)
            {
                dbOptions |= (UInt64)dbOptEnums.ePageVerifyNone;
            }
            else
            {
                dbOptions |= (UInt64)dbOptEnums.ePageVerifyTornpage;
            }
            if (m_listDBs[indexDB].DatabaseOptions.QuotedIdentifiersEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eQuotedIdentifierOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.ReadOnly)
            {
                dbOptions |= (UInt64)dbOptEnums.eReadOnlyOn;
            }
            if (m_listDBs[indexDB].DatabaseOptions.RecursiveTriggersEnabled)
            {
                dbOptions |= (UInt64)dbOptEnums.eRecursiveTrigOn;
            }

            // Simple and BulkLogged are matched by name. Every other recovery model value is
            // reported with the full-recovery flag.
            if (RecoveryModel.Simple == m_listDBs[indexDB].DatabaseOptions.RecoveryModel)
            {
                dbOptions |= (UInt64)dbOptEnums.eRecoveryModeSimple;
            }
            else if (RecoveryModel.BulkLogged == m_listDBs[indexDB].DatabaseOptions.RecoveryModel)
            {
                dbOptions |= (UInt64)dbOptEnums.eRecoveryModeBulkLogged;
            }
            else
            {
                dbOptions |= (UInt64)dbOptEnums.eRecoveryModeFull;
            }

            // Multiple and Single are matched by name. Any other DatabaseUserAccess value gets the
            // restricted-user flag, so exactly one user-access flag is always set.
            if (DatabaseUserAccess.Multiple == m_listDBs[indexDB].DatabaseOptions.UserAccess)
            {
                dbOptions |= (UInt64)dbOptEnums.ePageVerifyMultiUser;
            }
            else if (DatabaseUserAccess.Single == m_listDBs[indexDB].DatabaseOptions.UserAccess)
            {
                dbOptions |= (UInt64)dbOptEnums.ePageVerifySingleUser;
            }
            else
            {
                dbOptions |= (UInt64)dbOptEnums.ePageVerifyRestrictUser;
            }
            return dbOptions;
        }
        /// <summary>
        /// Returns the SMO Size value unchanged, or -1 for an invalid index, so a negative result
        /// means the lookup failed.
        /// </summary>
        public double GetDbSize(int index)
        {
            double dbSize = -1;
            if (index < 0 || index >= m_listDBs.Count)
            {
                return dbSize;
            }
            dbSize = m_listDBs[index].Size;
            return dbSize;
        }
        /// <summary>
        /// Returns -1 for an invalid database index, which keeps it distinct from a real database
        /// with 0 log files.
        /// </summary>
        public int GetLogFilesCount(int index)
        {
            int wRet = -1;
            if (index < 0 || index >= m_listDBs.Count)
            {
                return wRet;
            }
            wRet = m_listDBs[index].LogFiles.Count;
            return wRet;
        }
        /// <summary>
        /// Checks the database index first, then the log-file index against that database's
        /// LogFiles. Either failing returns null. FileName is the physical file path.
        /// </summary>
        public String GetLogFilePath(int indexDB, int indexLogFile)
        {
            String wStrRet = null;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return wStrRet;
            }
            if (indexLogFile < 0 || indexLogFile >= m_listDBs[indexDB].LogFiles.Count)
            {
                return wStrRet;
            }
            wStrRet = m_listDBs[indexDB].LogFiles[indexLogFile].FileName;
            return wStrRet;
        }
        /// <summary>
        /// Uses the same two-step index check as GetLogFilePath but returns the file's Name, the
        /// logical name.
        /// </summary>
        public String GetLogFileLogicName(int indexDB, int indexLogFile)
        {
            String wStrRet = null;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return wStrRet;
            }
            if (indexLogFile < 0 || indexLogFile >= m_listDBs[indexDB].LogFiles.Count)
            {
                return wStrRet;
            }
            wStrRet = m_listDBs[indexDB].LogFiles[indexLogFile].Name;
            return wStrRet;
        }
        /// <summary>
        /// Returns -1 if either index is out of range, otherwise the SMO Size of that one log file.
        /// </summary>
        public double GetLogFileSize(int indexDB, int indexLogFile)
        {
            double dbSize = -1;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return dbSize;
            }
            if (indexLogFile < 0 || indexLogFile >= m_listDBs[indexDB].LogFiles.Count)
            {
                return dbSize;
            }
            dbSize = m_listDBs[indexDB].LogFiles[indexLogFile].Size;
            return dbSize;
        }
        /// <summary>
        /// Returns the SMO ID of the log file, or -1 when either index is out of range.
        /// </summary>
        public int GetLogFileID(int indexDB, int indexLogFile)
        {
            int iRet = -1;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return iRet;
            }
            if (indexLogFile < 0 || indexLogFile >= m_listDBs[indexDB].LogFiles.Count)
            {
                return iRet;
            }
            iRet = m_listDBs[indexDB].LogFiles[indexLogFile].ID;
            return iRet;
        }
        /// <summary>
        /// Returns -1 for an invalid database index, otherwise the number of file groups, which
        /// bounds indexFileGroup in the methods below.
        /// </summary>
        public int GetFileGroupCount(int index)
        {
            int wRet = -1;
            if (index < 0 || index >= m_listDBs.Count)
            {
                return wRet;
            }
            wRet = m_listDBs[index].FileGroups.Count;
            return wRet;
        }
        /// <summary>
        /// Returns -1 if either index is invalid. A valid group with no files returns 0.
        /// </summary>
        public int GetFileGroupFilesCount(int indexDB, int indexFileGroup)
        {
            int wRet = -1;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return wRet;
            }
            if (indexFileGroup < 0 || indexFileGroup >= m_listDBs[indexDB].FileGroups.Count)
            {
                return wRet;
            }
            wRet = m_listDBs[indexDB].FileGroups[indexFileGroup].Files.Count;
            return wRet;
        }
        /// <summary>
        /// Returns false for invalid indexes too, so false alone does not prove a valid,
        /// non-FILESTREAM group.
        /// </summary>
        public bool IsFileStreamFileGroup(int indexDB, int indexFileGroup)
        {
            bool isFileStream = false;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return isFileStream;
            }
            if (indexFileGroup < 0 || indexFileGroup >= m_listDBs[indexDB].FileGroups.Count)
            {
                return isFileStream;
            }
            isFileStream = m_listDBs[indexDB].FileGroups[indexFileGroup].IsFileStream;
            return isFileStream;
        }
        /// <summary>
        /// Uses a three-level lookup from database to file group to file. For example, (0, 1, 2)
        /// names the third file of the second group of the first database added. Any index out of
        /// range returns null.
        /// </summary>
        public String GetDataFilePath(int indexDB, int indexFileGroup, int indexDataFile)
        {
            String wStrRet = null;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return wStrRet;
            }
            if (indexFileGroup < 0 || indexFileGroup >= m_listDBs[indexDB].FileGroups.Count)
            {
                return wStrRet;
            }
            // The count is read once and both bounds are checked against it before the file is
            // indexed.
            int fileCount = m_listDBs[indexDB].FileGroups[indexFileGroup].Files.Count;
            if (indexDataFile < 0 || indexDataFile >= fileCount)
            {
                return wStrRet;
            }
            wStrRet = m_listDBs[indexDB].FileGroups[indexFileGroup].Files[indexDataFile].FileName;
            return wStrRet;
        }
        /// <summary>
        /// Uses the same three index checks as GetDataFilePath but returns the logical Name instead
        /// of the physical path.
        /// </summary>
        public String GetDataFileLogicName(int indexDB, int indexFileGroup, int indexDataFile)
        {
            String wStrRet = null;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return wStrRet;
            }
            if (indexFileGroup < 0 || indexFileGroup >= m_listDBs[indexDB].FileGroups.Count)
            {
                return wStrRet;
            }
            int fileCount = m_listDBs[indexDB].FileGroups[indexFileGroup].Files.Count;
            if (indexDataFile < 0 || indexDataFile >= fileCount)
            {
                return wStrRet;
            }
            wStrRet = m_listDBs[indexDB].FileGroups[indexFileGroup].Files[indexDataFile].Name;
            return wStrRet;
        }
        /// <summary>
        /// Returns -1 when any of the three indexes is out of range, otherwise that data file's SMO
        /// Size.
        /// </summary>
        public double GetDataFileSize(int indexDB, int indexFileGroup, int indexDataFile)
        {
            double dbSize = -1;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return dbSize;
            }
            if (indexFileGroup < 0 || indexFileGroup >= m_listDBs[indexDB].FileGroups.Count)
            {
                return dbSize;
            }
            int fileCount = m_listDBs[indexDB].FileGroups[indexFileGroup].Files.Count;
            if (indexDataFile < 0 || indexDataFile >= fileCount)
            {
                return dbSize;
            }
            dbSize = m_listDBs[indexDB].FileGroups[indexFileGroup].Files[indexDataFile].Size;
            return dbSize;
        }
        /// <summary>
        /// Returns -1 when any of the three indexes is out of range, otherwise the file's SMO ID.
        /// </summary>
        public int GetDataFileID(int indexDB, int indexFileGroup, int indexDataFile)
        {
            int iRet = -1;
            if (indexDB < 0 || indexDB >= m_listDBs.Count)
            {
                return iRet;
            }
            if (indexFileGroup < 0 || indexFileGroup >= m_listDBs[indexDB].FileGroups.Count)
            {
                return iRet;
            }
            int fileCount = m_listDBs[indexDB].FileGroups[indexFileGroup].Files.Count;
            if (indexDataFile < 0 || indexDataFile >= fileCount)
            {
                return iRet;
            }
            iRet = m_listDBs[indexDB].FileGroups[indexFileGroup].Files[indexDataFile].ID;
            return iRet;
        }

        /// <summary>
        /// Scans the list in insertion order and returns the index of the first database whose Name
        /// equals wStrDBName, or -1 if there is none. The == operator on strings is an ordinal,
        /// case-sensitive comparison. For example, with [master, Sales], "Sales" gives 1 and
        /// "sales" gives -1. If duplicates were added, the earliest one wins.
        /// </summary>
        public int HaveDBinServer(String wStrInsName, String wStrDBName)
        {
            int iRet = -1;
            int iDBCount = GetDBsCount();
            for (int iLoop = 0; iLoop < iDBCount; ++iLoop)
            {
                if (wStrDBName == m_listDBs[iLoop].Name)
                {
                    iRet = iLoop;
                    break;
                }
            }
            return iRet;
        }
    }
}
