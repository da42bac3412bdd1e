// Stand-in for the EWS managed API's folders, ids, views and find results (called members only),
// over the Exchange stand-in's mailbox store.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using ExchangeStandIn;

namespace Microsoft.Exchange.WebServices.Data
{
    public enum WellKnownFolderName
    {
        Calendar = 0, Contacts = 1, DeletedItems = 2, Drafts = 3, Inbox = 4, Journal = 5, Notes = 6,
        Outbox = 7, SentItems = 8, Tasks = 9, MsgFolderRoot = 10
    }

    public class FolderId
    {
        public FolderId(WellKnownFolderName folderName) { FolderName = folderName; }
        public FolderId(WellKnownFolderName folderName, Mailbox mailbox) { FolderName = folderName; Mailbox = mailbox; }
        public FolderId(string uniqueId) { UniqueId = uniqueId; }

        /// <summary>
        /// Internal here, whereas EWS exposes FolderId.FolderName publicly.
        /// </summary>
        internal WellKnownFolderName? FolderName { get; private set; }
        public Mailbox Mailbox { get; private set; }
        public string UniqueId { get; private set; }

        public override string ToString()
        {
            if (!FolderName.HasValue)
                return UniqueId;
            return Mailbox == null ? FolderName.ToString() : FolderName + " (" + Mailbox + ")";
        }
    }

    public class ItemId
    {
        public ItemId(string uniqueId) { UniqueId = uniqueId; }
        public string UniqueId { get; private set; }
        public override string ToString() { return UniqueId; }
    }

    public class FolderView
    {
        public FolderView(int pageSize, int offset) { PageSize = pageSize; Offset = offset; }
        public int PageSize { get; set; }
        public int Offset { get; set; }
    }

    public class ItemView
    {
        public ItemView(int pageSize, int offset) { PageSize = pageSize; Offset = offset; }
        public int PageSize { get; set; }
        public int Offset { get; set; }
    }

    public class FindFoldersResults : IEnumerable<Folder>
    {
        internal FindFoldersResults(IEnumerable<Folder> folders, bool more)
        {
            Folders = new Collection<Folder>(folders.ToList());
            MoreAvailable = more;
        }
        public Collection<Folder> Folders { get; private set; }
        public bool MoreAvailable { get; private set; }
        public IEnumerator<Folder> GetEnumerator() { return Folders.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class FindItemsResults<TItem> : IEnumerable<TItem> where TItem : Item
    {
        internal FindItemsResults(IEnumerable<TItem> items, bool more)
        {
            Items = new Collection<TItem>(items.ToList());
            MoreAvailable = more;
        }
        public Collection<TItem> Items { get; private set; }
        public bool MoreAvailable { get; private set; }
        public IEnumerator<TItem> GetEnumerator() { return Items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class Folder
    {
        readonly ExchangeService service;

        public Folder(ExchangeService service) { this.service = service; }

        public FolderId Id { get; private set; }
        public string DisplayName { get; set; }
        public string FolderClass { get; set; }

        /// <summary>Creates the folder under the parent folder.</summary>
        public void Save(FolderId parentFolderId)
        {
            DirectoryUser user = service.Request("CreateFolder", parentFolderId);
            StoreFolder parent = service.Folder(parentFolderId, user);
            try
            {
                Id = new FolderId(Mailboxes.CreateFolder(parent, DisplayName, FolderClass ?? DefaultClass).Id);
            }
            catch (InvalidOperationException e)
            {
                throw new ServiceResponseException(e.Message);
            }
        }

        internal virtual string DefaultClass { get { return "IPF.Note"; } }

        internal static Folder FromStore(ExchangeService service, StoreFolder f)
        {
            Folder folder = f.FolderClass == "IPF.Task" ? new TasksFolder(service)
                : f.FolderClass == "IPF.Appointment" ? new CalendarFolder(service)
                : f.FolderClass == "IPF.Contact" ? new ContactsFolder(service) : new Folder(service);
            folder.Id = new FolderId(f.Id);
            folder.DisplayName = f.DisplayName;
            folder.FolderClass = f.FolderClass;
            return folder;
        }
    }

    public class TasksFolder : Folder
    {
        public TasksFolder(ExchangeService service) : base(service) { }
        internal override string DefaultClass { get { return "IPF.Task"; } }
    }

    public class CalendarFolder : Folder
    {
        public CalendarFolder(ExchangeService service) : base(service) { }
        internal override string DefaultClass { get { return "IPF.Appointment"; } }
    }

    public class ContactsFolder : Folder
    {
        public ContactsFolder(ExchangeService service) : base(service) { }
        internal override string DefaultClass { get { return "IPF.Contact"; } }
    }
}
