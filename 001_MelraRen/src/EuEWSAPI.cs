/*
 * Declares the object model offered to callers, with three of its interfaces visible to COM under
 * fixed GUIDs. An exchange connection opens a mailbox; the mailbox is itself a folder, and it
 * reaches its subfolders and emails by index, by id or by path. Every object shares attribute
 * access and an Initialize/UnInitialize pair. The enums hold item flags, node types and parser
 * states.
 */
using Microsoft.Exchange.WebServices.Data;
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.DirectoryServices.AccountManagement;

namespace MelraRen
{
    public interface IAlvaNoObj
    {
        EuEWSID ID { get; set; }
        string Attributes { get; set; }
        string GetAttribute(string key);
        void SetAttribute(string key, string value);

        long Initialize();

        void UnInitialize();
    }

    public interface IAlvaNoFolder : IAlvaNoObj
    {
        long FolderCount();

        IAlvaNoFolder GetFolder(long nIndex);

        /// <summary>
        /// Reports success through the bool and returns the folder through the out parameter.
        /// </summary>
        bool GetFolder2(EuEWSID id, out IAlvaNoFolder folder);

        long EmailCount();

        IAlvaNoEmail GetEmail(long nIndex);

        IAlvaNoFolder Createfolder(string name, string objclass);

        IAlvaNoEmail CreateEmail(string objclass, byte[] content);

        IAlvaNoEmail CreateEmailFromPropSTM(string objclass,
                byte[] content);
    }

    [ComVisible(true)]
    [Guid("39FC2E89-36BB-4D24-880D-11DE6BD208F6")]
    public interface IAlvaNoEmail : IAlvaNoObj
    {
        byte[] body { get; set; }

        byte[] GetContent();
    }

    [ComVisible(true)]
    [Guid("041BE164-104F-4866-ACDF-78378B971F27")]
    public interface IAlvaNoMailbox : IAlvaNoFolder
    {
        /// <summary>
        /// Unlike GetFolder2, signals its outcome with a long and looks the folder up by a path
        /// string.
        /// </summary>
        long GetFolder3(string path, out IAlvaNoFolder folder);
    }

    [ComVisible(true)]
    [Guid("23A81ED7-2E31-48EC-A68B-B33BD243BD50")]
    public interface IAlvaNoExchange
    {
        long Connect(string server, string domain, string username,
                string password, bool trace);

        IAlvaNoMailbox OpenMailBox(string MaiboxAdress);
    }

    public enum EuItemFlag
    {
        /// <summary>
        /// Values are distinct bits, so they combine: IsNotDraft | IsRead gives 3.
        /// </summary>
        IsNotDraft = 0x01,
        IsRead = 0x02,
    }

    public enum EuNodeType
    {
        EuUnknown = 0,
        EuFolder = 1,
        EuMessage = 2,
    }

    public enum ParseState
    {
        ps_obj, ps_str, ps_key
    }
}
