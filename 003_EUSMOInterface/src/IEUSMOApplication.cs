/*
 * Entry point that hands out backup, restore and instance objects and lists database names.
 */
using System.Collections.Generic;
using System.Data.SqlClient;

namespace EUSMOInterface
{
    public interface IEUSMOApplication
    {
        IEUSMOBackup GetBackup();
        IEUSMORestroe GetRestroe();
        IEUSMOInstance GetInstance();
        List<string> EnumDataBases();      
    }
}
