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
            GalmeTo.Tests.StandIn.Server = "localhost," + Default.Start(0);
        }
    }
}
