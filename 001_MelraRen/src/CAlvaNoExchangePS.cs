/*
 * Runs PowerShell script text in a runspace loaded with an Exchange management snap-in and
 * flattens each result object into a dictionary of property names to strings. The constructor
 * tries one snap-in and falls back to the second only when the first attempt throws. If both fail,
 * the runspace stays null and RunScript returns false without running anything. Exceptions raised
 * while a script runs are not caught here and reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using Microsoft.Exchange.WebServices.Data;

namespace MelraRen
{
    class CAlvaNoExchangePS
    {
        Runspace runspace = null;

        public CAlvaNoExchangePS()
        {
            // InitRunSpace returns false only from its catch, so the second snap-in is tried only
            // when building the first runspace threw.
            if (!InitRunSpace("Microsoft.Exchange.Management.PowerShell.Admin"))
            {
                InitRunSpace("Microsoft.Exchange.Management.PowerShell.E2010");
            }
        }

        private bool InitRunSpace(string snapin)
        {            
            try
            {
                RunspaceConfiguration runspaceConfiguration = RunspaceConfiguration.Create();
                PSSnapInException psSnapException = null;
                // The out warning is never examined, so only an exception moves the constructor on
                // to the fallback snap-in.
                runspaceConfiguration.AddPSSnapIn(snapin, out psSnapException);

                runspace = RunspaceFactory.CreateRunspace(runspaceConfiguration);
                runspace.Open();

                // Scripts run in the field's runspace, not this one; this separately opens a plain
                // runspace with no snap-in as the default. If anything here throws, the catch
                // clears the field as well, so RunScript refuses to run.
                Runspace.DefaultRunspace = RunspaceFactory.CreateRunspace();
                Runspace.DefaultRunspace.Open();
                return true;
            }
            catch (Exception e)
            {
                CAlvaNoLog.WriteLogFile(string.Format("build powershell runspace {0} fail, error:{1}", snapin, e.Message));
                runspace = null;
                return false;
            }
        }

        /// <summary>
        /// The list must be non-null and is only appended to, so earlier contents stay. Each result
        /// object with a non-null property collection adds one record, which may be empty. Returns
        /// false only when no runspace was built.
        /// </summary>
        public bool RunScript(string script, ref List<Dictionary<string, string>> output)
        {
            if (runspace == null)
            {
                return false;
            }
            Pipeline pipeline = runspace.CreatePipeline();
            pipeline.Commands.AddScript(script);
            var results = pipeline.Invoke();
            foreach (PSObject psObj in results)
            {
                var members = psObj.Properties;
                if (members != null)
                {
                    Dictionary<string,string> record = new Dictionary<string, string>();
                    foreach (PSPropertyInfo psMem in members)
                    {
                        if (psMem.Value != null)
                        {
                            string val = Convert.ToString(psMem.Value);
                            // Empty strings are dropped: a value of "" is left out, while a value
                            // of 0 is kept as "0".
                            if (val.Length > 0)
                            {
                                record[psMem.Name] = val;
                            }
                        }                        
                    }
                    output.Add(record);
                }
            }
            return true;            
        }
    }
}
