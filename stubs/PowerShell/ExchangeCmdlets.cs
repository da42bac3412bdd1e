// Stand-in for the Exchange management cmdlets the project runs, working on the stand-in
// organisation's directory (EXCHANGE_STANDIN_ROOT): Get-User (Exchange 2007 and 2010) and
// Get-ManagementRoleAssignment (role-based access control, Exchange 2010 only), with the property
// names Exchange gives their output. Parameters bind by full name or position; any other command is
// not found, as in PowerShell.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using ExchangeStandIn;

namespace System.Management.Automation.Runspaces
{
    static class ExchangeCmdlets
    {
        sealed class ParameterDef
        {
            public string Name;
            public string Type;
            public int Position = -1;
        }

        /// <summary>
        /// Only Identity is accepted, so any other Get-User parameter that Exchange has, such as
        /// ResultSize or Filter, gets the not-found error from Bind.
        /// </summary>
        static readonly ParameterDef[] GetUserParameters =
        {
            new ParameterDef { Name = "Identity", Type = "Microsoft.Exchange.Configuration.Tasks.UserIdParameter", Position = 0 },
        };

        static readonly ParameterDef[] GetRoleAssignmentParameters =
        {
            new ParameterDef { Name = "Identity", Type = "Microsoft.Exchange.Configuration.Tasks.RoleAssignmentIdParameter", Position = 0 },
            new ParameterDef { Name = "Role", Type = "Microsoft.Exchange.Configuration.Tasks.RoleIdParameter" },
        };

        public static Collection<PSObject> Run(string exchangeVersion, CommandLine line)
        {
            Collection<PSObject> output = new Collection<PSObject>();
            if (line.Name == null)
                return output;
            bool isGetUser = Same(line.Name, "Get-User") && exchangeVersion != null;
            bool isGetRoleAssignment = Same(line.Name, "Get-ManagementRoleAssignment") && exchangeVersion == "2010";
            if (!isGetUser && !isGetRoleAssignment)
                throw new RuntimeException(string.Format("The term '{0}' is not recognized as the name of a cmdlet, function, script file, or operable program. Check the spelling of the name, or if a path was included, verify that the path is correct and try again.", line.Name));

            Dictionary<string, string> args = Bind(isGetUser ? GetUserParameters : GetRoleAssignmentParameters, line);
            Organisation org = Organisation.Open();
            if (org == null)
                throw new RuntimeException("Active Directory operation failed. The server is not operational.");
            string identity = args.ContainsKey("Identity") ? args["Identity"] : null;
            // Unlike Exchange, which returns at most 1000 users unless ResultSize is raised, this
            // stub returns every user in the organisation.
            if (isGetUser)
            {
                // An identity that matches nobody is a non-terminating error: nothing is returned.
                foreach (DirectoryUser u in org.Users)
                    if (identity == null || org.FindUser(identity) == u)
                        output.Add(UserObject(org, u));
                return output;
            }
            string role = args.ContainsKey("Role") ? args["Role"] : null;
            foreach (DirectoryUser u in org.Users)
            {
                foreach (string r in u.Roles)
                {
                    string name = r + "-" + UserName(u);
                    if ((role == null || Same(role, r)) && (identity == null || Same(identity, name)))
                        output.Add(RoleAssignmentObject(org, u, r, name));
                }
            }
            return output;
        }

        static string UserName(DirectoryUser u)
        {
            return string.IsNullOrEmpty(u.DisplayName) ? u.AccountName : u.DisplayName;
        }

        static string UserIdentity(Organisation org, DirectoryUser u)
        {
            return org.Domain + "/Users/" + UserName(u);
        }

        static PSObject UserObject(Organisation org, DirectoryUser u)
        {
            string dc = string.Join(",", org.Domain.Split('.').Select(p => "DC=" + p));
            // Identity is a plain string here, where Exchange gives an ADObjectId; RecipientType,
            // RecipientTypeDetails and IsValid are fixed values in this stub, not read from the
            // directory.
            return Object(
                "Identity", UserIdentity(org, u),
                "Name", UserName(u),
                "DisplayName", u.DisplayName,
                "SamAccountName", u.AccountName,
                "UserPrincipalName", u.AccountName + "@" + org.Domain,
                "WindowsEmailAddress", u.SmtpAddress,
                "RecipientType", "UserMailbox",
                "RecipientTypeDetails", "UserMailbox",
                "OrganizationalUnit", org.Domain + "/Users",
                "DistinguishedName", "CN=" + UserName(u).Replace(",", "\\,") + ",CN=Users," + dc,
                "IsValid", true);
        }

        static PSObject RoleAssignmentObject(Organisation org, DirectoryUser u, string role, string name)
        {
            // AssignmentMethod, Enabled, both write scopes and IsValid are fixed here, while
            // Exchange reports each assignment's own values.
            return Object(
                "Identity", name,
                "Name", name,
                "Role", role,
                "RoleAssignee", UserIdentity(org, u),
                "RoleAssigneeName", UserName(u),
                "RoleAssigneeType", "User",
                "AssignmentMethod", "Direct",
                "Enabled", true,
                "RecipientWriteScope", "Organization",
                "ConfigWriteScope", "OrganizationConfig",
                "IsValid", true);
        }

        static PSObject Object(params object[] namesAndValues)
        {
            PSObject o = new PSObject();
            for (int i = 0; i < namesAndValues.Length; i += 2)
                o.Properties.Add(new PSNoteProperty((string)namesAndValues[i], namesAndValues[i + 1]));
            return o;
        }

        static Dictionary<string, string> Bind(ParameterDef[] defs, CommandLine line)
        {
            Dictionary<string, string> bound = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            int position = 0;
            for (int i = 0; i < line.Elements.Count; i++)
            {
                CommandElement e = line.Elements[i];
                if (e.ParameterName != null)
                {
                    ParameterDef def = defs.FirstOrDefault(d => Same(d.Name, e.ParameterName));
                    if (def == null)
                        throw new RuntimeException(string.Format("A parameter cannot be found that matches parameter name '{0}'.", e.ParameterName));
                    string value = e.Value;
                    if (!e.HasColonValue)
                    {
                        if (i + 1 >= line.Elements.Count || line.Elements[i + 1].ParameterName != null)
                            throw new RuntimeException(string.Format("Missing an argument for parameter '{0}'. Specify a parameter of type '{1}' and try again.", def.Name, def.Type));
                        value = line.Elements[++i].Value;
                    }
                    // A parameter given twice keeps its last value here, while PowerShell refuses
                    // the command with an error that the parameter is specified more than once.
                    bound[def.Name] = value;
                }
                else
                {
                    while (position < defs.Length && (defs[position].Position < 0 || bound.ContainsKey(defs[position].Name)))
                        position++;
                    if (position >= defs.Length)
                        throw new RuntimeException(string.Format("A positional parameter cannot be found that accepts argument '{0}'.", e.Value));
                    bound[defs[position].Name] = e.Value;
                }
            }
            return bound;
        }

        static bool Same(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }
    }
}
