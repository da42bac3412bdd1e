/*
 * One database: its name, its recovery mode, its file list, and a bind to an underlying database
 * object.
 */
using System.Collections.Generic;

namespace EUSMOInterface
{
    public interface IEUSMODataBase
    {
        string Name { get;}
        RecoverMode RecoverMode { get; set; }
        List<string> getDBFiles();
        void Attach(object smoDatabase);
    }
}
