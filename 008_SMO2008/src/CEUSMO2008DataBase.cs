/*
 * Wraps one SMO Database so callers can read its name, read or change its recovery model, and list
 * its physical files through IEUSMODataBase. Nothing works until Attach hands in the SMO object.
 * Before that, each member returns an empty or neutral value instead of throwing.
 */
using System.Collections.Generic;
using Microsoft.SqlServer.Management.Smo;
using EUSMOInterface;

namespace SMO2008
{
    class CEUSMO2008DataBase : IEUSMODataBase
    {
        /// <summary>
        /// Set only by Attach, and every member checks it for null before use.
        /// </summary>
        Database m_smoDataBase;

        #region IEUSMODataBase 成员

        public string Name
        {
            get 
            {
                if (m_smoDataBase != null)
                {
                    return m_smoDataBase.Name;
                }
                // An unattached wrapper reports an empty name rather than null.
                return string.Empty;
            }
        }

        /// <summary>
        /// Any SMO recovery model not listed is reported as FullRecover; NONERecover is returned only
        /// when no database is attached.
        /// </summary>
        public RecoverMode RecoverMode
        {
            get
            {
                CEULogFile.OutPutDebug("get data base RecoverMode");
                if (m_smoDataBase != null)
                {
                    switch (m_smoDataBase.DatabaseOptions.RecoveryModel)
                    {
                        case RecoveryModel.Full:
                            return RecoverMode.FullRecover;
                        case RecoveryModel.Simple:
                            return RecoverMode.Simple;
                        case RecoveryModel.BulkLogged:
                            return RecoverMode.LogRecover;
                        default:
                            return RecoverMode.FullRecover;
                    }
                }
                return RecoverMode.NONERecover;
            }
            // Values outside Simple, Full and BulkLogged are ignored. Alter saves the model to the
            // server.
            set
            {
                if (m_smoDataBase != null)
                { 
                    switch (value)
                    {
                        case RecoverMode.Simple:
                            m_smoDataBase.DatabaseOptions.RecoveryModel = RecoveryModel.Simple; 
                            break;
                        case RecoverMode.FullRecover:
                            m_smoDataBase.DatabaseOptions.RecoveryModel = RecoveryModel.Full; 
                            break;
                        case RecoverMode.LogRecover:
                            m_smoDataBase.DatabaseOptions.RecoveryModel = RecoveryModel.BulkLogged; 
                            break;
                    }
                    // Alter runs even when value matched no case, so the unchanged options are
                    // still sent back to the server.
                    m_smoDataBase.Alter();
                }
            }
        }

        /// <summary>
        /// Returns the data files of every file group first, then the log files, as physical paths.
        /// An unattached wrapper yields an empty list. Instance code reads this list before
        /// detaching a database, so the files can afterwards be deleted or attached again.
        /// </summary>
        public List<string> getDBFiles()
        {
            List<string> listFiles = new List<string>();
            if (m_smoDataBase != null)
            {
                // File groups are walked by index, so a database with only the primary group still
                // yields its primary data file here.
                for (int i = 0; i < m_smoDataBase.FileGroups.Count; i++)
                {
                    for (int j = 0; j < m_smoDataBase.FileGroups[i].Files.Count; j++)
                    {
                        listFiles.Add(m_smoDataBase.FileGroups[i].Files[j].FileName);
                    }
                }

                for (int i = 0; i < m_smoDataBase.LogFiles.Count; i++)
                {
                    listFiles.Add(m_smoDataBase.LogFiles[i].FileName);
                }
            }
            return listFiles;
        }

        #endregion

        #region local function

        public void Attach(object smoDatabase)
        {
            // The cast throws InvalidCastException for anything that is not an SMO Database, while
            // passing null leaves the wrapper unattached.
            m_smoDataBase = (Database)smoDatabase;
        }

        #endregion

    }
}
