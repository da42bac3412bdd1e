// Stand-in for PowerShell 1-5's hosting API (System.Management.Automation): objects, properties,
// credentials and the exceptions PowerShell throws, as far as 006_PSExchange and 001_MelraRen call them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security;

namespace System.Management.Automation
{
    public class PSObject
    {
        readonly PSMemberInfoCollection<PSPropertyInfo> properties = new PSMemberInfoCollection<PSPropertyInfo>();

        public PSMemberInfoCollection<PSPropertyInfo> Properties
        {
            get { return properties; }
        }
    }

    public abstract class PSPropertyInfo
    {
        public string Name { get; protected set; }
        public abstract object Value { get; set; }
    }

    public class PSNoteProperty : PSPropertyInfo
    {
        public PSNoteProperty(string name, object value)
        {
            Name = name;
            Value = value;
        }

        public override object Value { get; set; }
    }

    public class PSMemberInfoCollection<T> : IEnumerable<T> where T : PSPropertyInfo
    {
        readonly List<T> members = new List<T>();

        /// <summary>
        /// Unlike PowerShell, whose collection throws when a member with the same name is already
        /// present, this stub appends the duplicate, and the indexer then returns the first one
        /// added.
        /// </summary>
        public void Add(T member)
        {
            members.Add(member);
        }

        public T this[string name]
        {
            get { return members.Find(m => string.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }

        public IEnumerator<T> GetEnumerator()
        {
            return members.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public sealed class PSCredential
    {
        public PSCredential(string userName, SecureString password)
        {
            UserName = userName;
            Password = password;
        }

        public string UserName { get; private set; }
        public SecureString Password { get; private set; }

        internal string PlainPassword()
        {
            IntPtr p = Marshal.SecureStringToGlobalAllocUnicode(Password);
            try { return Marshal.PtrToStringUni(p); }
            finally { Marshal.ZeroFreeGlobalAllocUnicode(p); }
        }
    }

    public class PSSnapInInfo
    {
        internal PSSnapInInfo(string name) { Name = name; }
        public string Name { get; private set; }
    }

    public class RuntimeException : SystemException
    {
        public RuntimeException(string message) : base(message) { }
    }

    public class PSSnapInException : RuntimeException
    {
        public PSSnapInException(string message) : base(message) { }
    }
}
