// Stand-in for System.DirectoryServices.AccountManagement: UserPrincipal.Current is the directory
// user of the Exchange stand-in (EXCHANGE_STANDIN_ROOT) whose account is the current OS user.
// Name is the account's common name, which this directory keeps equal to the account name.
using System;
using ExchangeStandIn;

[assembly: System.Reflection.AssemblyVersion("4.0.0.0")]

namespace System.DirectoryServices.AccountManagement
{
    public class UserPrincipal
    {
        public string Name { get; private set; }
        public string EmailAddress { get; private set; }

        public static UserPrincipal Current
        {
            get
            {
                Organisation org = Organisation.Open();
                DirectoryUser u = org == null ? null : org.FindUser(Environment.UserName);
                if (u == null)
                    throw new InvalidOperationException("The current user " + Environment.UserName + " is not in the domain's directory.");
                return new UserPrincipal { Name = u.AccountName, EmailAddress = u.SmtpAddress };
            }
        }
    }
}
