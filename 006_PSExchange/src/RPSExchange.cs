/*
 * Runs PowerShell scripts on a remote Exchange server through a WS-Man connection, using HTTPS
 * with Basic authentication to the PowerShell path of the given host. Initialize stores the server
 * and account, opens and closes a test connection, then runs a role-assignment probe. Each RunCmd
 * opens a fresh runspace from the stored values, runs the script, and turns selected properties
 * into string rows. It then closes and disposes the runspace, so no connection is held between
 * calls and UnInitialize only clears the field.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.InteropServices;
using System.Security;
using System.Management.Automation;
using System.Management.Automation.Runspaces;


namespace PSExchange
{
    [ComVisible(true)]
    [Guid("23A81ED7-2E31-48EC-A68B-B33BD243BD50")]
    public class RPSExchange : IPSExchange
    {
        Runspace runspace = null;
        private string server;
        private string domain;
        private string username;
        private string password;


        /// <summary>
        /// Returns an opened runspace that the caller must close and dispose, or null when server,
        /// username or password is null or the connection fails.
        /// </summary>
        private Runspace CreateRunspace()
        {
            Runspace remoteRunspace = null;
            // Only null is rejected, so an empty password still goes through.
            if (server != null && username != null && password != null)//password could be empty
            {
                // Create a credential for the given user 
                SecureString securePassword = new SecureString();
                // PSCredential takes the password as a SecureString, filled one character at a
                // time.
                foreach (var c in password) securePassword.AppendChar(c);

                string accountName = username;
                if (domain != null && domain.Length > 0)
                    accountName = string.Format("{0}\\{1}", domain, username);

                PSCredential creds = new PSCredential(accountName, securePassword);

                // Set up a remote powershell connection to the exchange server 
                Uri uri = new UriBuilder
                {
                    Scheme = Uri.UriSchemeHttps,
                    Host = server,
                    Path = "PowerShell"
                }.Uri;

                try
                {
                    // The configuration name selects the Exchange session configuration at that
                    // endpoint.
                    WSManConnectionInfo connInfo = new WSManConnectionInfo(uri,
                        "http://schemas.microsoft.com/powershell/Microsoft.Exchange",
                        creds);
                    // 60000 ms, i.e. a 60-second idle timeout.
                    connInfo.IdleTimeout = 60000;
                    connInfo.AuthenticationMechanism = AuthenticationMechanism.Basic;
                    // Certificate authority and name checks stay on, so the host name must match
                    // the server certificate.
                    connInfo.SkipCACheck = false;
                    connInfo.SkipCNCheck = false;
                    connInfo.MaximumConnectionRedirectionCount = 4;
                    remoteRunspace = RunspaceFactory.CreateRunspace(connInfo);
                    remoteRunspace.Open();
                }
                catch (Exception ex)
                {
                    // If the constructor or factory throws, remoteRunspace is still null and there
                    // is nothing to close.
                    if (remoteRunspace != null && remoteRunspace.RunspaceStateInfo.State != RunspaceState.Closed)
                    {
                        remoteRunspace.Close();
                    }
                    if (remoteRunspace != null)
                        remoteRunspace.Dispose();
                    remoteRunspace = null;
                    GC.Collect();
                    // The log records the URI and the error; the caller only sees null.
                    CEuPSLog.WriteLogFile(string.Format("RPSExchange.CreateRunspace, {0}, failed with:{1}", uri.ToString(), ex.Message));
                }
            }
            return remoteRunspace;

        }

        /// <summary>
        /// Returns 0 when both the test connection and the probe succeed, -1 otherwise.
        /// </summary>
        public long Initialize(string _server, string _domain, string _username, string _password)
        {
            long lRet = 0;
            server = _server;
            domain = _domain;
            username = _username;
            password = _password;
            Runspace testRunspace = CreateRunspace();
            if (testRunspace == null)
                lRet = -1;
            else
            {
                // The test runspace only shows that the connection and credentials work; it is
                // closed before the probe, which connects again on its own.
                if (testRunspace.RunspaceStateInfo.State != RunspaceState.Closed)
                {
                    testRunspace.Close();
                }
                testRunspace.Dispose();

                // RunCmd has no catch, so the probe returns null only when the connection fails;
                // an exception from the cmdlet itself reaches the caller of Initialize.
                DataCollection probe = RunCmd("Get-ManagementRoleAssignment -Role:ApplicationImpersonation", "");
                if (probe == null)
                    lRet = -1;
                probe = null;
                GC.Collect();
            }
            return lRet;
        }


        public void UnInitialize()
        {
            // RunCmd already disposes each runspace it opens, so there is no connection left to
            // close here.
            runspace = null;
        }

        public DataCollection RunCmd(string cmd, string filter)
        {
            DataCollection rows = null;
            // Builds a new connection for each call from the values Initialize stored; before
            // Initialize they are null, so this gives null and RunCmd returns null.
            runspace = CreateRunspace();
            if (runspace != null)
            {
                Dictionary<string, string> wantedNames = null;
                // An empty filter leaves wantedNames null, so every row stays empty.
                if (filter.Length > 0)
                {
                    wantedNames = new Dictionary<string,string>();
                    string[] names = filter.Split('|');
                    // Every '|'-separated token is a wanted property name, as in LPSExchange.
                    for (int i = 0; i < names.Length; i++)
                    {
                        wantedNames[names[i]] = names[i];
                    }
                }

                List<Dictionary<string, string>> datalist = new List<Dictionary<string, string>>();
                Pipeline pipeline = runspace.CreatePipeline();
                pipeline.Commands.AddScript(cmd);
                Collection<PSObject> result = pipeline.Invoke();
                pipeline.Dispose();
                foreach (PSObject ele in result)
                {

                    PSMemberInfoCollection<PSPropertyInfo> info = ele.Properties;
                    if (info != null)
                    {
                        Dictionary<string, string> data = new Dictionary<string, string>();//format, value.
                        foreach (PSPropertyInfo member in info)
                        {
                            if (member.Value != null)
                            {
                                if (wantedNames != null && wantedNames.ContainsKey(member.Name))
                                {
                                    string text = Convert.ToString(member.Value);
                                    if (text.Length > 0)
                                        data[member.Name] = text;
                                }
                            }
                        }
                        // Unlike LPSExchange, a row is added even when it is empty, so with an
                        // empty filter each output object gives one empty row.
                        datalist.Add(data);
                    }
                }
                // The values are already strings, so the collection stays usable after the
                // runspace below is closed.
                rows = new DataCollection(ref datalist);
                if (runspace.RunspaceStateInfo.State != RunspaceState.Closed)
                {
                    runspace.Close();
                }
                runspace.Dispose();
                GC.Collect();
            }
            return rows;
        }
    }
}
