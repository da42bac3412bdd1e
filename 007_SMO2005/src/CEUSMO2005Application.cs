/*
 * Hands out a new SMO-based backup, restore or instance wrapper on each call, and lists the names
 * of the SQL Server instances SMO can find.
 */
using System.Data;
using System.Collections.Generic;
using EUSMOInterface;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;

namespace SMO2005
{
     public class CEUSMO2005Application : IEUSMOApplication
    {
         public IEUSMOBackup GetBackup( ) 
         {
             return new CEUSMO2005Backup( );
         }
         public IEUSMORestroe GetRestroe( ) 
         {
             return new CEUSMO2005Restore( );
         }
         public IEUSMOInstance GetInstance( ) 
         {
             return new CEUSMO2005Instance( );
         }

         public List<string> EnumDataBases(  ) 
         {
            List<string> lstRet = new List<string>( );
            // The true argument limits SMO to local instances; each row's Name column becomes one
            // list entry, and an empty table gives an empty list.
            DataTable smoServerNames = SmoApplication.EnumAvailableSqlServers( true );
            foreach ( DataRow rowInstance in smoServerNames.Rows )
            {
                lstRet.Add( rowInstance[ "Name" ].ToString( ) );
            }
            return lstRet;
         }
    }
}
