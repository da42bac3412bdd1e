// Stand-in for SQL Server Management Objects (SMO): Server, SmoApplication and SMO's exceptions,
// working on the SQL Server stand-in's store (SqlServerStandIn).
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Linq;
using Microsoft.SqlServer.Management.Common;
using SqlServerStandIn;

namespace Microsoft.SqlServer.Management.Smo
{
    /// <summary>
    /// Server routes each operation through Run. Run turns store errors into
    /// FailedOperationException over ExecutionFailureException over a SqlException, and wraps
    /// connection failures directly in FailedOperationException. Databases is created once per
    /// Server, on first use.
    /// </summary>
    public class SmoException : SqlServerManagementException
    {
        public SmoException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>What SMO throws when an operation fails; InnerException holds the cause
    /// (ExecutionFailureException over the server's SqlException, or ConnectionFailureException).</summary>
    public class FailedOperationException : SmoException
    {
        public FailedOperationException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>A property this server version does not have.</summary>
    public class UnknownPropertyException : SmoException
    {
        public UnknownPropertyException(string message) : base(message, null) { }
    }

    public static class SmoApplication
    {
        /// <summary>The stand-in's instances (all are on this machine): Name, Server, Instance, IsClustered, Version, IsLocal.</summary>
        public static DataTable EnumAvailableSqlServers(bool localOnly)
        {
            var t = new DataTable("SqlServers");
            t.Columns.Add("Name", typeof(string));
            t.Columns.Add("Server", typeof(string));
            t.Columns.Add("Instance", typeof(string));
            t.Columns.Add("IsClustered", typeof(bool));
            t.Columns.Add("Version", typeof(string));
            t.Columns.Add("IsLocal", typeof(bool));
            // localOnly is ignored in this stub, and every row reports IsLocal true and
            // IsClustered false; SMO with localOnly false also looks for instances on the network.
            foreach (var inst in SqlStore.ListInstances())
            {
                t.Rows.Add(inst.ServerName, SqlStore.MachineName, inst.Name == SqlStore.DefaultInstance ? "" : inst.Name, false, inst.Version, true);
            }
            return t;
        }
    }

    public class Server
    {
        DatabaseCollection m_databases;

        public Server(ServerConnection serverConnection)
        {
            ConnectionContext = serverConnection;
        }

        public ServerConnection ConnectionContext { get; private set; }

        public string Name { get { return Run("Get Name", () => ConnectionContext.Instance.ServerName); } }

        public DatabaseCollection Databases
        {
            get
            {
                if (m_databases == null) m_databases = new DatabaseCollection(this);
                return m_databases;
            }
        }

        internal SqlInstance Instance { get { return ConnectionContext.Instance; } }

        /// <summary>Runs a store call as SMO runs a statement: server errors come back as
        /// FailedOperationException over ExecutionFailureException over SqlException.</summary>
        internal T Run<T>(string failure, Func<T> action)
        {
            try
            {
                return action();
            }
            catch (SqlStoreException ex)
            {
                throw new FailedOperationException(failure,
                    new ExecutionFailureException("An exception occurred while executing a Transact-SQL statement or batch.",
                        SmoErrors.ToSqlException(ex, ConnectionContext.ServerInstance)));
            }
            catch (ConnectionFailureException ex)
            {
                throw new FailedOperationException(failure, ex);
            }
        }

        internal void Run(string failure, Action action)
        {
            Run<bool>(failure, () => { action(); return true; });
        }

        internal string Failed(string operation)
        {
            return operation + " failed for Server '" + ConnectionContext.ServerInstance + "'. ";
        }

        public void AttachDatabase(string name, StringCollection files)
        {
            AttachDatabase(name, files, null, AttachOptions.None);
        }

        public void AttachDatabase(string name, StringCollection files, string owner, AttachOptions attachOptions)
        {
            Run(Failed("Attach database"), () =>
            {
                var list = files.Cast<string>().ToList();
                ConnectionContext.Executed("CREATE DATABASE [" + name + "] ON " + string.Join(", ", list.Select(f => "( FILENAME = N'" + f + "' )"))
                    + (attachOptions == AttachOptions.RebuildLog ? " FOR ATTACH_REBUILD_LOG" : " FOR ATTACH"));
                var db = Instance.AttachDatabase(name, list, owner, attachOptions == AttachOptions.RebuildLog);
                if (attachOptions == AttachOptions.NewBroker) Instance.NewBroker(name);
                if (attachOptions == AttachOptions.EnableBroker || attachOptions == AttachOptions.ErrorBrokerConversations)
                {
                    var o = db.Options.Clone();
                    o.BrokerEnabled = attachOptions == AttachOptions.EnableBroker || o.BrokerEnabled;
                    Instance.SetOptions(name, o);
                }
            });
        }

        public void DetachDatabase(string databaseName, bool updateStatistics)
        {
            DetachDatabase(databaseName, updateStatistics, false);
        }

        public void DetachDatabase(string databaseName, bool updateStatistics, bool removeFulltextIndexFile)
        {
            Run(Failed("Detach database"), () =>
            {
                // removeFulltextIndexFile is ignored in this stub, whereas SMO passes it to
                // sp_detach_db as @keepfulltextindexfile.
                ConnectionContext.Executed("EXEC master.dbo.sp_detach_db @dbname = N'" + databaseName + "', @skipchecks = '" + (updateStatistics ? "false" : "true") + "'");
                Instance.DetachDatabase(databaseName);
            });
        }

        public void KillAllProcesses(string databaseName)
        {
            Run(Failed("Kill all processes"), () => { Instance.KillSessions(databaseName, ConnectionContext.Session); });
        }

        /// <summary>Ends the database's sessions, then drops it.</summary>
        public void KillDatabase(string database)
        {
            Run(Failed("Kill database"), () =>
            {
                Instance.KillSessions(database, ConnectionContext.Session);
                ConnectionContext.Executed("DROP DATABASE [" + database + "]");
                Instance.DropDatabase(database);
            });
        }
    }
}
