/*
 * Represents one mailbox as the root of a folder tree, opened through a CServiceImperson built for
 * the given address. Initialize lists the top-level folders under the message folder root in pages
 * of 50, and an empty result counts as failure. Folders are found by index, by name, or by a
 * backslash path that each level walks with its own GetFolder2. The mailbox holds no items itself,
 * so its message members return 0 or null. UnInitialize removes full access when addfullaccess is
 * set and uninitializes each child folder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Exchange.WebServices.Data;

namespace MelraRen
{
    public class CAlvaNoMailbox : IAlvaNoMailbox, IAlvaNoFolder, IAlvaNoObj
    {
        private List<IAlvaNoFolder> folders = null;
        private CJsonSim attributes = new CJsonSim();

        public CAlvaNoMailbox(string mailbox, ExchangeService service)
        {
            CAlvaNoLog.WriteLogFile(string.Format("CAlvaNoMailbox {0}", mailbox));
            serviceimperson = new CServiceImperson(service, mailbox);
            this.ID = new EuEWSID() { name = mailbox };
            attributes["name"] = mailbox;
        }
        public EuEWSID ID { get; set; }
        public string Attributes
        {
            get
            {
                // The fallback builds a name-only object from the impersonated mailbox. Unlike the
                // folder class, the setter does not recompute ID.
                return attributes != null ? attributes.Dump() : "{\"name\":\"" + serviceimperson.Mailbox() + "\"}";
            }
            set
            {
                if (value != null)
                {
                    attributes = new CJsonSim(value);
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
        /// When true, UnInitialize removes the current user's full control over this mailbox.
        /// </summary>
        private bool addfullaccess = false;
        private CServiceImperson serviceimperson = null;
        /// <summary>
        /// LoadFolder always leaves the list non-null, so the count check is safe. No folders,
        /// whether the mailbox is empty or the listing failed, logs the service state and gives -1.
        /// </summary>
        public long Initialize()
        {
            LoadFolder();
            if (folders.Count == 0)
            {
                serviceimperson.Log();
                return -1;
            }
            return 0;
        }

        /// <summary>
        /// The list is cleared but kept non-null. Being empty, it is fetched again by the next
        /// Initialize or GetFolder3.
        /// </summary>
        public void UnInitialize()
        {
            if (addfullaccess)
            {
                CAlvaNoMailboxAccessControl.RemoveFullControl(serviceimperson.StmpAdress(), CAlvaNoMailboxAccessControl.GetCurrentuser(serviceimperson.Service()));
            }

            foreach (IAlvaNoFolder folder in folders)
            {
                folder.UnInitialize();
            }
            folders.Clear();
        }

        #region Folder
        private void LoadFolder()
        {
            try
            {
                if (folders == null || folders.Count == 0)
                {
                    if (folders == null)
                    {
                        folders = new List<IAlvaNoFolder>();
                    }
                    // Unlike the id in Createfolder, this root id names no mailbox.
                    FolderId folderref = new FolderId(WellKnownFolderName.MsgFolderRoot);
                    CAlvaNoLog.WriteLogFile(string.Format("LoadFolder {0}", serviceimperson.StmpAdress()));
                    FolderView view = null;
                    bool done = false;
                    int nOffset = 0;
                    while (!done)
                    {
                        view = new FolderView(50, nOffset);
                        FindFoldersResults subfolders = serviceimperson.Service().FindFolders(folderref, view);
                        // As in the folder class, the offset follows items returned, not wrappers
                        // built, so a failing subfolder does not shift paging.
                        nOffset += subfolders.Count();
                        foreach (Folder subfolder in subfolders.Folders)
                        {
                            try
                            {
                                folders.Add(new CAlvaNoFolder(serviceimperson, subfolder));
                            }
                            catch (Exception e)
                            {
                                CAlvaNoLog.WriteLogFile(string.Format("foler \"{0}\" open fail, error:{1}", subfolder.DisplayName, e.Message));
                            }
                        }
                        done = !subfolders.MoreAvailable;
                    }
                }
            }
            catch (Exception e)
            {
                CAlvaNoLog.WriteLogFile(string.Format("LoadFolder {0} fail", serviceimperson.StmpAdress()));
                CAlvaNoLog.WriteLogFile(string.Format("foler list fail, error:{0}", e.Message));
                // A listing that failed partway is dropped, so the open fails and a later call
                // lists again.
                folders.Clear();
            }
        }

        public long FolderCount()
        {
            if (folders == null)
                return 0;
            return folders.Count;
        }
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

        #region Get/Set Attrubute. CanBe Override
        /// <summary>
        /// Does not load, so it searches only the folders cached by Initialize or GetFolder3.
        /// </summary>
        public bool GetFolder2(EuEWSID id, out IAlvaNoFolder folder)
        {
            folder = null;
            if (folders != null)
            {
                foreach (IAlvaNoFolder subfolder in folders)
                {
                    if (subfolder.ID.name == id.name)
                    {
                        folder = subfolder;
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// An existing top-level folder with the name is returned instead. A new folder is saved
        /// under the message folder root of the mailbox named by its SMTP address. An empty class
        /// lets Create pick "IPF.Note".
        /// </summary>
        public IAlvaNoFolder Createfolder(string foldername, string objclass)
        {
            CAlvaNoLog.WriteLogFile(string.Format("pre create foler {0} {1}", foldername, objclass));
            IAlvaNoFolder folder = null;
            if (!GetFolder2(new EuEWSID() { name = foldername }, out folder))
            {
                try
                {
                    CAlvaNoLog.WriteLogFile(string.Format("create foler {0} {1}", foldername, objclass));
                    Mailbox mailbox = new Mailbox(serviceimperson.StmpAdress());
                    FolderId folderref = new FolderId(WellKnownFolderName.MsgFolderRoot, mailbox);
                    CAlvaNoFolder sub = new CAlvaNoFolder(serviceimperson);
                    if (0 == sub.Create(folderref, foldername, objclass))
                    {
                        folder = sub;
                        folders.Add(sub);
                    }
                }
                catch (Exception e)
                {
                    CAlvaNoLog.WriteLogFile(string.Format("create foler {0} fail, error:{1}", foldername, e.Message));
                }
            }
            return folder;
        }

        /// <summary>
        /// The first segment is skipped, so "\Inbox\Sub" splits into "", "Inbox" and "Sub". The
        /// walk asks the mailbox for Inbox, then asks Inbox for Sub, which loads Inbox's
        /// subfolders. A path without a backslash runs no steps and returns -1.
        /// </summary>
        public long GetFolder3(string path, out IAlvaNoFolder folder)
        {
            folder = null;
            LoadFolder();
            string[] parts = path.Split('\\');
            IAlvaNoFolder virfolder = this, lastfolder = null;
            for (int i = 1; i < parts.Length; i++)
            {
                // Reset on every step, so a path that fails after earlier matches still ends null.
                lastfolder = null;
                // A missing segment leaves lastfolder null and ends the walk, so the path gives -1.
                if (virfolder != null && virfolder.GetFolder2(new EuEWSID() { name = parts[i] }, out lastfolder))
                {
                    virfolder = lastfolder;
                }
                else
                {
                    virfolder = null;
                }
            }
            if (lastfolder == null)
            {
                return -1;
            }
            folder = lastfolder;
            return 0;
        }

        /// <summary>
        /// The mailbox root keeps no items of its own.
        /// </summary>
        public long EmailCount()
        {
            return 0;
        }

        public IAlvaNoEmail GetEmail(long nIndex)
        {
            return null;
        }

        public IAlvaNoEmail CreateEmail(string objclass, byte[] content)
        {
            return null;
        }

        public IAlvaNoEmail CreateEmailFromPropSTM(string objclass, byte[] content)
        {
            return null;
        }
        #endregion

    }
}
