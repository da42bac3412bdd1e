// Command line of the Exchange stand-in's organisation store (see README):
//   ExchangeStandIn.exe create DOMAIN VERSION SERVER
//   ExchangeStandIn.exe adduser ACCOUNT "DISPLAY NAME" SMTP PASSWORD [ROLE ...]
//   ExchangeStandIn.exe deliver ACCOUNT FOLDER\PATH MAIL.eml   (a received, unread mail)
//   ExchangeStandIn.exe serve PORT   (HTTPS UploadItems endpoint at https://localhost:PORT/ews/Exchange.asmx)
using System;
using System.IO;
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
            if (args.Length == 4 && args[0] == "deliver" && Organisation.Open() != null && Organisation.Open().FindUser(args[1]) != null)
            {
                StoreFolder folder = Mailboxes.MessageRoot(Organisation.Open().FindUser(args[1]));
                foreach (string name in args[2].Split('\\', '/'))
                    folder = Mailboxes.SubFolders(folder).First(f => string.Equals(f.DisplayName, name, StringComparison.OrdinalIgnoreCase));
                StoreItem mail = new StoreItem { ItemClass = "IPM.Note", Content = File.ReadAllBytes(args[3]) };
                ItemContent.ReadMime(mail);
                // Delivery here only stores the .eml bytes as an IPM.Note in the named folder,
                // with Flags set to 0 and Size set to the byte count; no transport, inbox rules or
                // recipient checks run, unlike delivery in Exchange.
                mail["Flags"] = "0";
                mail["Size"] = mail.Content.Length.ToString();
                Mailboxes.Save(mail, folder);
                return 0;
            }
            if (args.Length == 2 && args[0] == "serve")
            {
                UploadEndpoint endpoint = new UploadEndpoint(int.Parse(args[1]));
                Console.WriteLine("listening on https://localhost:{0}/ews/Exchange.asmx", endpoint.Port);
                System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
            Console.Error.WriteLine("usage: create DOMAIN VERSION SERVER | adduser ACCOUNT DISPLAYNAME SMTP PASSWORD [ROLE ...] | deliver ACCOUNT FOLDER MAIL.eml | serve PORT");
            return 2;
        }
    }
}
