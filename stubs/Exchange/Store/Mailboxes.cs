// Stand-in for Exchange's mailbox store: one folder per mailbox under
// EXCHANGE_STANDIN_ROOT/mailboxes/<account>, whose folder.xml is the message folder root; each
// subfolder is a directory named by its folder id (folder.xml: name, class, well-known name) and
// each item a file <item id>.xml (class, properties, MIME content). Used by the EWS stand-in.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;

namespace ExchangeStandIn
{
    public class StoreFolder
    {
        public string Id;
        public string DisplayName;
        public string FolderClass;
        /// <summary>Distinguished name of a default folder ("inbox", "drafts", ...), else null.</summary>
        public string WellKnownName;
        [XmlIgnore] public string Path;

        /// <summary>Account name of the mailbox that holds this folder.</summary>
        public string Owner
        {
            get { return Path.Substring(Mailboxes.Base.Length + 1).Split(System.IO.Path.DirectorySeparatorChar)[0]; }
        }
    }

    public class StoreProperty
    {
        [XmlAttribute] public string Name;
        [XmlText] public string Value;
    }

    public class StoreItem
    {
        public string Id;
        public string ItemClass;
        public List<StoreProperty> Properties = new List<StoreProperty>();
        /// <summary>The MIME content a mail was saved with.</summary>
        public byte[] Content;
        [XmlIgnore] public StoreFolder Folder;

        /// <summary>A property's text, null when unset; setting null removes it.</summary>
        public string this[string name]
        {
            get { StoreProperty p = Properties.Find(x => x.Name == name); return p == null ? null : p.Value; }
            set
            {
                Properties.RemoveAll(x => x.Name == name);
                if (value != null)
                    Properties.Add(new StoreProperty { Name = name, Value = value });
            }
        }
    }

    public static class Mailboxes
    {
        static readonly string[,] defaults = {
            { "inbox", "Inbox", "IPF.Note" }, { "drafts", "Drafts", "IPF.Note" }, { "sentitems", "Sent Items", "IPF.Note" },
            { "deleteditems", "Deleted Items", "IPF.Note" }, { "outbox", "Outbox", "IPF.Note" },
            { "calendar", "Calendar", "IPF.Appointment" }, { "contacts", "Contacts", "IPF.Contact" },
            { "tasks", "Tasks", "IPF.Task" }, { "notes", "Notes", "IPF.StickyNote" }, { "journal", "Journal", "IPF.Journal" } };
        static long lastId;

        public static string Base
        {
            get { return Path.Combine(Organisation.Root, "mailboxes"); }
        }

        /// <summary>Ids sort in the order they were made, so listings keep creation order.</summary>
        static string NewId()
        {
            long t = DateTime.UtcNow.Ticks;
            lastId = t > lastId ? t : lastId + 1;
            return lastId.ToString("x16") + Guid.NewGuid().ToString("N").Substring(0, 8);
        }

        /// <summary>The user's message folder root; the mailbox and its default folders are made on first use.</summary>
        public static StoreFolder MessageRoot(DirectoryUser user)
        {
            string dir = Path.Combine(Base, user.AccountName.ToLowerInvariant());
            if (!File.Exists(Path.Combine(dir, "folder.xml")))
            {
                StoreFolder root = new StoreFolder { Id = NewId(), DisplayName = "Top of Information Store", FolderClass = "IPF.Note", WellKnownName = "msgfolderroot", Path = dir };
                Directory.CreateDirectory(dir);
                for (int i = 0; i < defaults.GetLength(0); i++)
                {
                    StoreFolder f = CreateFolder(root, defaults[i, 1], defaults[i, 2]);
                    f.WellKnownName = defaults[i, 0];
                    Write(f);
                }
                Write(root);
            }
            return ReadFolder(dir);
        }

        public static StoreFolder WellKnown(DirectoryUser user, string name)
        {
            StoreFolder root = MessageRoot(user);
            return name == "msgfolderroot" ? root : SubFolders(root).FirstOrDefault(f => f.WellKnownName == name);
        }

