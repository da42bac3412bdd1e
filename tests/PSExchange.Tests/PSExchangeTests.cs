using System;
using System.IO;
using System.Management.Automation.Runspaces;
using ExchangeStandIn;
using PSExchange;
using Xunit;

namespace PSExchange.Tests
{
    // One class, so the tests never run side by side over the process-wide EXCHANGE_STANDIN_ROOT.
    public class PSExchangeTests : IDisposable
    {
        const string Server = "exch01.contoso.local";
        /// <summary>
        /// Null until NewOrganisation runs; Directory.Exists returns false for null, so an early
        /// Dispose does nothing.
        /// </summary>
        string root;

        public void Dispose()
        {
            if (Directory.Exists(root))
                Directory.Delete(root, true);
        }

        void NewOrganisation(string version)
        {
            // Deletes the previous organisation's folder, because one test creates two
            // organisations in a row.
            Dispose();
            root = Path.Combine(Path.GetTempPath(), "psx-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("EXCHANGE_STANDIN_ROOT", root);
            // A null version sets the root but creates no organisation, which the failure test
            // needs.
            if (version == null)
                return;
            Organisation org = Organisation.Create("contoso.local", version, Server);
            // The password contains a single quote, and the remote logins below succeed only if it
            // is passed through intact.
            org.AddUser("backup", "Backup Operator", "backup@contoso.local", "P@ss'1", "ApplicationImpersonation");
            org.AddUser("jsmith", "John Smith", "john.smith@contoso.local", "pw2");
        }

        [Fact]
        public void PS_RunsACommandAndGivesItsRows()
        {
            NewOrganisation("2010");
            PS ps = new PS();
            Assert.Equal(0, ps.Initialize("", "", "", ""));
            DataCollection rows = ps.RunCmd("Get-User", "Name|WindowsEmailAddress");
            Assert.Equal(2, rows.Count());
            // A key outside the filter, or a row index past the end, reads as an empty string.
            Assert.Equal("john.smith@contoso.local", rows.GetByKeyInLine(1, "WindowsEmailAddress"));
            Assert.Equal("", rows.GetByKeyInLine(1, "SamAccountName"));
            Assert.Equal("", rows.GetByKeyInLine(2, "Name"));
            Assert.Equal("Name:Backup Operator|WindowsEmailAddress:backup@contoso.local|", rows.GetLine(0));
            // Captured before UnInitialize so that its state can be checked afterwards.
            Runspace shell = Runspace.DefaultRunspace;
            Assert.Equal(0, ps.UnInitialize());
            // UnInitialize closes the runspaces that Initialize opened.
            Assert.Equal(RunspaceState.Closed, shell.RunspaceStateInfo.State);
        }

        [Fact]
        public void LPSExchange_RunsCmdletsDirectly_AndAnUnknownCmdletGivesNull()
        {
            NewOrganisation("2010");
            LPSExchange l = new LPSExchange();
            Assert.Equal(0, l.Initialize(null, null, null, null));
            DataCollection rows = l.RunCmd("get-user -identity:'CONTOSO\\jsmith'", "SamAccountName|UserPrincipalName");
            Assert.Equal("SamAccountName:jsmith|UserPrincipalName:jsmith@contoso.local|", rows.GetLine(0));
            Assert.Equal(1, rows.Count());
            // An identity with no match gives an empty collection, not null.
            Assert.Equal(0, l.RunCmd("Get-User -Identity 'nobody'", "Name").Count());
            // A cmdlet the local side does not provide gives null.
            Assert.Null(l.RunCmd("Get-Mailbox -Identity jsmith", "Name"));
            l.UnInitialize();
            Assert.Null(l.RunCmd("Get-User", "Name"));
        }

        [Fact]
        public void RPSExchange_OpensOnlyForTheOrganisationsServerAndGoodCredentials()
        {
            NewOrganisation("2010");
            RPSExchange r = new RPSExchange();
            Assert.Equal(0, r.Initialize(Server, "CONTOSO", "backup", "P@ss'1"));
            DataCollection rows = r.RunCmd("Get-ManagementRoleAssignment -Role 'ApplicationImpersonation'", "RoleAssigneeName");
            Assert.Equal("RoleAssigneeName:Backup Operator|", rows.GetLine(0));
            Assert.Equal(1, rows.Count());

            // The password, the domain and the server are each changed in turn, and every such
            // mismatch gives -1.
            Assert.Equal(-1, new RPSExchange().Initialize(Server, "CONTOSO", "backup", "wrong"));
            Assert.Equal(-1, new RPSExchange().Initialize(Server, "FABRIKAM", "backup", "P@ss'1"));
            Assert.Equal(-1, new RPSExchange().Initialize("other.contoso.local", "", "backup", "P@ss'1"));
        }

        [Fact]
        public void RunCmd_KeepsEveryNameOfTheFilter_AndAnEmptyFilterKeepsNone()
        {
            NewOrganisation("2010");
            LPSExchange l = new LPSExchange();
            l.Initialize(null, null, null, null);
            RPSExchange r = new RPSExchange();
            // An empty domain together with a user principal name also logs in.
            r.Initialize(Server, "", "backup@contoso.local", "P@ss'1");
            foreach (IPSExchange x in new IPSExchange[] { l, r })
            {
                DataCollection rows = x.RunCmd("Get-User -Identity jsmith", "Name|SamAccountName|WindowsEmailAddress");
                Assert.Equal("Name:John Smith|SamAccountName:jsmith|WindowsEmailAddress:john.smith@contoso.local|", rows.GetLine(0));
            }
            // The local side drops rows left empty; the remote side keeps one row per object.
            Assert.Equal(0, l.RunCmd("Get-User", "").Count());
            DataCollection empty = r.RunCmd("Get-User", "");
            // The remote side returns one empty line for each of the two users.
            Assert.Equal(2, empty.Count());
            Assert.Equal("", empty.GetLine(0));
        }

        [Fact]
        public void Initialize_FailsWithoutAnOrganisation()
        {
            NewOrganisation(null);
            PS ps = new PS();
            // Without an organisation, Initialize fails and RunCmd then gives null.
            Assert.Equal(-1, ps.Initialize("", "", "", ""));
            Assert.Null(ps.RunCmd("Get-User", "Name"));
            Assert.Equal(-1, new RPSExchange().Initialize(Server, "", "backup", "P@ss'1"));
        }

        [Fact]
        public void Initialize_FallsBackFromThe2007SnapInTo2010()
        {
            NewOrganisation("2010");
            Assert.Equal(0, new PS().Initialize("", "", "", ""));
            // Exchange 2007's snap-in loads, but its shell has no Get-ManagementRoleAssignment (RBAC
            // came with 2010), so the probe fails and the 2010 snap-in is not there either.
            NewOrganisation("2007");
            Assert.Equal(-1, new PS().Initialize("", "", "", ""));
        }
    }
}
