// Stand-in for SQL Server: command line over the store in SQLSERVER_STANDIN_ROOT.
//   install <instance|.> <version 9.0|10.0|10.50|11.0> <sqlLogin> <password>
//   list
//   single-user <instance|.> on|off
using System;

namespace SqlServerStandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            try
            {
                string cmd = args.Length > 0 ? args[0] : "";
                if (cmd == "install" && args.Length == 5)
                {
                    var inst = SqlStore.Install(args[1], args[2], args[3], args[4]);
                    Console.WriteLine("installed {0} version {1}, data in {2}", inst.ServerName, inst.Version, inst.DataDirectory);
                    return 0;
                }
                if (cmd == "list")
                {
                    foreach (var inst in SqlStore.ListInstances())
                    {
                        Console.WriteLine("{0}\t{1}", inst.ServerName, inst.Version);
                        foreach (var db in inst.Snapshot().Databases)
                        {
                            Console.WriteLine("\t{0}\t{1}\t{2}", db.Name, db.Status, db.PrimaryFile().PhysicalName);
                        }
                    }
                    return 0;
                }
                if (cmd == "single-user" && args.Length == 3)
                {
                    // Single-user mode is turned on or off in the stored catalog of a running
                    // instance, whereas SQL Server enters it only when started with -m.
                    SqlStore.OpenInstance(args[1] == "." ? "." : ".\\" + args[1]).SetSingleUser(args[2] == "on");
                    return 0;
                }
                Console.Error.WriteLine("usage: SqlServerStandIn install <instance|.> <version> <sqlLogin> <password> | list | single-user <instance|.> on|off");
                return 2;
            }
            catch (SqlStoreException ex)
            {
                Console.Error.WriteLine("Msg {0}: {1}", ex.Number, ex.Message);
                return 1;
            }
        }
    }
}
