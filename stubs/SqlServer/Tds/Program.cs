// Stand-in for SQL Server: the TDS front's program. Serves one instance of the store (under the
// folder named by SQLSERVER_STANDIN_ROOT) on a loopback port until stdin closes or Ctrl+C.
//   SqlServerTds [--instance NAME] [--port N]       (or env SQLSERVER_STANDIN_TDS_PORT; 0 = any free port)
using System;
using System.Threading;

namespace SqlServerTds
{
    static class Program
    {
        static int Main(string[] args)
        {
            string instance = ".";
            string port = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_TDS_PORT") ?? "1433";
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--instance") instance = args[i + 1];
                else if (args[i] == "--port") port = args[i + 1];
                else { Console.Error.WriteLine("usage: SqlServerTds [--instance NAME] [--port N]"); return 2; }
            }
            TdsListener listener;
            try
            {
                listener = new TdsListener(instance);
                listener.Start(int.Parse(port));
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine("SqlServerTds: " + ex.Message);
                return 1;
            }
            Console.WriteLine("listening on 127.0.0.1,{0} for instance {1}", listener.Port, instance);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
