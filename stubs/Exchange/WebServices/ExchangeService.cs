// Stand-in for the Exchange Web Services managed API (Microsoft.Exchange.WebServices.Data), called
// members only: each request is checked against the Exchange stand-in's directory (credentials,
// default credentials = the current OS user, impersonation needing the ApplicationImpersonation
// role) and served from its mailbox store under EXCHANGE_STANDIN_ROOT.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using ExchangeStandIn;

namespace Microsoft.Exchange.WebServices.Data
{
    public enum ExchangeVersion { Exchange2007_SP1 = 0, Exchange2010 = 1, Exchange2010_SP1 = 2, Exchange2010_SP2 = 3 }

    public enum ConnectingIdType { PrincipalName = 0, SID = 1, SmtpAddress = 2 }

    public interface ITraceListener
    {
        void Trace(string traceType, string traceMessage);
    }

    public abstract class ExchangeCredentials
    {
        public static implicit operator ExchangeCredentials(NetworkCredential credentials)
        {
            return new WebCredentials(credentials);
        }
    }

    public class WebCredentials : ExchangeCredentials
    {
        public WebCredentials(ICredentials credentials) { Credentials = credentials; }
        public ICredentials Credentials { get; private set; }
    }

    public class ImpersonatedUserId
    {
        public ImpersonatedUserId() { }
        public ImpersonatedUserId(ConnectingIdType idType, string id) { IdType = idType; Id = id; }
        public string Id { get; set; }
        public ConnectingIdType IdType { get; set; }
    }

    public class Mailbox
    {
        public Mailbox(string smtpAddress) { Address = smtpAddress; }
        public string Address { get; set; }
        public override string ToString() { return Address; }
    }

    public class ServiceLocalException : Exception
    {
        public ServiceLocalException(string message) : base(message) { }
    }

    public class ServiceObjectPropertyException : ServiceLocalException
    {
        public ServiceObjectPropertyException(string message) : base(message) { }
    }

    /// <summary>The request did not get through (connection or authentication).</summary>
    public class ServiceRequestException : Exception
    {
        public ServiceRequestException(string message) : base(message) { }
    }

    /// <summary>The server answered with an error.</summary>
    public class ServiceResponseException : Exception
    {
        public ServiceResponseException(string message) : base(message) { }
    }

    public class ExchangeService
    {
        /// <summary>
        /// The requested version and time zone are ignored here, whereas EWS keeps them and
        /// converts times by that time zone.
        /// </summary>
        public ExchangeService(ExchangeVersion requestedServerVersion, TimeZoneInfo timeZone) { }

        public Uri Url { get; set; }
        public ExchangeCredentials Credentials { get; set; }
        public bool UseDefaultCredentials { get; set; }
        /// <summary>
        /// UserAgent, ReturnClientRequestId, SendClientLatencies, EnableScpLookup, PreAuthenticate
        /// and TraceEnablePrettyPrinting are kept but never read.
        /// </summary>
        public string UserAgent { get; set; }
        public bool ReturnClientRequestId { get; set; }
        public bool SendClientLatencies { get; set; }
        public bool EnableScpLookup { get; set; }
        public bool PreAuthenticate { get; set; }
        public bool TraceEnabled { get; set; }
        public bool TraceEnablePrettyPrinting { get; set; }
        public ITraceListener TraceListener { get; set; }
        public ImpersonatedUserId ImpersonatedUserId { get; set; }

        public FindFoldersResults FindFolders(FolderId parentFolderId, FolderView view)
        {
            DirectoryUser user = Request("FindFolder", parentFolderId);
            List<StoreFolder> all = Mailboxes.SubFolders(Folder(parentFolderId, user));
            return new FindFoldersResults(all.Skip(view.Offset).Take(view.PageSize).Select(f => Data.Folder.FromStore(this, f)), view.Offset + view.PageSize < all.Count);
        }

