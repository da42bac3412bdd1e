// Stand-in for SQL Server Management Objects (SMO), namespace Microsoft.SqlServer.Management.Common:
// the connection (one session of the SQL Server stand-in's store), its events and exceptions.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using SqlServerStandIn;

namespace Microsoft.SqlServer.Management.Common
{
    public enum AutoDisconnectMode
    {
        DisconnectIfPooled = 0,
        NoAutoDisconnect = 1
    }

    public class SqlServerManagementException : Exception
    {
        public SqlServerManagementException(string message, Exception inner) : base(message, inner) { }
    }

    public class ConnectionException : SqlServerManagementException
    {
        public ConnectionException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>Login failed: InnerException is the server's SqlException (e.g. 18456, 18461).</summary>
    public class ConnectionFailureException : ConnectionException
    {
        public ConnectionFailureException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>A statement failed: InnerException is the server's SqlException.</summary>
    public class ExecutionFailureException : ConnectionException
    {
        public ExecutionFailureException(string message, Exception inner) : base(message, inner) { }
    }

    public class ServerMessageEventArgs : EventArgs
    {
        public ServerMessageEventArgs(SqlError error) { Error = error; }
        public SqlError Error { get; private set; }
    }

    public delegate void ServerMessageEventHandler(object sender, ServerMessageEventArgs e);

    public class StatementEventArgs : EventArgs
    {
        public StatementEventArgs(string sqlStatement) { SqlStatement = sqlStatement; }
        public string SqlStatement { get; private set; }
    }

    public delegate void StatementEventHandler(object sender, StatementEventArgs e);

    public class ServerConnection
    {
        SqlInstance m_instance;
        SqlSession m_session;

        public ServerConnection(string serverInstance) { ServerInstance = serverInstance; }

        public string ServerInstance { get; set; }
        public bool LoginSecure { get; set; } = true;
        public string Login { get; set; }
        public string Password { get; set; }
        /// <summary>
        /// This stub stores StatementTimeout and AutoDisconnectMode but never reads them, whereas
        /// SMO applies them to its SqlConnection.
        /// </summary>
        public int StatementTimeout { get; set; } = 600;
        public AutoDisconnectMode AutoDisconnectMode { get; set; }
        public event StatementEventHandler StatementExecuted;

        public bool IsOpen { get { return m_session != null && m_instance.IsAlive(m_session); } }

        /// <summary>Logs in to the stand-in instance; ConnectionFailureException wraps the server's error.</summary>
        public void Connect()
        {
            if (IsOpen) return;
            try
            {
                m_instance = SqlStore.OpenInstance(ServerInstance);
                m_session = LoginSecure ? m_instance.LoginWindows(Environment.UserName) : m_instance.Login(Login, Password);
            }
            catch (SqlStoreException ex)
            {
                m_session = null;
                throw new ConnectionFailureException("Failed to connect to server " + ServerInstance + ".", SmoErrors.ToSqlException(ex, ServerInstance));
            }
        }

        public void Disconnect()
        {
            if (m_session != null)
            {
                try { m_instance.Logout(m_session); } catch (SqlStoreException) { }
                m_session = null;
            }
        }

        internal SqlSession Session { get { Connect(); return m_session; } }
        internal SqlInstance Instance { get { Connect(); return m_instance; } }

        internal void Executed(string statement)
        {
            var handler = StatementExecuted;
            if (handler != null) handler(this, new StatementEventArgs(statement));
        }
    }

    /// <summary>Builds System.Data.SqlClient errors (sealed, internal constructors) from store errors.</summary>
    public static class SmoErrors
    {
        public static SqlError ToSqlError(int number, string message, byte state, byte errorClass, string server)
        {
            var ctor = typeof(SqlError).GetConstructors(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)
                .OrderByDescending(c => c.GetParameters().Length).First();
            var ps = ctor.GetParameters();
            var args = new object[ps.Length];
            object[] known = { number, state, errorClass, server, message, "", 0 };
            for (int i = 0; i < ps.Length; i++)
            {
                if (i < known.Length) args[i] = known[i];
                else if (ps[i].ParameterType == typeof(uint)) args[i] = 0u;
                else args[i] = null;
            }
            return (SqlError)ctor.Invoke(args);
        }

        public static SqlException ToSqlException(SqlStoreException ex, string server)
        {
            var coll = (SqlErrorCollection)Activator.CreateInstance(typeof(SqlErrorCollection), true);
            var add = typeof(SqlErrorCollection).GetMethod("Add", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public, null, new[] { typeof(SqlError) }, null);
            foreach (var e in ex.Errors)
            {
                add.Invoke(coll, new object[] { ToSqlError(e.Number, e.Message, e.State, e.Class, server) });
            }
            var create = typeof(SqlException).GetMethods(BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public)
                .First(m => m.Name == "CreateException" && m.GetParameters().Length == 2);
            return (SqlException)create.Invoke(null, new object[] { coll, "" });
        }
    }
}
