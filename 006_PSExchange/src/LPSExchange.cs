/*
 * Runs PowerShell scripts in-process with an Exchange management snap-in loaded, and turns each
 * output object's selected properties into string rows wrapped in a DataCollection. Initialize
 * tries one snap-in name, then a second. Each attempt first releases earlier runspaces, then opens
 * a snap-in runspace plus a plain thread default runspace, and proves the setup by running a
 * role-assignment query. RunCmd works only after a successful attempt, since it checks the snap-in
 * runspace, and UnInitialize disposes both runspaces. The server and credential arguments are
 * accepted for the interface but not used.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Runtime.InteropServices;
using System.Management.Automation;
using System.Management.Automation.Runspaces;

namespace PSExchange
{
    [ComVisible(true)]
    [Guid("23A81ED7-2E31-48EC-A68B-B33BD243BD50")]
    public class LPSExchange : IPSExchange
    {
        /// <summary>
        /// Null until an attempt succeeds, and null again after a failed attempt or UnInitialize;
        /// RunCmd returns null while it is null.
        /// </summary>
        Runspace runspace = null;
        Runspace defaultRunspace = null;

        private bool InitRunSpace(string snapin)
        {
            try
            {
                // Releases the runspaces of an earlier attempt before this one opens its own.
                UnInitialize();
                RunspaceConfiguration rsConfig = RunspaceConfiguration.Create();
                PSSnapInException pssException = null;

                rsConfig.AddPSSnapIn(snapin, out pssException);
                runspace = RunspaceFactory.CreateRunspace(rsConfig);
                runspace.Open();
                // Also sets a separate default runspace for the thread, without the snap-in; kept to
                // be closed by UnInitialize.
                Runspace.DefaultRunspace = defaultRunspace = RunspaceFactory.CreateRunspace();
                Runspace.DefaultRunspace.Open();

                CEuPSLog.WriteLogFile(string.Format("InitRunSpace({0}), Succed", snapin));

                // RunCmd returns null only when the script throws, so a non-null result means the
                // cmdlet ran; with an empty filter it holds no rows.
                DataCollection probe = RunCmd("Get-ManagementRoleAssignment -Role:ApplicationImpersonation", "");
                if (probe == null)
                    return false;
                probe = null;
                return true;
            }
            catch (Exception ex)
            {
                CEuPSLog.WriteLogFile(string.Format("LPSExchange.InitRunSpace({0}), failed with:{1}", snapin, ex.Message));
                // Clearing it makes RunCmd refuse to run after a failed attempt; defaultRunspace
                // stays set until the next UnInitialize.
                runspace = null;
                return false;
            }

        }
        public long Initialize(string server, string domain, string username, string password)
        {
            bool bInit = InitRunSpace("Microsoft.Exchange.Management.PowerShell.Admin");
            if (!bInit)
            {
                bInit =InitRunSpace("Microsoft.Exchange.Management.PowerShell.E2010");
            }
            // Returns 0 when either snap-in attempt succeeds and -1 when both fail.
            return bInit?0:-1;
        }
        public void UnInitialize()
        {
            // Closes and disposes the runspaces that Initialize opened.
            if (runspace != null)
                runspace.Dispose();
            if (defaultRunspace != null)
                defaultRunspace.Dispose();
            defaultRunspace = null;
            runspace = null;
        }

        public DataCollection RunCmd(string cmd, string filter)
        {
            DataCollection rows = null;
            if (runspace == null)
                return rows;
            CEuPSLog.WriteLogFile(string.Format("RunCmd({0}),{1}", cmd, filter));

            Dictionary<string, string> wantedNames = null;
            // A filter "Name|Alias" keeps only those two properties, and duplicate names collapse
            // into one entry. An empty filter leaves wantedNames null, so no property passes and
            // every object is dropped.
            if (filter.Length > 0)
            {
                wantedNames = new Dictionary<string, string>();
                string[] names = filter.Split('|');
                for (int i = 0; i < names.Length; i++)
                {
                    wantedNames[names[i]] = names[i];
                }
            }
            try
            {
                List<Dictionary<string, string>> datalist = new List<Dictionary<string, string>>();
                Pipeline pipeline = runspace.CreatePipeline();
                pipeline.Commands.AddScript(cmd);
                // Invoke returns the whole output collection, so the pipeline can be disposed
                // before the results are read.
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
                                    // Null values, and values that convert to empty text, are left
                                    // out of the row.
                                    if (text.Length > 0)
                                        data[member.Name] = text;
                                }
                            }
                        }
                        // Objects with no kept property add no row, so row indices need not match
                        // output positions.
                        if (data.Count > 0)
                            datalist.Add(data);
                    }
                }
                rows = new DataCollection(ref datalist);
            }
            catch (Exception ex)
            {
                CEuPSLog.WriteLogFile(string.Format("RunCmd failed with:{0}", ex.Message));
                // Null tells callers that the script failed, as distinct from an empty collection.
                return null;
            }
            return rows;
        }
    }
}
