// Example caller of PSExchange (006): opens Exchange's management shell through PS, runs one
// command and prints each row of the result with the properties named in the filter.
//   PSExchangeExample.exe "Get-User" "Name|SamAccountName|WindowsEmailAddress"
using System;
using PSExchange;

namespace PSExchangeExample
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: PSExchangeExample COMMAND \"Property|Property|...\"");
                return 2;
            }
            PS ps = new PS();
            if (ps.Initialize("", "", "", "") != 0)
            {
                Console.Error.WriteLine("PS.Initialize failed (see eups.log)");
                return 1;
            }
            DataCollection rows = ps.RunCmd(args[0], args[1]);
            if (rows == null)
            {
                Console.Error.WriteLine("RunCmd failed (see eups.log)");
                ps.UnInitialize();
                return 1;
            }
            for (int i = 0; i < rows.Count(); i++)
                Console.WriteLine(rows.GetLine(i));
            ps.UnInitialize();
            return 0;
        }
    }
}
