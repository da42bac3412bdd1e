// Stand-in for PowerShell 1-5's runspace hosting (System.Management.Automation.Runspaces): snap-in
// configuration, local runspaces and WSMan remote runspaces, pipelines. The Exchange snap-in is
// registered where the stand-in organisation (EXCHANGE_STANDIN_ROOT) is present, by its version; a
// remote runspace opens only for a server of the organisation and credentials its directory accepts.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using ExchangeStandIn;

namespace System.Management.Automation.Runspaces
{
    public enum RunspaceState
    {
        BeforeOpen = 0,
        Opening = 1,
        Opened = 2,
        Closed = 3,
        Closing = 4,
        Broken = 5,
        Disconnecting = 6,
        Disconnected = 7,
        Connecting = 8
    }

    public enum AuthenticationMechanism
    {
        Default = 0,
        Basic = 1,
        Negotiate = 2,
        NegotiateWithImplicitCredential = 3,
        Credssp = 4,
        Digest = 5,
        Kerberos = 6
    }

    public sealed class RunspaceStateInfo
    {
        internal RunspaceStateInfo(RunspaceState state) { State = state; }
        public RunspaceState State { get; private set; }
    }

    public class InvalidRunspaceStateException : SystemException
    {
        public InvalidRunspaceStateException(string message) : base(message) { }
    }

    public abstract class RunspaceConfiguration
    {
        internal const string Exchange2007SnapIn = "Microsoft.Exchange.Management.PowerShell.Admin";
        internal const string Exchange2010SnapIn = "Microsoft.Exchange.Management.PowerShell.E2010";
        internal readonly List<string> SnapIns = new List<string>();

        public static RunspaceConfiguration Create()
        {
            return new DefaultRunspaceConfiguration();
        }

        public PSSnapInInfo AddPSSnapIn(string name, out PSSnapInException warning)
        {
            warning = null;
            Organisation org = Organisation.Open();
            string registered = org == null ? null : org.Version == "2007" ? Exchange2007SnapIn : org.Version == "2010" ? Exchange2010SnapIn : null;
            if (registered == null)
                throw new RuntimeException("No snap-ins have been registered for Windows PowerShell version 2.");
            if (!string.Equals(name, registered, StringComparison.OrdinalIgnoreCase))
                throw new RuntimeException(string.Format("The Windows PowerShell snap-in '{0}' is not installed on this computer.", name));
            SnapIns.Add(registered);
            return new PSSnapInInfo(registered);
        }

        sealed class DefaultRunspaceConfiguration : RunspaceConfiguration { }
    }

    public abstract class RunspaceConnectionInfo
    {
        public PSCredential Credential { get; protected set; }
        public AuthenticationMechanism AuthenticationMechanism { get; set; }
        public int IdleTimeout { get; set; }
    }

    public sealed class WSManConnectionInfo : RunspaceConnectionInfo
    {
        public WSManConnectionInfo(Uri uri, string shellUri, PSCredential credential)
        {
            ConnectionUri = uri;
            ShellUri = shellUri;
            Credential = credential;
        }

        public Uri ConnectionUri { get; private set; }
        public string ShellUri { get; private set; }
        /// <summary>
        /// SkipCACheck, SkipCNCheck and MaximumConnectionRedirectionCount, like
        /// AuthenticationMechanism and IdleTimeout, are stored but never read by this stub, whereas
        /// PowerShell's WSMan client applies them to the connection.
        /// </summary>
        public bool SkipCACheck { get; set; }
        public bool SkipCNCheck { get; set; }
        public int MaximumConnectionRedirectionCount { get; set; }
    }

    public static class RunspaceFactory
    {
        public static Runspace CreateRunspace()
        {
            return new LocalRunspace(null);
        }

        public static Runspace CreateRunspace(RunspaceConfiguration configuration)
        {
            return new LocalRunspace(configuration);
        }

        public static Runspace CreateRunspace(RunspaceConnectionInfo connectionInfo)
        {
            return new RemoteRunspace((WSManConnectionInfo)connectionInfo);
        }
    }

    public abstract class Runspace : IDisposable
    {
        [ThreadStatic]
        static Runspace defaultRunspace;

        public static Runspace DefaultRunspace
        {
            get { return defaultRunspace; }
            set { defaultRunspace = value; }
        }

        internal RunspaceState State = RunspaceState.BeforeOpen;

        /// <summary>"2007" or "2010" when this runspace has Exchange's cmdlets, else null.</summary>
        internal string ExchangeVersion;

        public RunspaceStateInfo RunspaceStateInfo
        {
            get { return new RunspaceStateInfo(State); }
        }