        /// <summary>The folder with this id in any mailbox, or null.</summary>
        public static StoreFolder Folder(string id)
        {
            if (string.IsNullOrEmpty(id) || id.IndexOfAny(new[] { '/', '\\', '*', '?', '.' }) >= 0 || !Directory.Exists(Base))
                return null;
            string dir = Directory.GetDirectories(Base, id, SearchOption.AllDirectories).FirstOrDefault();
            if (dir != null)
                return ReadFolder(dir);
            return Directory.GetDirectories(Base).Where(d => File.Exists(Path.Combine(d, "folder.xml")))
                .Select(ReadFolder).FirstOrDefault(f => f.Id == id);
        }

        public static List<StoreFolder> SubFolders(StoreFolder parent)
        {
            return Directory.GetDirectories(parent.Path).OrderBy(d => d, StringComparer.Ordinal).Select(ReadFolder).ToList();
        }

        public static StoreFolder CreateFolder(StoreFolder parent, string name, string folderClass)
        {
            if (SubFolders(parent).Any(f => string.Equals(f.DisplayName, name, StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException("ErrorFolderExists: A folder with the specified name already exists.");
            StoreFolder folder = new StoreFolder { Id = NewId(), DisplayName = name, FolderClass = folderClass };
            folder.Path = Path.Combine(parent.Path, folder.Id);
            Directory.CreateDirectory(folder.Path);
            Write(folder);
            return folder;
        }

        public static List<StoreItem> Items(StoreFolder folder)
        {
            return Directory.GetFiles(folder.Path, "*.xml").Where(f => Path.GetFileName(f) != "folder.xml")
                .OrderBy(f => f, StringComparer.Ordinal).Select(f => ReadItem(f, folder)).ToList();
        }

        /// <summary>The item with this id in any mailbox, or null.</summary>
        public static StoreItem Item(string id)
        {
            if (string.IsNullOrEmpty(id) || id.IndexOfAny(new[] { '/', '\\', '*', '?', '.' }) >= 0 || !Directory.Exists(Base))
                return null;
            string file = Directory.GetFiles(Base, id + ".xml", SearchOption.AllDirectories).FirstOrDefault();
            return file == null ? null : ReadItem(file, ReadFolder(Path.GetDirectoryName(file)));
        }

        /// <summary>Writes the item into the folder (a new item gets its id here).</summary>
        public static void Save(StoreItem item, StoreFolder folder)
        {
            if (item.Id == null)
                item.Id = NewId();
            item.Folder = folder;
            // Line breaks are written as character references, so property text keeps CRLF.
            using (XmlWriter w = XmlWriter.Create(Path.Combine(folder.Path, item.Id + ".xml"), new XmlWriterSettings { NewLineHandling = NewLineHandling.Entitize }))
                new XmlSerializer(typeof(StoreItem)).Serialize(w, item);
        }

        /// <summary>Moves the item into the folder under a new id, as Exchange does.</summary>
        public static void Move(StoreItem item, StoreFolder to)
        {
            string from = Path.Combine(item.Folder.Path, item.Id + ".xml");
            item.Id = NewId();
            Save(item, to);
            if (from != Path.Combine(to.Path, item.Id + ".xml"))
                File.Delete(from);
        }

        static void Write(StoreFolder f)
        {
            using (Stream s = File.Create(Path.Combine(f.Path, "folder.xml")))
                new XmlSerializer(typeof(StoreFolder)).Serialize(s, f);
        }

        static StoreFolder ReadFolder(string dir)
        {
            using (Stream s = File.OpenRead(Path.Combine(dir, "folder.xml")))
            {
                StoreFolder f = (StoreFolder)new XmlSerializer(typeof(StoreFolder)).Deserialize(s);
                f.Path = dir;
                return f;
            }
        }

        static StoreItem ReadItem(string file, StoreFolder folder)
        {
            using (Stream s = File.OpenRead(file))
            {
                StoreItem item = (StoreItem)new XmlSerializer(typeof(StoreItem)).Deserialize(s);
                item.Folder = folder;
                return item;
            }
        }
    }
}
