// Command line of the Exchange stand-in's organisation store (see README):
//   ExchangeStandIn.exe create DOMAIN VERSION SERVER
//   ExchangeStandIn.exe adduser ACCOUNT "DISPLAY NAME" SMTP PASSWORD [ROLE ...]
using System;
using System.Linq;

namespace ExchangeStandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (string.IsNullOrEmpty(Organisation.Root))
            {
                Console.Error.WriteLine("set EXCHANGE_STANDIN_ROOT to the organisation's folder");
                return 2;
            }
            if (args.Length == 4 && args[0] == "create")
            {
                Organisation.Create(args[1], args[2], args[3]);
                return 0;
            }
            if (args.Length >= 5 && args[0] == "adduser" && Organisation.Open() != null)
            {
                Organisation.Open().AddUser(args[1], args[2], args[3], args[4], args.Skip(5).ToArray());
                return 0;
            }
            Console.Error.WriteLine("usage: create DOMAIN VERSION SERVER | adduser ACCOUNT DISPLAYNAME SMTP PASSWORD [ROLE ...]");
            return 2;
        }
    }
}
