// GalmeTo example: does the backup agent's part against the GalmeTo API only, so it builds
// unchanged against 004 (SMO) and 005 (SqlClient).
//   GalmeToExample INSTANCE [-U USER -P PASSWORD] [-d DATABASE -f BACKUPFILE]
// Without -U it logs in as the Windows user. It lists the databases with their sizes and files;
// with -d and -f it backs the database up to the file and restores it from there.
using System;
using GalmeTo;

namespace GalmeToExample
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 1 || args.Length % 2 == 0)
            {
                Console.Error.WriteLine("usage: GalmeToExample INSTANCE [-U USER -P PASSWORD] [-d DATABASE -f BACKUPFILE]");
                return 2;
            }
            string instance = args[0], user = null, password = "", dbName = null, bkFile = null;
            for (int i = 1; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "-U": user = args[i + 1]; break;
                    case "-P": password = args[i + 1]; break;
                    case "-d": dbName = args[i + 1]; break;
                    case "-f": bkFile = args[i + 1]; break;
                    default: Console.Error.WriteLine("unknown option " + args[i]); return 2;
                }
            }

            CRenvaZaInstance ins = new CRenvaZaInstance();
            int login = user == null ? ins.LoginWithWindowsUser(instance) : ins.LoginWithDBUser(instance, user, password);
            Console.WriteLine("login {0}: {1}", user ?? "(Windows user)", login);
            if (login != 0)
                return 1;

            CRenvaZaDatabase dbs = ins.EnumDataBases(false);
            if (dbs == null)
            {
                Console.Error.WriteLine("EnumDataBases failed");
                return 1;
            }
            for (int d = 0; d < dbs.GetDBsCount(); d++)
            {
                Console.WriteLine("{0}  size {1} MB{2}", dbs.GetDbName(d), dbs.GetDbSize(d), dbs.IsSystemDB(d) ? "  (system)" : "");
                for (int g = 0; g < dbs.GetFileGroupCount(d); g++)
                    for (int f = 0; f < dbs.GetFileGroupFilesCount(d, g); f++)
                        Console.WriteLine("    data {0}  {1}  {2} KB", dbs.GetDataFileLogicName(d, g, f), dbs.GetDataFilePath(d, g, f), dbs.GetDataFileSize(d, g, f));
                for (int l = 0; l < dbs.GetLogFilesCount(d); l++)
                    Console.WriteLine("    log  {0}  {1}  {2} KB", dbs.GetLogFileLogicName(d, l), dbs.GetLogFilePath(d, l), dbs.GetLogFileSize(d, l));
            }

            int ret = 0;
            if (dbName != null && bkFile != null)
            {
                int backup = ins.BackupDB(dbName, bkFile, false);
                Console.WriteLine("BackupDB {0} to {1}: {2}", dbName, bkFile, backup);
                int restore = backup == 0 ? ins.RestoreDataBase(dbName, bkFile) : -1;
                Console.WriteLine("RestoreDataBase {0} from {1}: {2}", dbName, bkFile, restore);
                ret = (backup == 0 && restore == 0) ? 0 : 1;
            }
            ins.Disconnect();
            return ret;
        }
    }
}
