/*
 * Describes SQL Server databases as plain data: each database with its log files, its file groups
 * of data files and its option settings, gathered in CRenvaZaDatabase under integer keys. Calls
 * must run in order: Init, then AddDBtoList for keys 0, 1, 2 and so on, then queries. Each getter
 * that takes an index checks it against the count of the dictionary it reads and returns a failure
 * value (null, false, -1, or 0 for the options mask) instead of throwing. Nested getters check the
 * database first, then the file group or log file, then the data file, before reading a field.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
namespace GalmeTo
{
    #region BaseDataStructure
    /// <summary>
    /// One transaction log file of a database; the GetLogFile* getters read these fields by
    /// database index and log-file index.
    /// </summary>
    public class CEuDBLogFile
    {
        public string m_FileLogicName;
        public string m_FilePath;
        /// <summary>
        /// Returned unchanged by GetLogFileSize, which uses -1 when an index is out of range.
        /// </summary>
        public double m_dwFileSize;
        public int m_ID;
    }

    /// <summary>
    /// One data file inside a file group; the GetDataFile* getters read it through a database, file
    /// group and file index.
    /// </summary>
    public class CEuDBFile
    {
        public string m_strFilePath;
        public string m_FileLogicName;
        public double m_dwFileSize;
        public int m_ID;
    }

    /// <summary>
    /// m_Files must hold keys 0 to Count-1, because the getters test a file index against Count and
    /// then use it as a key. m_IsFileStream is returned by IsFileStreamFileGroup.
    /// </summary>
    public class CEuDBFileGroup
    {
        public Dictionary<int, CEuDBFile> m_Files;
        public bool m_IsFileStream;
    }

    /// <summary>
    /// GetDbOptions turns each bool here into one bit and each of the three ints into a two-bit
    /// code.
    /// </summary>
    public class CEuDatabaseOptions
    {//Options
        public bool m_AnsiNullDefault;
        public bool m_AnsiNullsEnabled;
        public bool m_AnsiPaddingEnabled;
        public bool m_AnsiWarningsEnabled;
        public bool m_ArithmeticAbortEnabled;
        public bool m_AutoClose;
        public bool m_AutoCreateStatistics;
        public bool m_AutoShrink;
        public bool m_AutoUpdateStatistics;
        public bool m_AutoUpdateStatisticsAsync;
        public bool m_BrokerEnabled;
        public bool m_CloseCursorsOnCommitEnabled;
        public bool m_ConcatenateNullYieldsNull;
        public bool m_DatabaseOwnershipChaining;
        public bool m_DateCorrelationOptimization;
        public bool m_IsParameterizationForced;
        public bool m_LocalCursorsDefault;
        public bool m_NumericRoundAbortEnabled;
        public bool m_QuotedIdentifiersEnabled;
        public bool m_ReadOnly;
        public bool m_RecursiveTriggersEnabled;
        /// <summary>
        /// Compared with the SMO PageVerify values Checksum and None in GetDbOptions; any other
        /// value gets code 11.
        /// </summary>
        public int m_PageVerify;
        /// <summary>
        /// Only the values 1 and 2 get their own codes in GetDbOptions; any other value, 0
        /// included, gets code 11 in bits 23 and 24.
        /// </summary>
        public int m_RecoveryModel;
        /// <summary>
        /// In GetDbOptions the values 0 and 2 get their own codes; any other value gets code 11 in
        /// bits 25 and 26.
        /// </summary>
        public int m_UserAccess;
    }

    /// <summary>
    /// m_LogFiles, m_FileGroups and m_DBOptions must be set before a getter reaches this database,
    /// since the getters read their Count or fields with no null test.
    /// </summary>
    public class CEuDatabase
    {
        public string m_strDbName;
        public bool m_IsSystemObject;
        /// <summary>
        /// Returned by GetDBFsDirName as stored.
        /// </summary>
        public string ms_strFilestreamDirectoryName;
        /// <summary>
        /// Returned by GetDBFsNonTransAccess, which uses -1 when the index is out of range.
        /// </summary>
        public int m_i32FsNonTransAccess;

        public double m_dwDBSize;
        //Log file
        public Dictionary<int, CEuDBLogFile> m_LogFiles;

        //FileGroups
        public Dictionary<int, CEuDBFileGroup> m_FileGroups;
        //Options
        public CEuDatabaseOptions m_DBOptions;

    }

    /// <summary>
    /// Holds the databases keyed by position and answers index-based queries about them; the other
    /// classes here carry only fields.
    /// </summary>
    public class CRenvaZaDatabase   // common base
    {
        /// <summary>
        /// Keys must run from 0 to Count-1 without gaps: each getter checks an index only against
        /// Count and then looks it up as a key, so a gap would raise KeyNotFoundException for an
        /// index that passes the check. Stays null until Init runs.
        /// </summary>
        public Dictionary<int, CEuDatabase> m_listDBs;

        /// <summary>
        /// Must run before AddDBtoList or any getter, as the constructor leaves m_listDBs null. A
        /// second call keeps the existing entries.
        /// </summary>
        public void Init()
        {
            if (m_listDBs == null)
            {
                m_listDBs = new Dictionary<int, CEuDatabase>();
            }
        }

        /// <summary>
        /// Uses the indexer setter, so a repeated index replaces the earlier database instead of
        /// throwing; to keep keys contiguous, add databases as 0, 1, 2 and so on.
        /// </summary>
        public void AddDBtoList(int index, CEuDatabase db)
        {
            m_listDBs[index] = db;
        }

        /// <summary>
        /// This count is the upper bound every database index check in this class compares against.
        /// </summary>
        public int GetDBsCount()
        {
            return m_listDBs.Count;
        }

        /// <summary>
        /// Returns null for an index outside 0 to Count-1; a stored null name looks the same to the
        /// caller.
        /// </summary>
        public string GetDbName(int index)
        {
            string strDBName = null;
            if (index >= 0 && index < m_listDBs.Count)
            {
                strDBName = m_listDBs[index].m_strDbName;
            }
            return strDBName;
        }

        /// <summary>
        /// Returns false for an out-of-range index, so false alone does not show the index was
        /// valid.
        /// </summary>
        public bool IsSystemDB(int index)
        {
            bool isSystemDB = false;
            if (index >= 0 && index < m_listDBs.Count)
            {
                isSystemDB = m_listDBs[index].m_IsSystemObject;
            }
            return isSystemDB;
        }

        public string GetDBFsDirName(int index)
        {
            string strFsDirName = null;
            if (index >= 0 && index < m_listDBs.Count)
            {
                strFsDirName = m_listDBs[index].ms_strFilestreamDirectoryName;
            }
            return strFsDirName;
        }

        /// <summary>
        /// Returns -1 when the index is out of range or when the read throws; the exception text
        /// goes to CRenvaZaLog.WriteLogFile and is not rethrown.
        /// </summary>
        public int GetDBFsNonTransAccess(int index)
        {
            int i32FsNonTransAccess = -1;
            try
            {
                if (index >= 0 && index < m_listDBs.Count)
                {
                    i32FsNonTransAccess = m_listDBs[index].m_i32FsNonTransAccess;
                }
            }
            catch (System.Exception excep)
            {
                CRenvaZaLog.WriteLogFile("GetDBFsNonTransAccess: " + excep.ToString());
            }

            return i32FsNonTransAccess;

        }

        /// <summary>
        /// Packs one database's options into a mask. Bits 0 to 17 and 20 to 22 are single flags in
        /// field order, bits 18-19 hold page verify, 23-24 recovery model and 25-26 user access.
        /// Each of those three codes is nonzero, so a valid index never yields 0 and 0 means the
        /// index was out of range. Example: AnsiNullsEnabled and ReadOnly set, page verify
        /// Checksum, recovery model 1, user access 0 gives 0x2 | 0x200000 | 0x40000 | 0x800000 |
        /// 0x2000000 = 0x2A40002.
        /// </summary>
        public UInt64 GetDbOptions(int indexDB)
        {
            // Stays 0 when the index is out of range.
            UInt64 dwOptionsMask = 0;
            if (indexDB >= 0 && indexDB < m_listDBs.Count)
            {
                if (m_listDBs[indexDB].m_DBOptions.m_AnsiNullDefault)
                {
                    dwOptionsMask |= 0x00000001;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_AnsiNullsEnabled)
                {
                    dwOptionsMask |= 0x00000002;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_AnsiPaddingEnabled)
                {
                    dwOptionsMask |= 0x00000004;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_AnsiWarningsEnabled)
                {
                    dwOptionsMask |= 0x00000008;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_ArithmeticAbortEnabled)
                {
                    dwOptionsMask |= 0x00000010;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_AutoClose)
                {
                    dwOptionsMask |= 0x00000020;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_AutoCreateStatistics)
                {
                    dwOptionsMask |= 0x00000040;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_AutoShrink)
                {
                    dwOptionsMask |= 0x00000080;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_AutoUpdateStatistics)
                {
                    dwOptionsMask |= 0x00000100;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_AutoUpdateStatisticsAsync)
                {
                    dwOptionsMask |= 0x00000200;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_BrokerEnabled)
                {
                    dwOptionsMask |= 0x00000400;
                }
               
                if (m_listDBs[indexDB].m_DBOptions.m_CloseCursorsOnCommitEnabled)
                {
                    dwOptionsMask |= 0x00000800;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_ConcatenateNullYieldsNull)
                {
                    dwOptionsMask |= 0x00001000;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_DatabaseOwnershipChaining)
                {
                    dwOptionsMask |= 0x00002000;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_DateCorrelationOptimization)
                {
                    dwOptionsMask |= 0x00004000;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_IsParameterizationForced)
                {
                    dwOptionsMask |= 0x00008000;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_LocalCursorsDefault)
                {
                    dwOptionsMask |= 0x00010000;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_NumericRoundAbortEnabled)
                {
                    dwOptionsMask |= 0x00020000;
                }
                
                // Bits 18 and 19 are skipped here; the page verify code below fills them.
                if (m_listDBs[indexDB].m_DBOptions.m_QuotedIdentifiersEnabled)
                {
                    dwOptionsMask |= 0x00100000;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_ReadOnly)
                {
                    dwOptionsMask |= 0x00200000;
                }
                if (m_listDBs[indexDB].m_DBOptions.m_RecursiveTriggersEnabled)
                {
                    dwOptionsMask |= 0x00400000;
                }
                
                // Page verify is stored as a two-bit code: 01 for checksum, 10 for none and 11 for
                // any other value (torn page detection), as ChangeDBAttribute reads it. The field is
                // never left at 00.
                if (m_listDBs[indexDB].m_DBOptions.m_PageVerify == (int)PageVerify.Checksum)
                {
                    dwOptionsMask |= 0x00040000;
                }
                else if (m_listDBs[indexDB].m_DBOptions.m_PageVerify == (int)PageVerify.None)
                {
                    dwOptionsMask |= 0x00080000;
                }
                else
                {
                    dwOptionsMask |= 0x000C0000;
                }

                // Recovery model code in bits 23-24: 1 gives 01, 2 gives 10, anything else 11, so
                // this field is never 00 either.
                if (m_listDBs[indexDB].m_DBOptions.m_RecoveryModel == 1)
                {
                    dwOptionsMask |= 0x00800000;
                }
                else if (m_listDBs[indexDB].m_DBOptions.m_RecoveryModel == 2)
                {
                    dwOptionsMask |= 0x01000000;
                }
                else
                {
                    dwOptionsMask |= 0x01800000;
                }

                // User access code in bits 25-26: 0 gives 01, 2 gives 10, anything else, 1
                // included, gives 11.
                if (m_listDBs[indexDB].m_DBOptions.m_UserAccess == 0)
                {
                    dwOptionsMask |= 0x02000000;
                }
                else if (m_listDBs[indexDB].m_DBOptions.m_UserAccess == 2)
                {
                    dwOptionsMask |= 0x04000000;
                }
                else
                {
                    dwOptionsMask |= 0x06000000;
                }

            }
            return dwOptionsMask;
        }


        /// <summary>
        /// Returns -1 for an out-of-range index; a stored size is returned unchanged.
        /// </summary>
        public double GetDbSize(int index)
        {
            double dDBSize = -1;
            if (index >= 0 && index < m_listDBs.Count)
            {
                dDBSize = m_listDBs[index].m_dwDBSize;
            }
            return dDBSize;
        }

        /// <summary>
        /// -1 marks an out-of-range database index, which keeps it apart from a database with no
        /// log files, where the result is 0.
        /// </summary>
        public int GetLogFilesCount(int index)
        {
            int countLogFile = -1;
            if (index >= 0 && index < m_listDBs.Count)
            {
                countLogFile = m_listDBs[index].m_LogFiles.Count;
            }
            return countLogFile;
        }

        /// <summary>
        /// Both indices are checked: the database against the list count and the log file against
        /// that database's m_LogFiles.Count; either failing gives null. Log files must be keyed 0
        /// to Count-1 like the list.
        /// </summary>
        public string GetLogFilePath(int indexDB, int indexLogFile)
        {
            string strLogFilePath = null;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexLogFile >= 0 && indexLogFile < m_listDBs[indexDB].m_LogFiles.Count)
            {
                strLogFilePath = m_listDBs[indexDB].m_LogFiles[indexLogFile].m_FilePath;
            }
            return strLogFilePath;
        }

        public string GetLogFileLogicName(int indexDB, int indexLogFile)
        {
            string strLogicFileName = null;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexLogFile >= 0 && indexLogFile < m_listDBs[indexDB].m_LogFiles.Count)
            {
                strLogicFileName = m_listDBs[indexDB].m_LogFiles[indexLogFile].m_FileLogicName;
            }
            return strLogicFileName;
        }

        /// <summary>
        /// Same two checks as GetLogFilePath; -1 means either index was out of range.
        /// </summary>
        public double GetLogFileSize(int indexDB, int indexLogFile)
        {
            double dFileSize = -1;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexLogFile >= 0 && indexLogFile < m_listDBs[indexDB].m_LogFiles.Count)
            {
                dFileSize = m_listDBs[indexDB].m_LogFiles[indexLogFile].m_dwFileSize;
            }
            return dFileSize;
        }

        /// <summary>
        /// -1 when either index is out of range.
        /// </summary>
        public int GetLogFileID(int indexDB, int indexLogFile)
        {
            int logFileID = -1;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexLogFile >= 0 && indexLogFile < m_listDBs[indexDB].m_LogFiles.Count)
            {
                logFileID = m_listDBs[indexDB].m_LogFiles[indexLogFile].m_ID;
            }
            return logFileID;
        }

        /// <summary>
        /// -1 for a bad database index, 0 for a database with no file groups.
        /// </summary>
        public int GetFileGroupCount(int index)
        {
            int fileGroupsCount = -1;
            if (index >= 0 && index < m_listDBs.Count)
            {
                fileGroupsCount = m_listDBs[index].m_FileGroups.Count;
            }
            return fileGroupsCount;
        }

        /// <summary>
        /// -1 when either index fails; the file group's m_Files must be non-null.
        /// </summary>
        public int GetFileGroupFilesCount(int indexDB, int indexFileGroup)
        {
            int fileGroupFilesCount = -1;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexFileGroup >= 0 && indexFileGroup < m_listDBs[indexDB].m_FileGroups.Count)
            {
                fileGroupFilesCount = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files.Count;
            }
            return fileGroupFilesCount;

        }

        /// <summary>
        /// false covers both a bad index and a file group that is not FILESTREAM.
        /// </summary>
        public bool IsFileStreamFileGroup(int indexDB, int indexFileGroup)
        {
            bool bIsFileStream = false;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexFileGroup >= 0 && indexFileGroup < m_listDBs[indexDB].m_FileGroups.Count)
            {
                bIsFileStream = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_IsFileStream;
            }
            return bIsFileStream;
        }

        /// <summary>
        /// Checks three levels in turn: database against the list, file group against that
        /// database's groups, then file against the group's m_Files.Count; null if any fails.
        /// Example: with 2 file groups, indexFileGroup 2 fails the second check and the file index
        /// is never looked at.
        /// </summary>
        public string GetDataFilePath(int indexDB, int indexFileGroup, int indexDataFile)
        {
            string strDataPathName = null;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexFileGroup >= 0 && indexFileGroup < m_listDBs[indexDB].m_FileGroups.Count)
            {
                int countDataFiles = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files.Count;
                if (indexDataFile >= 0 && indexDataFile < countDataFiles)
                {
                    strDataPathName = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files[indexDataFile].m_strFilePath;
                }
            }
            return strDataPathName;
        }

        public string GetDataFileLogicName(int indexDB, int indexFileGroup, int indexDataFile)
        {
            string strDataFileLogicName = null;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexFileGroup >= 0 && indexFileGroup < m_listDBs[indexDB].m_FileGroups.Count)
            {
                int countDataFiles = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files.Count;
                if (indexDataFile >= 0 && indexDataFile < countDataFiles)
                {
                    strDataFileLogicName = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files[indexDataFile].m_FileLogicName;
                }
            }
            return strDataFileLogicName;
        }

        /// <summary>
        /// Same three checks as GetDataFilePath, with -1 as the failure value.
        /// </summary>
        public double GetDataFileSize(int indexDB, int indexFileGroup, int indexDataFile)
        {
            double dwFileSize = -1;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexFileGroup >= 0 && indexFileGroup < m_listDBs[indexDB].m_FileGroups.Count)
            {
                int countDataFiles = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files.Count;
                if (indexDataFile >= 0 && indexDataFile < countDataFiles)
                {
                    dwFileSize = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files[indexDataFile].m_dwFileSize;
                }
            }
            return dwFileSize;
        }

        /// <summary>
        /// -1 when any of the three indices is out of range.
        /// </summary>
        public int GetDataFileID(int indexDB, int indexFileGroup, int indexDataFile)
        {
            int dataFileID = -1;
            if (indexDB >= 0 && indexDB < m_listDBs.Count && indexFileGroup >= 0 && indexFileGroup < m_listDBs[indexDB].m_FileGroups.Count)
            {
                int countDataFiles = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files.Count;
                if (indexDataFile >= 0 && indexDataFile < countDataFiles)
                {
                    dataFileID = m_listDBs[indexDB].m_FileGroups[indexFileGroup].m_Files[indexDataFile].m_ID;
                }
            }
            return dataFileID;
        }

        /// <summary>
        /// Scans keys 0 to Count-1 in order and returns the first key whose name equals wStrDBName,
        /// or -1 if none does. The == comparison on strings is ordinal and case-sensitive, so
        /// "Sales" does not match "sales".
        /// </summary>
        public int HaveDBinServer(string wStrInsName, string wStrDBName)
        {
            int foundIndex = -1;
            int dbsCount = GetDBsCount();
            for (int i = 0; i < dbsCount; i++)
            {
                if (wStrDBName == m_listDBs[i].m_strDbName)
                {
                    foundIndex = i;
                    break;
                }
            }
            return foundIndex;
        }

        /// <summary>
        /// Leaves m_listDBs null; Init must run before the object is used.
        /// </summary>
        public CRenvaZaDatabase() { }
    }
    #endregion

}