        public FindItemsResults<Item> FindItems(FolderId parentFolderId, ItemView view)
        {
            DirectoryUser user = Request("FindItem", parentFolderId);
            List<StoreItem> all = Mailboxes.Items(Folder(parentFolderId, user));
            PropertySet found = new PropertySet(BasePropertySet.FirstClassProperties) { excluded = { "Body", "MimeContent" } };
            return new FindItemsResults<Item>(all.Skip(view.Offset).Take(view.PageSize).Select(i => Item.FromStore(this, i, found)), view.Offset + view.PageSize < all.Count);
        }

        /// <summary>
        /// One request to the server: traced, authenticated against the directory and impersonated
        /// as asked; returns the mailbox user the request acts for.
        /// </summary>
        internal DirectoryUser Request(string operation, object target)
        {
            // Only a one-line summary of each request is traced here, never the SOAP XML or any
            // response as EWS traces them.
            if (TraceEnabled && TraceListener != null)
                TraceListener.Trace("EwsRequest", string.Format("<{0} Url=\"{1}\" Target=\"{2}\" Impersonating=\"{3}\" />", operation, Url, target, ImpersonatedUserId == null ? "" : ImpersonatedUserId.Id));
            if (Url == null)
                throw new ServiceLocalException("The Url property on the ExchangeService object must be set.");
            Organisation org = Organisation.Open();
            if (org == null || !org.HasServer(Url.Host))
                throw new ServiceRequestException("The request failed. Unable to connect to the remote server");
            NetworkCredential nc = UseDefaultCredentials || !(Credentials is WebCredentials) ? null
                : ((WebCredentials)Credentials).Credentials.GetCredential(Url, "Basic");
            DirectoryUser caller;
            // Default credentials are not checked against a password here: the directory user
            // whose account matches the current OS user name is taken as the caller.
            if (nc == null || nc.UserName.Length == 0)
                caller = org.FindUser(Environment.UserName);
            else if (nc.Domain.Length == 0 || string.Equals(nc.Domain, org.Domain, StringComparison.OrdinalIgnoreCase)
                || string.Equals(nc.Domain, org.Domain.Split('.')[0], StringComparison.OrdinalIgnoreCase))
                caller = org.Authenticate(nc.UserName, nc.Password);
            else
                caller = null;
            if (caller == null)
                throw new ServiceRequestException("The request failed. The remote server returned an error: (401) Unauthorized.");
            if (ImpersonatedUserId == null)
                return caller;
            if (!caller.Roles.Contains("ApplicationImpersonation", StringComparer.OrdinalIgnoreCase))
                throw new ServiceResponseException("The account does not have permission to impersonate the requested user.");
            // ImpersonatedUserId.IdType is ignored here; the id is matched as account name, SMTP
            // address or display name alike.
            DirectoryUser user = org.FindUser(ImpersonatedUserId.Id);
            if (user == null)
                throw new ServiceResponseException("The SMTP address has no mailbox associated with it.");
            return user;
        }

        /// <summary>The folder an id names, which must be in the acting user's mailbox.</summary>
        internal StoreFolder Folder(FolderId id, DirectoryUser user)
        {
            StoreFolder folder;
            if (id.FolderName.HasValue)
            {
                DirectoryUser owner = id.Mailbox == null ? user : Organisation.Open().FindUser(id.Mailbox.Address);
                if (owner == null)
                    throw new ServiceResponseException("The SMTP address has no mailbox associated with it.");
                folder = Mailboxes.WellKnown(owner, id.FolderName.Value.ToString().ToLowerInvariant());
            }
            else
                folder = Mailboxes.Folder(id.UniqueId);
            if (folder == null)
                throw new ServiceResponseException("The specified folder could not be found in the store.");
            CheckAccess(folder, user);
            return folder;
        }

        internal static void CheckAccess(StoreFolder folder, DirectoryUser user)
        {
            // Only the acting user's own folders are reachable here; Exchange folder permissions
            // and delegate access are not modelled.
            if (!string.Equals(folder.Owner, user.AccountName, StringComparison.OrdinalIgnoreCase))
                throw new ServiceResponseException("Access is denied. Check credentials and try again.");
        }
    }
}
