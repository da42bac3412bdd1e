using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.DirectoryServices.AccountManagement;


namespace MelraRen
{
    /// <summary>
	/// CEUEWSMailboxPolicy  Mailbox policy for ews app, using this policy you can get maximum permission to manage mailbox
    /// using Power Shell script in CSDN
    /// PS script (Exchange 2010 Sp1 or later, for former exchange, we have to call ps get access rights)
    /// get-user -identity $strUser | select name | format-list
    /// add access rights:
    /// Add-ADPermission -Identity $strUserItem -User <submitting_account> -AccessRights ExtendedRight -ExtendedRights "Receive As" 
    /// Add-MailboxPermission -Identity $strUserItem -User "user name" -AccessRights Fullaccess -InheritanceType all
    /// this policy will be called before login
	/// </summary>

    internal class CAlvaNoMailboxAccessControl
    {
        public static string GetCurrentuser(Microsoft.Exchange.WebServices.Data.ExchangeService service)
        {
            // The cast assumes the service credentials are WebCredentials; any other credential
            // type throws InvalidCastException here.
            var webCredential = (Microsoft.Exchange.WebServices.Data.WebCredentials)service.Credentials;
            if (webCredential.Credentials is NetworkCredential)
                return ((NetworkCredential)webCredential.Credentials).UserName;
            else
                return CredentialCache.DefaultNetworkCredentials.UserName;
        }
        static CAlvaNoExchangePS exchangeps = new CAlvaNoExchangePS();

        // quote a value as a single literal PowerShell argument
        private static string QuoteArgument(string value)
        {
            // A null value becomes an empty quoted literal, so the command still parses instead of
            // losing an argument.
            if (value == null)
                return "''";
            // Doubling each embedded single quote keeps the value inside one single-quoted
            // PowerShell literal. For example, O'Neil becomes 'O''Neil'.
            return "'" + value.Replace("'", "''") + "'";
        }

        public static bool AddFullControl(string mailbox, string user)
        {
            // An empty user means the current principal; a null user throws here.
            if (user.Length == 0)
                user = UserPrincipal.Current.Name;

            List<Dictionary<string, string>> userresult = new List<Dictionary<string, string>>();
            string psscript = string.Format("get-user -identity {0}", QuoteArgument(mailbox));
            if (!exchangeps.RunScript(psscript, ref userresult))
                return false;
            // An empty result, or a first row with no non-empty Name, counts as failure; only the
            // first row is used when the lookup matches several users.
            if (userresult.Count() == 0 || !userresult[0].ContainsKey("Name") || userresult[0]["Name"].Length == 0)
                return false;

            string strName = userresult[0]["Name"];
            string psaddrole = string.Format("Add-MailboxPermission -Identity {0} -User {1} -AccessRights Fullaccess -InheritanceType all", QuoteArgument(strName), QuoteArgument(user));

            userresult.Clear();
            if (!exchangeps.RunScript(psaddrole, ref userresult))
                return false;
            return true;
        }
        /// <summary>
		/// can't delet the permission with powershell using the same method
		/// because they are dll calls in powershell, we can only support it by rebuilding a new powershell instance
        /// </summary>
        /// <param name="mailbox"></param>
        /// <param name="user"></param>
        public static void RemoveFullControl(string mailbox, string user)
        {
            // Here the empty-user fallback takes the default network credential's user name, while
            // AddFullControl uses the current principal's name.
            if (user.Length == 0)
            {
                user = CredentialCache.DefaultNetworkCredentials.UserName;
            }

            List<Dictionary<string, string>> userresult = new List<Dictionary<string, string>>();
            string psscript = string.Format("get-user -identity {0}", QuoteArgument(mailbox));
            if (!exchangeps.RunScript(psscript, ref userresult))
                return;
            // Nothing is reported on failure; the method returns quietly when the lookup returns
            // no usable Name.
            if (userresult.Count() == 0 || !userresult[0].ContainsKey("Name") || userresult[0]["Name"].Length == 0)
                return;

            string strName = userresult[0]["Name"];
            string psremoverole = string.Format("Remove-MailboxPermission -Identity {0} -User {1} -AccessRights FullAccess -InheritanceType All", QuoteArgument(strName), QuoteArgument(user));

            userresult.Clear();
            exchangeps.RunScript(psremoverole, ref userresult);
        }
    }
}
