/*
 * Wraps one mailbox folder reached through an impersonated service, caching its subfolders and
 * items as wrapper objects fetched in pages of 50. Initialize loads both lists; the message
 * getters load on demand, while the folder count and index getters read only the cache. Name and
 * class live in a JSON-style attribute object, and ID is derived from them. New subfolders and
 * items are made by calling Create on a fresh wrapper and are cached only on success. A wrapper
 * built with the service-only constructor has no folder id, so it loads nothing until Create binds
 * it.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Microsoft.Exchange.WebServices.Data;

namespace MelraRen
{
    public class CAlvaNoFolder : IAlvaNoFolder, IAlvaNoObj
    {
        /// <summary>
        /// Null means never loaded. An empty list is also treated as unloaded, so LoadFolder
        /// queries the server again.
        /// </summary>
        private List<IAlvaNoFolder> folders = null;
        private CJsonSim attributes = new CJsonSim();

        public EuEWSID ID { get; set; }
        /// <summary>
        /// Setting replaces every attribute and recomputes ID from them. A null value is ignored,
        /// which leaves both the attributes and the ID unchanged.
        /// </summary>
        public string Attributes
        {
            get
            {
                return attributes != null ? attributes.Dump() : "{}";
            }
            set
            {
                if (value != null)
                {
                    attributes = new CJsonSim(value);
                    ID = EuEWSID.FromAtrributes(attributes);
                }
            }
        }

        public string GetAttribute(string key)
        {
            return attributes[key];
        }

        public void SetAttribute(string key, string value)
        {
            attributes[key] = value;
        }
        
        /// <summary>
        /// Only the message listing decides the result. A failed subfolder listing is logged inside
        /// LoadFolder and still returns 0.
        /// </summary>
        public long Initialize()
        {
            LoadFolder();
            LoadMessage();
            // A message listing that failed leaves the list null, to be fetched again.
            return messages == null ? -1 : 0;
        }

        /// <summary>
        /// A list that was never loaded is skipped; after this call both are null, so the object
        /// must not be used for lookups again without reloading.
        /// </summary>
        public void UnInitialize()
        {
            if (folders != null)
            {
                foreach (IAlvaNoFolder folder in folders)
                {
                    folder.UnInitialize();
                }
                folders.Clear();
                folders = null;
            }

            if (messages != null)
            {
                foreach (IAlvaNoEmail message in messages)
                {
                    message.UnInitialize();
                }
                messages.Clear();
                messages = null;
            }
        }

        #region Folder
        private void LoadFolder()
        {
            try
            {
                if (folderref != null)
                {
                    // A non-empty cached list is never refreshed. An empty one is refetched on
                    // each call, so a folder with no subfolders queries the server every time.
                    if (folders == null || folders.Count == 0)
                    {
                        if (folders == null)
                        {
                            folders = new List<IAlvaNoFolder>();
                        }
                        CAlvaNoLog.WriteLogFile(string.Format("LoadFolder {0} {1}", folderref.ToString(), this.GetAttribute("name")));
                        FolderView view = null;
                        bool done = false;
                        int nOffset = 0;
                        while(!done)
                        {
                            // Offset is the number of folders returned so far, so a subfolder whose
                            // wrapper fails to build does not shift later pages.
                            // Pages hold 50, e.g. offsets 0, 50, 100.
                            view = new FolderView(50, nOffset);
                            FindFoldersResults subfolders = serviceref.Service().FindFolders(folderref, view);
                            nOffset += subfolders.Count();
                            foreach (Folder subfolder in subfolders.Folders)
                            {
                                try
                                {
                                    folders.Add(new CAlvaNoFolder(serviceref, subfolder));
                                }
                                catch (Exception e)
                                {
                                    CAlvaNoLog.WriteLogFile(string.Format("LoadFolder {0} {1} fail", folderref.ToString(), this.GetAttribute("name")));
                                    CAlvaNoLog.WriteLogFile(string.Format("foler \"{0}\" open fail, error:{1}", subfolder.DisplayName, e.Message));
                                }
                            }
                            // The loop ends on the first page reporting nothing more. With 120
                            // subfolders, pages at offsets 0, 50 and 100 return 50, 50 and 20.
                            done = !subfolders.MoreAvailable;
                            subfolders = null;
                            view = null;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                CAlvaNoLog.WriteLogFile(string.Format("foler list fail, error:{0}", e.Message));
            }
        }
        private CServiceImperson serviceref = null;
        /// <summary>
        /// Stays null until the constructor or a successful Create binds a server folder. Both
        /// loaders do nothing while it is null.
        /// </summary>
        private Microsoft.Exchange.WebServices.Data.FolderId folderref = null;
        public long FolderCount()
        {
            if (folders == null)
                return 0;
            return folders.Count;
        }

        /// <summary>
        /// Does not load, so it returns null until Initialize or GetFolder2 has filled the cache. A
        /// negative index passes the check, and the list indexer then throws.
        /// </summary>
        public IAlvaNoFolder GetFolder(long nIndex)
        {
            IAlvaNoFolder folder = null;
            if (folders != null && nIndex < folders.Count)
            {
                folder = folders[(int)nIndex];
            }
            return folder;
        }

        #endregion

        #region Message
        private void LoadMessage()
        {
            try
            {
                // A non-null list counts as loaded. An empty folder gives an empty list and is not
                // queried again.
                if (folderref != null && messages == null)
                {
                    messages = new List<IAlvaNoEmail>();
                    ItemView view = null;
                    bool done = false;
                    int nOffset = 0;
                    while (!done)
                    {
                        // Same paging as folders: offset equals messages returned, 50 items per page.
                        view = new ItemView(50, nOffset);
                        FindItemsResults<Microsoft.Exchange.WebServices.Data.Item> submessages = serviceref.Service().FindItems(folderref, view);
                        nOffset += submessages.Items.Count;
                        foreach (Microsoft.Exchange.WebServices.Data.Item message in submessages.Items)
                        {
                            try
                            {
                                messages.Add(new CAlvaNoMessage(serviceref, message));
                            }
                            catch (Exception e)
                            {
                                CAlvaNoLog.WriteLogFile(string.Format("open message {0} fail, error:{1}", message.Subject, e.Message));
                            }

                        }
                        done = !submessages.MoreAvailable;
                        view = null;
                        submessages = null;
                    }
                    
                }
            }
            catch (Exception e)
            {
                CAlvaNoLog.WriteLogFile(string.Format("message list fail, error:{0}", e.Message));
                // A partial list is dropped, so the next call fetches it again.
                messages = null;
            }
        }

        List<IAlvaNoEmail> messages = null;
        /// <summary>
        /// Loads on demand and returns 0 both for an empty folder and for a listing that failed.
        /// </summary>
        public long EmailCount()
        {
            LoadMessage();
            if (messages == null)
                return 0;
            return messages.Count;
        }

        /// <summary>
        /// Triggers the same lazy load as EmailCount, so indexes match that count.
        /// </summary>
        public IAlvaNoEmail GetEmail(long nIndex)
        {
            LoadMessage();
            IAlvaNoEmail message = null;
            if (messages != null && nIndex < messages.Count)
            {
                message = messages[(int)nIndex];
            }
            return message;
        }
        #endregion

        #region Get/Set Attrubute. CanBe Override

        /// <summary>
        /// Matches on ID.name only, and the first match in listing order wins when two subfolders
        /// share a name.
        /// </summary>
        public bool GetFolder2(EuEWSID id, out IAlvaNoFolder folder)
        {
            folder = null;
            LoadFolder();
            foreach (IAlvaNoFolder subfolder in folders)
            {
                if (subfolder.ID.name == id.name)
                {
                    folder = subfolder;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Binds this wrapper to a new folder saved under the given parent. An empty class becomes
        /// "IPF.Note". Save exceptions are not caught here; Createfolder catches them. Returns 0
        /// when the server assigned an id and -1 otherwise.
        /// </summary>
        public long Create(Microsoft.Exchange.WebServices.Data.FolderId folder, string foldername, string folderClass)
        {
            if (folderClass.Length == 0)
            {
                folderClass = "IPF.Note";
            }
            Folder subfolder = EuObjBuilder.NewFolder(folderClass, serviceref.Service());
            subfolder.DisplayName = foldername;
            subfolder.Save(folder);
            if (subfolder.Id != null)
            {
                this.folderref = subfolder.Id;
                attributes["name"] = foldername;
                attributes["class"] = folderClass;
                ID = new EuEWSID() { name = foldername };
                CAlvaNoLog.WriteLogFile(string.Format("create foler {0} {1} suceess", foldername, folderClass));
                return 0;
            }
            else
            {
                CAlvaNoLog.WriteLogFile(string.Format("create foler {0} {1} fail", foldername, folderClass));
                return -1;
            }            
        }

        /// <summary>
        /// Takes name and class from the server folder. When the class is empty, it falls back to
        /// one derived from the folder by EuObjBuilder.
        /// </summary>
        public CAlvaNoFolder(CServiceImperson service, Folder folder)
        {
            serviceref = service;
            folderref = folder.Id;
            attributes["name"] = folder.DisplayName;
            attributes["class"] = folder.FolderClass;
            if (attributes["class"].Length == 0)
            {
                attributes["class"] = EuObjBuilder.FolderClass(folder);
            }
            ID = EuEWSID.FromAtrributes(attributes);
        }

        /// <summary>
        /// The ID name is "" and folderref is null, so this wrapper stays empty until Create
        /// succeeds.
        /// </summary>
        public CAlvaNoFolder(CServiceImperson service)
        {
            this.ID = new EuEWSID() { name = "" };
            serviceref = service;
        }

        /// <summary>
        /// A subfolder with the same name is returned instead of being created again. An empty
        /// class inherits this folder's class: creating "Archive" with "" inside an "IPF.Note"
        /// folder gives "IPF.Note". Returns null if creation fails.
        /// </summary>
        public IAlvaNoFolder Createfolder(string foldername, string objclass)
        {
            IAlvaNoFolder folder = null;
            if (!GetFolder2(new EuEWSID() { name = foldername }, out folder))
            {
                try
                {
                    if (objclass.Length == 0)
                    {
                        objclass = attributes["class"];
                    }
                    CAlvaNoFolder sub = new CAlvaNoFolder(serviceref);
                    if (0 == sub.Create(folderref, foldername, objclass))
                    {
                        folder = sub;
                        // Appended to the cache, so a later GetFolder2 or GetFolder3 finds it
                        // without another server listing.
                        folders.Add(sub);
                    }
                    sub = null;
                }
                catch (Exception e)
                {
                    CAlvaNoLog.WriteLogFile(string.Format("create foler \"{0}\" open fail, error:{1}", foldername, e.Message));
                }
            }
            return folder;
        }

        /// <summary>
        /// Does not call LoadMessage, so it searches only the cached items, matching on ID.name
        /// with the first match winning.
        /// </summary>
        public bool GetMessage2(EuEWSID id, out IAlvaNoEmail message)
        {
            message = null;
            foreach (IAlvaNoEmail submessage in messages)
            {
                if (submessage.ID.name == id.name)
                {
                    message = submessage;
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// An empty item class is derived from this folder's class. Create receives both the folder
        /// class and the item class. Any exception is logged, and null is returned.
        /// </summary>
        public IAlvaNoEmail CreateEmail(string objclass, byte[] content)
        {
            IAlvaNoEmail message = null;
            try
            {
                if (objclass.Length == 0)
                {
                    objclass = EuObjBuilder.ItemClassFromFolder(attributes["class"]);
                }
                CAlvaNoMessage email = new CAlvaNoMessage(serviceref);
                email.body = content;
                // The new item is cached only on success, so the list mirrors what was created on
                // the server; a list not loaded yet gets it when it loads.
                if (0 == email.Create(folderref, attributes["class"], objclass))
                {
                    message = email;
                    if (messages != null)
                        messages.Add(email);
                }
                email = null;
            }
            catch (Exception e)
            {
                CAlvaNoLog.WriteLogFile(string.Format("create message fail, error:{0} :{1} :{2}", e.Message, objclass, attributes["path"] + "\\" + attributes["name"]));
            }            
            return message;
        }

        /// <summary>
        /// The content goes to the wrapper's own CreateEmailFromPropSTM call instead of being
        /// stored as the body. Only the item class is passed, not the folder class.
        /// </summary>
        public IAlvaNoEmail CreateEmailFromPropSTM(string objclass, byte[] content)
        { 
            IAlvaNoEmail message = null;
            try
            {
                if (objclass.Length == 0)
                {
                    objclass = EuObjBuilder.ItemClassFromFolder(attributes["class"]);
                }
                CAlvaNoMessage email = new CAlvaNoMessage(serviceref);
                if (0 == email.CreateEmailFromPropSTM(folderref, objclass, content))
                {
                    message = email;
                    if (messages != null)
                        messages.Add(email);
                }
                email = null;
            }
            catch (Exception e)
            {
                CAlvaNoLog.WriteLogFile(string.Format("create message fail, error:{0} :{1} :{2}", e.Message, objclass, attributes["path"] + "\\" + attributes["name"]));
            }
            return message;
        }
        #endregion

    }
}
