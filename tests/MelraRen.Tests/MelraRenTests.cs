using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using ExchangeStandIn;
using MelraRen;
using Xunit;

// The organisation's folder is named by a process-wide environment variable.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MelraRen.Tests
{
    public class MelraRenTests : IDisposable
    {
        /// <summary>
        /// The headers mix a quoted display name, a bare address and several recipients, and the
        /// Date header has a +0100 offset, so the expected submit time is one hour earlier. The
        /// paging test edits the subject text to tell its copies apart.
        /// </summary>
        const string Mail = "From: \"Alice Example\" <alice@example.com>\r\nTo: John Smith <john.smith@contoso.local>, bob@example.com\r\n" +
            "Cc: carol@example.com\r\nSubject: Quarterly report\r\nDate: Mon, 14 Dec 2026 09:30:00 +0100\r\nMIME-Version: 1.0\r\n" +
            "Content-Type: text/plain; charset=\"us-ascii\"\r\n\r\nHello John,\r\nsee you.\r\n";

        /// <summary>A fresh organisation in a temp folder: an impersonating backup account, a mailbox user and the OS user.</summary>
        static CAlvaNoExchange Organisation(bool connect = true)
        {
            // A new GUID-named root for each call keeps each test's organisation apart from every
            // other one.
            Environment.SetEnvironmentVariable("EXCHANGE_STANDIN_ROOT", Path.Combine(Path.GetTempPath(), "melraren-" + Guid.NewGuid().ToString("N")));
            ExchangeStandIn.Organisation org = ExchangeStandIn.Organisation.Create("contoso.local", "2010", "localhost");
            // Only the backup account and the OS user get the impersonation role; the mailbox user
            // gets none, and a later test relies on that.
            org.AddUser("backup", "Backup Operator", "backup@contoso.local", "P@ss1", "ApplicationImpersonation");
            org.AddUser("jsmith", "John Smith", "john.smith@contoso.local", "pw2");
            // The OS user has an address here; one test clears it to see how a bare account name
            // is resolved.
            org.AddUser(Environment.UserName, "Local Operator", Environment.UserName + "@contoso.local", "pw3", "ApplicationImpersonation");
            CAlvaNoExchange exchange = new CAlvaNoExchange();
            // When connect is false, the test calls Connect itself with other arguments or another
            // endpoint.
            if (connect)
                Assert.Equal(0, exchange.Connect("localhost", "CONTOSO", "backup", "P@ss1", false));
            return exchange;
        }

        /// <summary>
        /// xUnit calls Dispose after each test, and the variable then still names that test's root.
        /// </summary>
        public void Dispose()
        {
            string root = Environment.GetEnvironmentVariable("EXCHANGE_STANDIN_ROOT");
            if (root != null && Directory.Exists(root))
                Directory.Delete(root, true);
        }

        static IAlvaNoFolder Folder(IAlvaNoMailbox box, string path)
        {
            IAlvaNoFolder folder;
            // GetFolder3 returns 0 on success; the folder is initialised before it is returned,
            // because callers list its contents or create items in it next.
            Assert.Equal(0, box.GetFolder3(path, out folder));
            folder.Initialize();
            return folder;
        }

        /// <summary>The folder's first item as a new login reads it from the store.</summary>
        static IAlvaNoEmail Stored(CAlvaNoExchange exchange, string folder)
        {
            // The mailbox is opened again, so item 0 is read back from the store, and Initialize
            // loads its attributes before they are read.
            IAlvaNoEmail item = Folder(exchange.OpenMailBox("jsmith"), folder).GetEmail(0);
            item.Initialize();
            return item;
        }

        static string Text(byte[] content) { return Encoding.UTF8.GetString(content); }

        [Fact]
        public void ConnectChecksCredentialsAndTraces()
        {
            CAlvaNoExchange exchange = Organisation(false);
            string log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "alvano.log");
            // Only the text written after this length is searched, so log lines from earlier runs
            // cannot satisfy the check.
            long before = File.Exists(log) ? new FileInfo(log).Length : 0;
            Assert.Equal(0, exchange.Connect("localhost", "CONTOSO", "backup", "P@ss1", true));
            Assert.Contains("trace log: EwsRequest", File.ReadAllText(log).Substring((int)before));
            // A wrong password and an unknown host each give -1.
            Assert.Equal(-1, exchange.Connect("localhost", "CONTOSO", "backup", "wrong", false));
            Assert.Equal(-1, exchange.Connect("otherhost", "CONTOSO", "backup", "P@ss1", false));
            // A call with every argument empty is expected to return 0.
            Assert.Equal(0, exchange.Connect("", "", "", "", false));
        }

        [Fact]
        public void OpenMailBoxByAddressDisplayNameAndAccount()
        {
            CAlvaNoExchange exchange = Organisation();
            // The SMTP address, the display name and the account name must all resolve to the same
            // mailbox, which has ten folders with Inbox first.
            foreach (string name in new[] { "john.smith@contoso.local", "John Smith", "jsmith" })
            {
                IAlvaNoMailbox box = exchange.OpenMailBox(name);
                Assert.NotNull(box);
                Assert.Equal(10, box.FolderCount());
                Assert.Equal("Inbox", box.GetFolder(0).GetAttribute("name"));
            }
            Assert.Null(exchange.OpenMailBox("nobody@contoso.local"));
            // An account name stays bare when the current user has no address to take a domain from.
            ExchangeStandIn.Organisation org = ExchangeStandIn.Organisation.Open();
            // The current user's address is cleared and saved, and then CServiceImperson's private
            // static field named domain is set back to null by reflection, so a value set earlier
            // in the process is not reused. The account name must still open the mailbox.
            org.Users.Find(u => u.AccountName == Environment.UserName).SmtpAddress = null;
            org.Save();
            typeof(CServiceImperson).GetField("domain", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
            Assert.NotNull(exchange.OpenMailBox("jsmith"));
        }

        [Fact]
        public void MailboxWithoutImpersonationRightsCannotBeOpened()
        {
            CAlvaNoExchange exchange = Organisation();
            // The mailbox user lacks the impersonation role, so Connect fails and the next open
            // gives null.
            Assert.Equal(-1, exchange.Connect("localhost", "CONTOSO", "jsmith", "pw2", false));
            Assert.Null(exchange.OpenMailBox("backup@contoso.local"));
        }

        [Fact]
        public void FoldersAndMessagesArePagedPastFifty()
        {
            CAlvaNoExchange exchange = Organisation();
            IAlvaNoFolder inbox = Folder(exchange.OpenMailBox("jsmith"), @"jsmith\Inbox");
            IAlvaNoFolder big = inbox.Createfolder("Big", "");
            big.Initialize();
            // Fifty-five is more than fifty, so both folders and messages have to be read over
            // more than one page.
            for (int i = 0; i < 55; i++)
            {
                Assert.NotNull(big.Createfolder("Sub" + i, ""));
                Assert.NotNull(big.CreateEmail("IPM.Note", Encoding.ASCII.GetBytes(Mail.Replace("Quarterly report", "Mail " + i))));
            }
            IAlvaNoFolder again = Folder(exchange.OpenMailBox("jsmith"), @"jsmith\Inbox\Big");
            Assert.Equal(55, again.FolderCount());
            Assert.Equal(55, again.EmailCount());
            // Index 54, the last item, lies past the first fifty, so it is only found if the later
            // pages were read.
            Assert.Equal("Sub54", again.GetFolder(54).GetAttribute("name"));
            again.GetEmail(54).Initialize();
            Assert.Equal("Mail 54", again.GetEmail(54).GetAttribute("subject"));
            // One past the last index gives null.
            Assert.Null(again.GetEmail(55));
            again.UnInitialize();
        }

        [Fact]
        public void GetFolder3WalksThePathAndStopsAtAMissingSegment()
        {
            CAlvaNoExchange exchange = Organisation();
            IAlvaNoMailbox box = exchange.OpenMailBox("jsmith");
            Folder(box, @"jsmith\Inbox").Createfolder("Sub", "");
            IAlvaNoFolder folder;
            Assert.Equal(0, box.GetFolder3(@"jsmith\Inbox\Sub", out folder));
            Assert.Equal("Sub", folder.GetAttribute("name"));
            // A missing middle segment stops the walk: the result is -1 and the out folder is
            // null.
            Assert.Equal(-1, box.GetFolder3(@"jsmith\NoSuch\Inbox", out folder));
            Assert.Null(folder);
            // A missing last segment also gives -1.
            Assert.Equal(-1, box.GetFolder3(@"jsmith\Inbox\NoSuch", out folder));
        }

        [Fact]
        public void CreatefolderKeepsTheClassOrInheritsIt()
        {
            CAlvaNoExchange exchange = Organisation();
            IAlvaNoMailbox box = exchange.OpenMailBox("jsmith");
            foreach (string cls in new[] { "IPF.Task", "IPF.Contact", "IPF.Appointment", "" })
                Assert.Equal(cls == "" ? "IPF.Note" : cls, box.Createfolder("Top " + cls, cls).GetAttribute("class"));
            IAlvaNoFolder tasks = Folder(box, @"jsmith\Top IPF.Task");
            // With an empty class, a subfolder takes its parent's class.
            IAlvaNoFolder sub = tasks.Createfolder("Inner", "");
            Assert.Equal("IPF.Task", sub.GetAttribute("class"));
            // Creating a name that already exists returns the existing folder, and the new class
            // is ignored.
            Assert.Same(sub, tasks.Createfolder("Inner", "IPF.Note"));
            IAlvaNoFolder reopened = Folder(exchange.OpenMailBox("jsmith"), @"jsmith\Top IPF.Task");
            // The inherited class is read back from the store after the mailbox is opened again.
            Assert.Equal("IPF.Task", reopened.GetFolder(0).GetAttribute("class"));
        }

        [Fact]
        public void MessageAttributesComeFromTheMail()
        {
            CAlvaNoExchange exchange = Organisation();
            // An empty item class gives IPM.Note, as the class check below expects.
            Folder(exchange.OpenMailBox("jsmith"), @"jsmith\Inbox").CreateEmail("", Encoding.ASCII.GetBytes(Mail));
            IAlvaNoEmail mail = Folder(exchange.OpenMailBox("jsmith"), @"jsmith\Inbox").GetEmail(0);
            Assert.Equal(0, mail.Initialize());
            Assert.Equal("Quarterly report", mail.GetAttribute("subject"));
            // The sender reads "display name <SMTP:address>". The recipients show the display name
            // when there is one and the bare address otherwise, joined by "; ".
            Assert.Equal("Alice Example <SMTP:alice@example.com>", mail.GetAttribute("from"));
            Assert.Equal("John Smith; bob@example.com", mail.GetAttribute("to"));
            Assert.Equal("carol@example.com", mail.GetAttribute("cc"));
            Assert.Equal("2026-12-14 08:30:00", mail.GetAttribute("submittime"));
            Assert.Equal("True", mail.GetAttribute("read"));
            Assert.Equal("False", mail.GetAttribute("draft"));
            // The mail is pure ASCII, so its character count equals the byte count given as the
            // size.
            Assert.Equal(Mail.Length.ToString(), mail.GetAttribute("size"));
            Assert.Equal("IPM.Note", mail.GetAttribute("class"));
            // The value holds a backslash and quotes. The attributes of one item are copied to
            // another below, and the value must survive that copy unchanged.
            mail.SetAttribute("path", "a\\b \"c\"");
            IAlvaNoEmail copy = Folder(exchange.OpenMailBox("jsmith"), @"jsmith\Inbox").GetEmail(0);
            copy.Attributes = mail.Attributes;
            Assert.Equal("a\\b \"c\"", copy.GetAttribute("path"));
            // The copy's ID takes its name from the copied attributes.
            Assert.Equal(mail.GetAttribute("name"), copy.ID.name);
        }

        [Fact]
        public void MailContentIsItsMimeAndRestoresIntoAnotherFolder()
        {
            CAlvaNoExchange exchange = Organisation();
            IAlvaNoMailbox box = exchange.OpenMailBox("jsmith");
            // GetContent returns the exact MIME that was stored.
            byte[] content = Folder(box, @"jsmith\Inbox").CreateEmail("IPM.Note", Encoding.ASCII.GetBytes(Mail)).GetContent();
            Assert.Equal(Mail, Text(content));
            IAlvaNoFolder target = box.Createfolder("Restored", "IPF.Note");
            target.Initialize();
            Assert.Equal("Quarterly report", target.CreateEmail("IPM.Note", content).GetAttribute("subject"));
            IAlvaNoEmail restored = Folder(exchange.OpenMailBox("jsmith"), @"jsmith\Restored").GetEmail(0);
            // Opening the mailbox again shows that the restored copy was stored with the same
            // MIME.
            Assert.Equal(Mail, Text(restored.GetContent()));
        }

        [Fact]
        public void TaskWithRecurrenceAndAttachmentRoundTrips()
        {
            CAlvaNoExchange exchange = Organisation();
            IAlvaNoMailbox box = exchange.OpenMailBox("jsmith");
            // The task export is a set of "Key:value" lines followed by a MimeContent block with
            // an HTML body and a base64 attachment. The dates are concatenated with the current
            // culture's format, and the expected lines below are built the same way, so the check
            // does not depend on the locale.
            string exported = "Subject:Plan the Zürich audit\r\nDueDate:" + new DateTime(2027, 1, 20) + "\r\nPercentComplete:50\r\n" +
                "Recurrence.StartDate:" + new DateTime(2027, 1, 5) + "\r\nRecurrence.NumberOfOccurrences:4\r\nStatus:1\r\nImportance:2\r\nReminderMinutesBeforeStart:30\r\n" +
                "<MimeContent>\r\nContent-Type: text/html\r\n\r\n<html>\r\n<body>Check <b>all</b>\r\nledgers</body>\r\n</html>\r\n\r\n" +
                "Content-Disposition: attachment; filename=\"=?utf-8?B?bm90ZXPDqS50eHQ=?=\"; size=5;\r\nContent-Transfer-Encoding: base64\r\n\r\naGVsbG8=\r\n\r\n</MimeContent>";
            // Encoded as UTF-8 because the subject contains non-ASCII text.
            IAlvaNoEmail task = Folder(box, @"jsmith\Tasks").CreateEmail("IPM.Task", Encoding.UTF8.GetBytes(exported));
            Assert.Equal("Plan the Zürich audit", task.GetAttribute("subject"));
            string content = Text(Stored(exchange, @"jsmith\Tasks").GetContent());
            foreach (string line in new[] { "Subject:Plan the Zürich audit", "DueDate:" + new DateTime(2027, 1, 20), "PercentComplete:50", "Recurrence.StartDate:" + new DateTime(2027, 1, 5),
                "Recurrence.NumberOfOccurrences:4", "Status:1", "Importance:2", "ReminderMinutesBeforeStart:30", "<body>Check <b>all</b>\r\nledgers</body>", "aGVsbG8=" })
                Assert.Contains(line + "\r\n", content);
            IAlvaNoFolder target = box.Createfolder("Restored tasks", "IPF.Task");
            target.Initialize();
            target.CreateEmail("", Encoding.UTF8.GetBytes(content));
            // Lines that start with Date: are left out; every other line of the restored copy must
            // match the first copy, in the same order.
            Assert.Equal(content.Split('\n').Where(l => !l.StartsWith("Date:")), Text(Stored(exchange, @"jsmith\Restored tasks").GetContent()).Split('\n').Where(l => !l.StartsWith("Date:")));
        }

        [Fact]
        public void ContactWithAddressesAndPhonesRoundTrips()
        {
            CAlvaNoExchange exchange = Organisation();
            IAlvaNoMailbox box = exchange.OpenMailBox("jsmith");
            string vcard = "BEGIN:VCARD\r\nVERSION:3.0\r\nN:Doe;Jane;Q;;Jr.\r\nFN:Jane Q Doe\r\nORG:Fabrikam;\r\nTITLE:Buyer\r\n" +
                "EMAIL;TYPE=INTERNET:jane@fabrikam.com\r\nEMAIL;TYPE=INTERNET:jdoe@home.net\r\n" +
                "ADR;TYPE=WORK:;;1 Main St;Springfield;IL;62701;USA\r\nADR;TYPE=HOME:;;9 Elm Rd;Shelbyville;IL;62565;USA\r\n" +
                "TEL;TYPE=WORK:555-0100\r\nTEL;TYPE=WORK:555-0101\r\nTEL;TYPE=CELL:555-0199\r\nTEL;TYPE=HOME,FAX:555-0150\r\n" +
                "BDAY;VALUE=DATE:1980-02-29\r\nEND:VCARD\r\n";
            IAlvaNoEmail contact = Folder(box, @"jsmith\Contacts").CreateEmail("IPM.Contact", Encoding.ASCII.GetBytes(vcard));
            Assert.Equal("IPM.Contact", contact.GetAttribute("class"));
            IAlvaNoEmail stored = Stored(exchange, @"jsmith\Contacts");
            Assert.Equal("Jane Q Doe", stored.GetAttribute("subject"));
            string content = Text(stored.GetContent());
            // Both sides are compared as sorted lists of lines, so property order may differ, but
            // every line must appear the same number of times. StringSplitOptions.None keeps the
            // empty string after the final CRLF on both sides.
            Assert.Equal(vcard.Split(new[] { "\r\n" }, 0).OrderBy(l => l), content.Split(new[] { "\r\n" }, 0).OrderBy(l => l));
            IAlvaNoFolder target = box.Createfolder("Restored contacts", "IPF.Contact");
            target.Initialize();
            // Restoring from the created contact's content must give content exactly equal to the
            // first stored copy's.
            target.CreateEmail("", contact.GetContent());
            Assert.Equal(content, Text(Stored(exchange, @"jsmith\Restored contacts").GetContent()));
        }

        [Fact]
        public void CreateEmailFromPropSTMUploadsOverHttps()
        {
            CAlvaNoExchange exchange = Organisation(false);
            using (UploadEndpoint endpoint = new UploadEndpoint(0))
            {
                // Connects through the upload endpoint's port, so CreateEmailFromPropSTM below
                // sends its data to that endpoint.
                Assert.Equal(0, exchange.Connect("localhost:" + endpoint.Port, "CONTOSO", "backup", "P@ss1", false));
                IAlvaNoMailbox box = exchange.OpenMailBox("jsmith");
                byte[] content = Folder(box, @"jsmith\Inbox").CreateEmail("IPM.Note", Encoding.ASCII.GetBytes(Mail)).GetContent();
                IAlvaNoFolder target = box.Createfolder("Uploaded", "IPF.Note");
                target.Initialize();
                Assert.Equal("Quarterly report", target.CreateEmailFromPropSTM("", content).GetAttribute("subject"));
                IAlvaNoEmail listed = Folder(exchange.OpenMailBox("jsmith"), @"jsmith\Uploaded").GetEmail(0);
                listed.Initialize();
                Assert.Equal("Alice Example <SMTP:alice@example.com>", listed.GetAttribute("from"));
                Assert.Equal(Mail, Text(listed.GetContent()));

                IAlvaNoFolder gone = box.Createfolder("Gone", "");
                gone.Initialize();
                string root = Environment.GetEnvironmentVariable("EXCHANGE_STANDIN_ROOT");
                // The folder's directory is deleted on disk, found through the folder.xml that
                // holds its display name, so the upload below targets a folder that no longer
                // exists and must give null.
                Directory.Delete(Path.GetDirectoryName(Directory.GetFiles(root, "folder.xml", SearchOption.AllDirectories)
                    .First(f => File.ReadAllText(f).Contains("<DisplayName>Gone</DisplayName>"))), true);
                Assert.Null(gone.CreateEmailFromPropSTM("", content));
            }
        }

        [Fact]
        public void JsonDumpAndParseKeepEscapes()
        {
            CJsonSim json = new CJsonSim();
            json["name"] = "box\\Inbox";
            json["subject"] = "say \"hi\"\r\n\ttab\u0001";
            string dump = json.Dump();
            Assert.Equal("{\"name\":\"box\\\\Inbox\",\"subject\":\"say \\\"hi\\\"\\r\\n\\ttab\\u0001\"}", dump);
            CJsonSim parsed = new CJsonSim(dump);
            Assert.Equal("box\\Inbox", parsed["name"]);
            Assert.Equal("say \"hi\"\r\n\ttab\u0001", parsed["subject"]);
            // A missing key reads as an empty string, not null.
            Assert.Equal("", parsed["missing"]);
            Assert.Equal("box\\Inbox", EuEWSID.FromAtrributes(dump).name);
            // Spaces around the colons are allowed, and the number and the boolean come back as
            // their literal text.
            CJsonSim spaced = new CJsonSim("{ \"name\": \"a b\", \"size\":12,\"read\":true }");
            Assert.Equal("a b", spaced["name"]);
            Assert.Equal("12", spaced["size"]);
            Assert.Equal("true", spaced["read"]);
        }

        [Fact]
        public void CRC64MatchesTheBitwiseReflectedCrc()
        {
            // The table's entry 128 is the reflected polynomial.
            const ulong poly = 0x95AC9329AC4BC9B5;
            byte[] data = Encoding.ASCII.GetBytes("123456789 backup block");
            // The register starts with all bits set, and the result is XORed with all bits set at
            // the end. For empty input that gives MaxValue ^ MaxValue = 0, which the last
            // assertion checks.
            ulong crc = ulong.MaxValue;
            foreach (byte b in data)
            {
                crc ^= b;
                for (int k = 0; k < 8; k++)
                    crc = (crc & 1) != 0 ? (crc >> 1) ^ poly : crc >> 1;
            }
            Assert.Equal(crc ^ ulong.MaxValue, CRC64.Compute(data));
            Assert.Equal(0UL, CRC64.Compute(new byte[0]));
        }
    }
}
