/*
 * Wraps one SMO Database given through Attach: it translates the recovery model to and from
 * RecoverMode and lists the paths of the database's files. Until Attach is called, each member
 * returns an empty or default result instead of failing.
 */
using System.Collections.Generic;

using EUSMOInterface;
using Microsoft.SqlServer.Management.Smo;

namespace SMO2005
{
     public class CEUSMO2005DataBase : IEUSMODataBase  
    {
         public string Name 
         {
             get 
             {
                 if ( null != m_smoDataBase ) 
                 {
                     return m_smoDataBase.Name;
                 }
                 // An empty name means no database is attached.
                 return string.Empty;
             }
         }
         /// <summary>
         /// Any SMO recovery model outside the three known ones reads as FullRecover; NONERecover is
         /// returned only when no database is attached.
         /// </summary>
         public RecoverMode RecoverMode 
         {
             get 
             {
                 if ( null != m_smoDataBase ) 
                 {
                     // Example: a database in BulkLogged reads as LogRecover, and setting
                     // LogRecover writes BulkLogged back.
                     switch ( m_smoDataBase.DatabaseOptions.RecoveryModel )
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
             // Other values, including None, are ignored and leave the model unchanged; the change
             // is saved to the server by Alter.
             set 
             {
                 if ( null != m_smoDataBase ) 
                 {
                     switch ( value )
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
                     m_smoDataBase.Alter();
                 }
             }
         }

        /// <summary>
        /// Data files of every file group come first, then the log files, each as its physical path
        /// on the server.
        /// </summary>
        public List<string> getDBFiles()
        {
            List<string> ret = new List<string>();
            if (null != m_smoDataBase)
            {
                // Example: a database with one primary data file and one log file gives two
                // entries, with the data file path first.
                for (int i = 0; i < m_smoDataBase.FileGroups.Count; ++i)
                {
                    for (int n = 0; n < m_smoDataBase.FileGroups[i].Files.Count; ++n)
                    {
                        ret.Add(m_smoDataBase.FileGroups[i].Files[n].FileName);
                    }
                }
                for (int i = 0; i < m_smoDataBase.LogFiles.Count; ++i)
                {
                    ret.Add(m_smoDataBase.LogFiles[i].FileName);
                }
            }
            return ret;
        }
         /// <summary>
         /// The argument must be an SMO Database or the cast throws; passing null returns the
         /// wrapper to its unattached state.
         /// </summary>
         public void Attach( object smoDatabase ) 
         {
             m_smoDataBase = ( Database )smoDatabase;
         }
         /// <summary>
         /// Null until Attach; every member checks it before it touches SMO.
         /// </summary>
         private Database m_smoDataBase;
    }
}
