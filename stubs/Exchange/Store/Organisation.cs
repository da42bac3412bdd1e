// Stand-in for an Exchange organisation and its Active Directory: one organisation kept on disk in
// the folder named by EXCHANGE_STANDIN_ROOT (organisation.xml: domain, version, servers, users).
// The EWS, PowerShell and DirectoryServices stand-ins all read and write it through this class.
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace ExchangeStandIn
{
    public class DirectoryUser
    {
        public string AccountName;
        public string DisplayName;
        public string SmtpAddress;
        public string Password;
        public List<string> Roles = new List<string>();
    }

    public class Organisation
    {
        public string Domain;
        /// <summary>"2007" or "2010": which management snap-in the organisation's servers have.</summary>
        public string Version;
        public List<string> Servers = new List<string>();
        public List<DirectoryUser> Users = new List<DirectoryUser>();

        public static string Root
        {
            get { return Environment.GetEnvironmentVariable("EXCHANGE_STANDIN_ROOT"); }
        }

        static string FilePath
        {
            get { return Path.Combine(Root, "organisation.xml"); }
        }

        /// <summary>The organisation under Root, or null where none was created.</summary>
        public static Organisation Open()
        {
            if (string.IsNullOrEmpty(Root) || !File.Exists(FilePath))
                return null;
            using (Stream s = File.OpenRead(FilePath))
                return (Organisation)new XmlSerializer(typeof(Organisation)).Deserialize(s);
        }

        public static Organisation Create(string domain, string version, string server)
        {
            Organisation org = new Organisation { Domain = domain, Version = version };
            org.Servers.Add(server);
            Directory.CreateDirectory(Root);
            org.Save();
            return org;
        }

        public void Save()
        {
            using (Stream s = File.Create(FilePath))
                new XmlSerializer(typeof(Organisation)).Serialize(s, this);
        }

        public DirectoryUser AddUser(string account, string displayName, string smtp, string password, params string[] roles)
        {
            DirectoryUser user = new DirectoryUser { AccountName = account, DisplayName = displayName, SmtpAddress = smtp, Password = password };
            user.Roles.AddRange(roles);
            Users.Add(user);
            Save();
            return user;
        }

        /// <summary>By account name (bare, DOMAIN\name or name@domain), SMTP address or display name.</summary>
        public DirectoryUser FindUser(string name)
        {
            if (name == null)
                return null;
            string bare = name.Substring(name.IndexOf('\\') + 1);
            foreach (DirectoryUser u in Users)
            {
                if (Same(u.AccountName, bare) || Same(u.SmtpAddress, name) || Same(u.DisplayName, name)
                    || Same(u.AccountName + "@" + Domain, name))
                    return u;
            }
            return null;
        }

        /// <summary>The user these credentials name, or null when the directory refuses them.</summary>
        public DirectoryUser Authenticate(string name, string password)
        {
            DirectoryUser u = FindUser(name);
            return u != null && u.Password == password ? u : null;
        }

        public bool HasServer(string server)
        {
            return Servers.Exists(s => Same(s, server));
        }

        static bool Same(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }
    }
}
