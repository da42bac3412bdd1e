/*
 * Hands out the SQL Server 2008 backup, restore and instance objects behind the shared EUSMO
 * interfaces, and lists the SQL Server instance names visible from the local machine.
 */
using System;
using System.Collections.Generic;
using EUSMOInterface;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using System.Data;

namespace SMO2008
{
    public class CEUSMO2008Application : IEUSMOApplication
    {
        #region IEUSMOApplication 成员

        public IEUSMOBackup GetBackup()
        {
            try
            {
                CEULogFile.OutPutDebug("<<<smo2008 create backup command begin!>>>");
                CEUSMO2008Backup bk = new CEUSMO2008Backup();
                CEULogFile.OutPutDebug("<<<smo2008 create backup command end!>>>");
                return bk;
            }
            catch (Exception ex)
            {
                CEULogFile.OutPutDebug("<<<smo2008 create backup command failed>>>");
                // Only the inner exception is rethrown, so callers see the underlying cause rather
                // than the wrapper around it.
                throw ex.InnerException;
            }
        }

        public IEUSMORestroe GetRestroe()
        {
            return new CEUSMO2008Restore();
        }

        public IEUSMOInstance GetInstance()
        {
            return new CEUSMO2008Instance();
        }

        public List<string> EnumDataBases()
        {
            List<string> dbs = new List<string>();

            // Each returned row describes a SQL Server instance, not a database, and its Name
            // column holds the instance name that a login call would connect to.
            DataTable table = SmoApplication.EnumAvailableSqlServers(true /* Local machine only */);
            foreach (DataRow row in table.Rows)
            {
                dbs.Add(row["Name"].ToString());
            }
            return dbs;
        }
        #endregion
    }
}
