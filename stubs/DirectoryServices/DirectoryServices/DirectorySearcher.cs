// Stand-in for System.DirectoryServices (Active Directory search): DirectorySearcher runs a single
// LDAP term "(attr=value)" ('*' as wildcard) over the users of the Exchange stand-in's directory
// (ExchangeStandIn.Organisation under EXCHANGE_STANDIN_ROOT). Called members only.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using ExchangeStandIn;

[assembly: System.Reflection.AssemblyVersion("4.0.0.0")]

namespace System.DirectoryServices
{
    public class DirectorySearcher
    {
        public string Filter { get; set; }
        /// <summary>
        /// PageSize is never read in this stub; the real DirectorySearcher uses it to request
        /// results in pages.
        /// </summary>
        public int PageSize { get; set; }

        /// <summary>
        /// Only a single attribute=value term is understood here, with '*' matching any run of
        /// characters case-insensitively, whereas the real class accepts full LDAP filter syntax
        /// including &amp;, | and !.
        /// </summary>
        public SearchResultCollection FindAll()
        {
            Organisation org = Organisation.Open();
            if (org == null)
                throw new COMException("The specified domain either does not exist or could not be contacted.", unchecked((int)0x8007054B));
            // A null or empty Filter fails this match and throws here, while the real class
            // defaults to (objectClass=*).
            Match m = Regex.Match(Filter ?? "", @"^\(?\s*([A-Za-z-]+)\s*=\s*([^()]*?)\s*\)?$");
            if (!m.Success)
                throw new ArgumentException("The (" + Filter + ") search filter is invalid.");
            Regex value = new Regex("^" + Regex.Escape(m.Groups[2].Value).Replace(@"\*", ".*") + "$", RegexOptions.IgnoreCase);
            SearchResultCollection results = new SearchResultCollection();
            foreach (DirectoryUser u in org.Users)
            {
                SearchResult r = new SearchResult(u, org.Domain);
                if (r.Properties.Contains(m.Groups[1].Value) && value.IsMatch(r.Properties[m.Groups[1].Value][0].ToString()))
                    results.list.Add(r);
            }
            return results;
        }

        public SearchResult FindOne()
        {
            SearchResultCollection all = FindAll();
            return all.Count == 0 ? null : all.list[0];
        }
    }

    public class SearchResultCollection : IEnumerable
    {
        internal List<SearchResult> list = new List<SearchResult>();
        public int Count { get { return list.Count; } }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class SearchResult
    {
        internal SearchResult(DirectoryUser u, string domain)
        {
            Properties = new ResultPropertyCollection();
            Properties.Set("samaccountname", u.AccountName);
            Properties.Set("cn", u.AccountName);
            Properties.Set("name", u.AccountName);
            Properties.Set("displayname", u.DisplayName);
            Properties.Set("mail", u.SmtpAddress);
            Properties.Set("userprincipalname", u.AccountName + "@" + domain);
        }

        public ResultPropertyCollection Properties { get; private set; }
    }

    /// <summary>Attribute names are case-insensitive, as in Active Directory; unset ones are absent.</summary>
    public class ResultPropertyCollection
    {
        Dictionary<string, ResultPropertyValueCollection> values = new Dictionary<string, ResultPropertyValueCollection>(StringComparer.OrdinalIgnoreCase);

        internal void Set(string name, string value)
        {
            if (!string.IsNullOrEmpty(value))
                values[name] = new ResultPropertyValueCollection(value);
        }

        public bool Contains(string propertyName) { return values.ContainsKey(propertyName); }

        public ResultPropertyValueCollection this[string name]
        {
            get { return values.ContainsKey(name) ? values[name] : new ResultPropertyValueCollection(); }
        }
    }

    public class ResultPropertyValueCollection
    {
        List<object> values = new List<object>();
        internal ResultPropertyValueCollection(params object[] v) { values.AddRange(v); }
        public int Count { get { return values.Count; } }
        public object this[int index] { get { return values[index]; } }
    }
}

namespace System.DirectoryServices.ActiveDirectory
{
    // 001 imports this namespace without using a type of it; one real type keeps the import valid.
    public class ActiveDirectoryObjectNotFoundException : Exception
    {
    }
}
