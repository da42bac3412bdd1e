// Example caller of MelraRen (001), doing what the backup agent does through COM:
//   MelraRenExample.exe backup  SERVER DOMAIN USER PASSWORD MAILBOX DIR
//     lists the mailbox's folders and message subjects and saves each message's content to
//     DIR\<folder>\...\<number>.<item class>
//   MelraRenExample.exe restore SERVER DOMAIN USER PASSWORD MAILBOX DIR FOLDER
//     creates FOLDER under the mailbox root and restores the saved tree into it with CreateEmail.
// DOMAIN, USER and PASSWORD given as "" connect with the current user's credentials.
using System;
using System.IO;
using System.Linq;
using MelraRen;

namespace MelraRenExample
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 7 || (args[0] != "backup" && args[0] != "restore") || (args[0] == "restore" && args.Length < 8))
            {
                Console.Error.WriteLine("usage: backup SERVER DOMAIN USER PASSWORD MAILBOX DIR | restore SERVER DOMAIN USER PASSWORD MAILBOX DIR FOLDER");
                return 2;
            }
            IAlvaNoExchange exchange = new CAlvaNoExchange();
            long ret = exchange.Connect(args[1], args[2], args[3], args[4], true);
            Console.WriteLine("Connect: {0}", ret);
            if (ret != 0)
                return 1;
            IAlvaNoMailbox mailbox = exchange.OpenMailBox(args[5]);
            if (mailbox == null)
            {
                Console.WriteLine("OpenMailBox {0} failed", args[5]);
                return 1;
            }
            if (args[0] == "restore")
            {
                Restore(mailbox, args[6], args[7], "");
                return 0;
            }
            for (long i = 0; i < mailbox.FolderCount(); i++)
                Backup(mailbox.GetFolder(i), args[6], "");
            // UnInitialize releases what the walk above loaded.
            mailbox.UnInitialize();
            return 0;
        }

        static void Backup(IAlvaNoFolder folder, string dir, string indent)
        {
            folder.Initialize();
            string name = folder.GetAttribute("name");
            Console.WriteLine("{0}{1} [{2}]", indent, name, folder.GetAttribute("class"));
            string path = Path.Combine(dir, name);
            for (long i = 0; i < folder.EmailCount(); i++)
            {
                IAlvaNoEmail message = folder.GetEmail(i);
                message.Initialize();
                Console.WriteLine("{0}  - {1} ({2})", indent, message.GetAttribute("subject"), message.GetAttribute("class"));
                byte[] content = message.GetContent();
                if (content == null)
                    continue;
                Directory.CreateDirectory(path);
                File.WriteAllBytes(Path.Combine(path, string.Format("{0:D4}.{1}", i, message.GetAttribute("class"))), content);
            }
            for (long i = 0; i < folder.FolderCount(); i++)
                Backup(folder.GetFolder(i), path, indent + "  ");
        }

        static void Restore(IAlvaNoFolder parent, string dir, string name, string indent)
        {
            string[] files = Directory.GetFiles(dir).OrderBy(f => f).ToArray();
            string folderClass = files.Length == 0 ? "" : ItemClass(files[0]).Replace("IPM.", "IPF.");
            IAlvaNoFolder folder = parent.Createfolder(name, folderClass);
            if (folder == null)
            {
                Console.WriteLine("{0}Createfolder {1} failed", indent, name);
                return;
            }
            folder.Initialize();
            Console.WriteLine("{0}{1} [{2}]", indent, name, folder.GetAttribute("class"));
            foreach (string file in files)
            {
                IAlvaNoEmail message = folder.CreateEmail(ItemClass(file), File.ReadAllBytes(file));
                Console.WriteLine("{0}  {1} {2}", indent, message == null ? "failed:" : "restored:", message == null ? file : message.GetAttribute("subject"));
            }
            foreach (string sub in Directory.GetDirectories(dir).OrderBy(d => d))
                Restore(folder, sub, Path.GetFileName(sub), indent + "  ");
        }

        /// <summary>"0003.IPM.Task" holds an IPM.Task.</summary>
        static string ItemClass(string file)
        {
            string name = Path.GetFileName(file);
            return name.Substring(name.IndexOf('.') + 1);
        }
    }
}
