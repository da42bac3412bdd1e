/*
 * Resolves mailbox names to Exchange impersonation identities and checks that the connected
 * account may impersonate at all. ReLoadAllSmtpAdress fills a static map from lower-cased display
 * names to mail addresses, and both CheckExchangeValid and the constructor read that map, so it
 * has to be loaded first; Connect does this. Each instance holds one impersonation id and a
 * service reference. Service() switches the service to that id before returning it, because
 * CheckExchangeValid also changes the service's impersonation setting.
 */
using Microsoft.Exchange.WebServices.Data;
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.DirectoryServices.AccountManagement;
using System.DirectoryServices.ActiveDirectory;
using System.Globalization;
using System.Linq;

namespace MelraRen
{
    public class CServiceImperson
    {
        /// <summary>
        /// Caches the "@..." suffix of the current user's email address, computed by the first
        /// constructor call that needs it; it stays null while that address has no '@'.
        /// </summary>
        private static string domain = null;
        /// <summary>
        /// Keys are lower-cased display names, so a later entry with the same lower-cased name
        /// overwrites an earlier one. Nothing is ever removed, so a reload adds to or updates the
        /// previous contents.
        /// </summary>
        private static Dictionary<string, string> smtpAdress = new Dictionary<string, string>();
        // <summary>
        /// Loads smtp address.
        /// </summary>
        public static void ReLoadAllSmtpAdress()
        {
            try
            {
                DirectorySearcher search = new DirectorySearcher();

                // Setting a page size makes FindAll page through the results, so the search can
                // return more entries than one query page allows.
                search.PageSize = 1000;
                search.Filter = "DisplayName=*";
                SearchResultCollection results = search.FindAll();
          
                CAlvaNoLog.WriteLogFile(string.Format("parse stmp adress, Count:{0}", results.Count));
                foreach (SearchResult result in results)
                {
                    if (result.Properties.Contains("DisplayName") && result.Properties.Contains("mail"))
                    {
                        // Only the first value of each property is used; a display name "Ann Lee"
                        // is stored under the key "ann lee".
                        smtpAdress[result.Properties["DisplayName"][0].ToString().ToLower()] = result.Properties["mail"][0].ToString();
                    }
                }
                CAlvaNoLog.WriteLogFile(string.Format("parse stmp adress, valid Count:{0}", smtpAdress.Count));
            }
            catch (Exception e)
            {
                CAlvaNoLog.WriteLogFile(string.Format("parse stmp adress fail, error:{0}", e.Message));
            }
        }
        /// <summary>
        /// check 
        /// 1) have privelege to access exchange server
        /// 2) have privelege to access all user mail folder
        /// 
        /// </summary>
        /// <param name="service"></param>
        /// <returns></returns>
        public static bool CheckExchangeValid(ExchangeService service, string username)
        {
            bool valid = false;
            try
            {
                DirectorySearcher search = new DirectorySearcher();
                // username goes into the filter as given; with default credentials Connect passes
                // the current principal's name.
                search.Filter = string.Format(CultureInfo.CurrentCulture, "sAMAccountName={0}", username);
                SearchResult result = search.FindOne();

                // When the account has no mail attribute, lists no folders, or the lookup throws,
                // control falls through to the per-address loop below.
                if (result != null && result.Properties.Contains("mail"))
                {
                    Mailbox mailbox = new Mailbox(result.Properties["mail"][0].ToString());
                    // Mailboxes are opened by impersonation, so the account's own address is
                    // impersonated here as well; like the fallback's, it stays set on the service.
                    service.ImpersonatedUserId = new ImpersonatedUserId(ConnectingIdType.SmtpAddress, mailbox.Address);
                    // find it's 50 sub folder at most, actually, the findfolder here is oblique,
                    // because we don't have the necessary policy to do this
                    FolderId fid = new FolderId(WellKnownFolderName.MsgFolderRoot);
                    var view = new FolderView(50, 0);
                    FindFoldersResults results = service.FindFolders(fid, view);

                    // The first check passes when the connecting account, impersonating its own
                    // address, can list any folder under that message root.
                    if (results.Count() != 0)
                    {
                        valid = true;
                        return valid;
                    }
                }
            }
            catch (System.Exception ex)
            {
                CAlvaNoLog.WriteLogFile(string.Format("check exchange, error:{0}", ex.Message));
            }

            // Fallback: tries impersonating each known address in turn and stops at the first
            // whose message root lists any subfolder. Failures for single addresses are logged and
            // skipped, and an empty map leaves valid false. The last id tried stays on the
            // service.
            foreach (string email in smtpAdress.Values)
            {
                try
                {
                    service.ImpersonatedUserId = new ImpersonatedUserId(ConnectingIdType.SmtpAddress, email);
                    // find it's 50 sub folder at most, actually, the findfolder here is oblique,
                    // because we don't have the necessary policy to do this
                    FolderId fid = new FolderId(WellKnownFolderName.MsgFolderRoot);
                    var view = new FolderView(50, 0);
                    FindFoldersResults results = service.FindFolders(fid, view);

                    if (results.Count() != 0)
                    {
                        valid = true;
                        break;
                    }
                }
                catch (System.Exception ex)
                {
                    CAlvaNoLog.WriteLogFile(string.Format("check exchange, error:{0}", ex.Message));
                }
            }

            return valid;
        }

        /// <summary>
        /// Built once per instance and reused, so Service() can compare the service's current id
        /// against this same object.
        /// </summary>
        private ImpersonatedUserId impersonate = new ImpersonatedUserId();
        private ExchangeService serviceref;
        private string mailboxref;
        public CServiceImperson(ExchangeService service, string mailboxin)
        {
            string strmail = mailboxin;
            // A name found in the directory map is impersonated by its SMTP address. Any other
            // name stays a principal name, and gets the cached mail domain appended when it has no
            // '@': "ann" becomes "ann" plus that "@..." suffix, and a name that already contains
            // '@' is used unchanged.
            ConnectingIdType connectype = ConnectingIdType.PrincipalName;
            // using the stmp impersonation
            if (smtpAdress.ContainsKey(mailboxin.ToLower()))
            {
                strmail = smtpAdress[mailboxin.ToLower()];
                connectype = ConnectingIdType.SmtpAddress;
            }
            else if (strmail.IndexOf('@') < 0 )
            {
                if (domain == null)
                {
                    string[] emailparts = (UserPrincipal.Current.EmailAddress ?? "").Split('@');
                    if (emailparts.Length > 1)
                        domain = "@" + emailparts[1];
                }
                if(domain != null)
                    strmail = mailboxin + domain;
            }


            this.mailboxref = mailboxin;
            this.serviceref = service;
            this.impersonate.Id = strmail;
            this.impersonate.IdType = connectype;
        }

        public String Mailbox() {
            return this.mailboxref;
        }
        /// <summary>
        /// Returns the resolved id, which is an SMTP address only when the directory map matched;
        /// otherwise it is the principal name.
        /// </summary>
        public String StmpAdress() {
            return this.impersonate.Id;
        }
        public ExchangeService Service()
        {
            // Puts this instance's id back on the service when the service points elsewhere, since
            // CheckExchangeValid, and anything else holding the same service, can change it
            // between calls.
            if (this.serviceref.ImpersonatedUserId != this.impersonate)
                this.serviceref.ImpersonatedUserId = this.impersonate;

            return this.serviceref;
        }
        public void Log()
        {
            CAlvaNoLog.WriteLogFile(string.Format("mailbox:{0}, stmp adress:{1}, connectype:{2}", this.mailboxref, this.impersonate.Id, this.impersonate.IdType)); 
        }
    }
}