        public void Open()
        {
            if (State != RunspaceState.BeforeOpen)
                throw new InvalidRunspaceStateException("Cannot open runspace because runspace is not in the 'BeforeOpen' state.");
            State = RunspaceState.Opening;
            try
            {
                Connect();
            }
            catch
            {
                State = RunspaceState.Broken;
                throw;
            }
            State = RunspaceState.Opened;
        }

        internal abstract void Connect();

        public void Close()
        {
            State = RunspaceState.Closed;
        }

        public void Dispose()
        {
            Close();
        }

        public Pipeline CreatePipeline()
        {
            return new Pipeline(this);
        }
    }

    sealed class LocalRunspace : Runspace
    {
        readonly RunspaceConfiguration configuration;

        internal LocalRunspace(RunspaceConfiguration configuration)
        {
            this.configuration = configuration;
        }

        internal override void Connect()
        {
            if (configuration == null)
                return;
            if (configuration.SnapIns.Contains(RunspaceConfiguration.Exchange2010SnapIn))
                ExchangeVersion = "2010";
            else if (configuration.SnapIns.Contains(RunspaceConfiguration.Exchange2007SnapIn))
                ExchangeVersion = "2007";
        }
    }

    sealed class RemoteRunspace : Runspace
    {
        const string ExchangeShell = "http://schemas.microsoft.com/powershell/Microsoft.Exchange";
        readonly WSManConnectionInfo info;

        internal RemoteRunspace(WSManConnectionInfo info)
        {
            this.info = info;
        }

        internal override void Connect()
        {
            string host = info.ConnectionUri.Host;
            Organisation org = Organisation.Open();
            if (org == null || !org.HasServer(host))
                Fail(host, "WinRM cannot complete the operation. Verify that the specified computer name is valid, that the computer is accessible over the network, and that a firewall exception for the WinRM service is enabled and allows access from this computer.");
            // Exchange 2007 has no remote PowerShell endpoint; 2010 serves it at /PowerShell.
            if (org.Version == "2007" || !string.Equals(info.ConnectionUri.AbsolutePath, "/PowerShell", StringComparison.OrdinalIgnoreCase))
                Fail(host, "The WinRM client received an HTTP status code of 404 from the remote WS-Management service.");
            if (info.ShellUri != ExchangeShell)
                Fail(host, string.Format("The WS-Management service cannot process the request. The resource URI ({0}) was not found in the WS-Management catalog.", info.ShellUri));
            string user = info.Credential.UserName;
            int slash = user.IndexOf('\\');
            string domain = slash < 0 ? null : user.Substring(0, slash);
            bool domainOk = domain == null || string.Equals(domain, org.Domain, StringComparison.OrdinalIgnoreCase)
                || string.Equals(domain, org.Domain.Split('.')[0], StringComparison.OrdinalIgnoreCase);
            if (!domainOk || org.Authenticate(user, info.Credential.PlainPassword()) == null)
                Fail(host, "Access is denied.");
            ExchangeVersion = org.Version;
        }

        static void Fail(string host, string message)
        {
            throw new RuntimeException(string.Format("Connecting to remote server {0} failed with the following error message : {1} For more information, see the about_Remote_Troubleshooting Help topic.", host, message));
        }
    }

    public sealed class Command
    {
        public Command(string command, bool isScript)
        {
            CommandText = command;
            IsScript = isScript;
        }

        public string CommandText { get; private set; }
        public bool IsScript { get; private set; }
    }

    public sealed class CommandCollection : Collection<Command>
    {
        public void AddScript(string scriptContents)
        {
            Add(new Command(scriptContents, true));
        }
    }

    public class Pipeline : IDisposable
    {
        readonly Runspace runspace;
        readonly CommandCollection commands = new CommandCollection();
        bool disposed;

        internal Pipeline(Runspace runspace)
        {
            this.runspace = runspace;
        }

        public CommandCollection Commands
        {
            get { return commands; }
        }

        public Collection<PSObject> Invoke()
        {
            if (disposed)
                throw new ObjectDisposedException("Pipeline");
            if (runspace.State != RunspaceState.Opened)
                throw new InvalidRunspaceStateException(string.Format("Cannot perform operation because runspace is not in the 'Opened' state. Current state of runspace is '{0}'.", runspace.State));
            if (commands.Count != 1 || !commands[0].IsScript)
                throw new NotSupportedException("The PowerShell stand-in runs one script per pipeline.");
            CommandLine line = CommandLine.Parse(commands[0].CommandText);
            return ExchangeCmdlets.Run(runspace.ExchangeVersion, line);
        }

        public void Dispose()
        {
            disposed = true;
        }
    }
}
