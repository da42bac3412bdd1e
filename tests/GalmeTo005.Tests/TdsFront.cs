using System;
using SqlServerTds;
using Xunit;

// The tests share one process-wide SQLSERVER_STANDIN_ROOT, so they run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method)]
    sealed class ModuleInitializerAttribute : Attribute { }
}

namespace GalmeTo005.Tests
{
    /// <summary>Starts the stand-in's TDS front in-process for the default instance of whatever store
    /// SQLSERVER_STANDIN_ROOT names at each connection, and points the shared GalmeTo tests at it.</summary>
    static class TdsFront
    {
        public static readonly TdsListener Default = new TdsListener(".");

        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void Init()
        {
            // Windows authentication: Mono's SqlClient takes NTLM credentials (gss-ntlmssp) from the
            // account file that NTLM_USER_FILE names; the TDS front checks the response against it.
            if (Environment.GetEnvironmentVariable("NTLM_USER_FILE") == null)
            {
                string file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "galmeto005-ntlm-" + Guid.NewGuid().ToString("N"));
                System.IO.File.WriteAllText(file, SqlServerStandIn.SqlStore.MachineName + ":" + Environment.UserName + ":" + Guid.NewGuid().ToString("N") + "\n");
                Environment.SetEnvironmentVariable("NTLM_USER_FILE", file);
            }
            GalmeTo.Tests.StandIn.Server = "localhost," + Default.Start(0);
        }
    }
}
