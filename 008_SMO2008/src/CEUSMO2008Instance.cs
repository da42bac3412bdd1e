/*
 * Holds one SMO connection to a SQL Server instance and does database-level work on it: listing,
 * creating, killing, detaching and attaching databases. A login method must succeed first, because
 * every other method reads m_server. Detaching here also deletes the database's files, and
 * attaching builds on that. A placeholder database is created, detached and erased to claim the
 * name, and then the requested files are attached under it. If that fails, the attach is retried
 * with ever older compatibility levels until one succeeds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SqlServer.Management.Smo;
using EUSMOInterface;
using Microsoft.SqlServer.Management.Common;

namespace SMO2008
{
    public class CEUSMO2008Instance : IEUSMOInstance
    {
        #region IEUSMOInstance 成员

        /// <summary>
        /// The instance name passed to the login that opened m_server.
        /// </summary>
        string m_instance;
        /// <summary>
        /// Null until a login succeeds, and reset to null when a login attempt fails. Later logins
        /// are skipped while it is set.
        /// </summary>
        Server m_server;

        public bool LoginWithWindowsUser(string instance)
        {
            try
            {
                // An open connection is kept, so a second call naming a different instance still
                // returns true without switching servers.
                if (m_server == null)
                {
                    m_instance = instance;
                    ServerConnection connection = new ServerConnection(m_instance);
                    // LoginSecure uses the Windows identity of the running process instead of a
                    // SQL login.
                    connection.LoginSecure = true;
                    m_server = new Server(connection);

                    m_server.ConnectionContext.Connect();
                }
            }
            catch (System.Exception)
            {
                // Clearing the server lets the next login call try again instead of being skipped.
                m_server = null;
                return false;
            }

            return true;
        }

        public bool LoginWithDBUser(string instance, string strUser, string Password)
        {
            try
            {
                if (m_server == null)
                {
                    m_instance = instance;
                    ServerConnection connection = new ServerConnection(m_instance);
                    // Uses SQL Server authentication with the given login name and password.
                    connection.LoginSecure = false;
                    connection.Login = strUser;
                    connection.Password = Password;
                    m_server = new Server(connection);

                    m_server.ConnectionContext.Connect();
                }
            }
            catch (System.Exception)
            {
                m_server = null;
                return false;
            }
            return true;
        }

        public IEUSMODataBase getDataBase(string dbName)
        {
            CEULogFile.OutPutDebug("***smo2008 get database:" + dbName + "***");
            CEUSMO2008DataBase db = new CEUSMO2008DataBase();
            // Requires a successful login first, and a name that is not found throws rather than
            // returning null.
            if (m_server.Databases.Contains(dbName))
            {
                db.Attach(m_server.Databases[dbName]);
                return db;
            }
            else
            {
                throw new Exception("***no found database name***");
            }
        }

        public List<string> EnumDataBases()
        {
            // Each entry is the name and the status joined by a dot; for example, a healthy
            // database db1 gives "db1.Normal".
            List<string> names = new List<string>();
            if (m_server != null)
            {
                Console.WriteLine("<<< get server properties begin>>>");

                if (m_server.Databases == null)
                {
                    Console.WriteLine("<<<* the property Databases is null *>>>");
                }
                else
                {
                    try
                    {
                        Console.WriteLine("data base Refresh!");
                        // A refresh failure is only printed, and the loop below still walks
                        // whatever the collection already holds.
                        m_server.Databases.Refresh(false);

                    }
                    catch (System.Exception ex)
                    {
                        Console.WriteLine("data base Refresh error:" + ex.Message);
                    }

                    for (int i = 0; i < m_server.Databases.Count; i++)
                    {
                        try
                        {
                            Console.WriteLine("enum database Name" + m_server.Databases[i].Name);
                        }
                        catch (System.Exception ex)
                        {
                            Console.WriteLine("enum database Name error:" + ex.Message);
                        }

                        try
                        {
                            names.Add(m_server.Databases[i].Name + "." + m_server.Databases[i].Status.ToString());
                        }
                        catch (System.Exception)
                        {
                            // When the status cannot be read, the database is reported as Normal.
                            names.Add(m_server.Databases[i].Name + ".Normal");
                            Console.WriteLine("Databases Status is null:" + m_server.Databases[i].Name);
                        }

                    }
                }
            }
            
            return names;
        }

        public object GetInstance()
        {
            return m_server;
        }

        /// <summary>
        /// Deletes each path in turn, silently skipping a file that cannot be deleted so the rest
        /// are still tried.
        /// </summary>
        private void deleDbFile(List<string> dbFiles)
        {
            for (int i = 0; i < dbFiles.Count; i++)
            {
                try
                {
                    System.IO.File.Delete(dbFiles[i]);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// If the database does not exist, an empty one is created first and detached with its
        /// files deleted. This leaves the name free for attaching the given files under the same
        /// owner and compatibility level. An existing database whose name is taken is attached
        /// again from its own files when the given files fail.
        /// </summary>
        private bool AttachDataBase(string databaseName, List<string> files, AttachDBOptions options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel compatibilityLevel)
        {

            // Files of the placeholder database created below, deleted again if the attach fails.
            List<string> createdFiles = null;
            // Files of an existing database that is detached below, used to attach it again if the
            // new files fail.
            System.Collections.Specialized.StringCollection keptFiles = null;
            string owner = null;
            try
            {
                bool bCreated = false;
                CEULogFile.OutPutDebug("1 search database:" + databaseName);
                if(!m_server.Databases.Contains(databaseName))
                {
                    bCreated = true;
                    CEULogFile.OutPutDebug("1-1 no found and create database:" + databaseName);
                    if (!CreateDataBase(databaseName))
                    {
                        return false;
                    }
                    CEUSMO2008DataBase createdDb = new CEUSMO2008DataBase();
                    createdDb.Attach(m_server.Databases[databaseName]);
                    createdFiles = createdDb.getDBFiles();
                    createdDb = null;
                }
                CEULogFile.OutPutDebug("2 detach database:" + databaseName);
                // The owner is read while the database is still attached, so the new attachment
                // keeps the same owner.
                owner = m_server.Databases[databaseName].Owner;
                m_server.Databases[databaseName].CompatibilityLevel = compatibilityLevel;
                if (bCreated)
                {
                    // DeAttachDataBase detaches the placeholder and deletes its files, leaving
                    // only the name to be reused.
                    DeAttachDataBase(databaseName, true);
                }
                else
                {
                    CEUSMO2008DataBase keptDb = new CEUSMO2008DataBase();
                    keptDb.Attach(m_server.Databases[databaseName]);
                    // The file list must be taken before DetachDatabase, because afterwards the
                    // server no longer lists this database.
                    string[] ownFiles = keptDb.getDBFiles().ToArray();
                    m_server.DetachDatabase(databaseName, true);
                    keptFiles = new System.Collections.Specialized.StringCollection();
                    keptFiles.AddRange(ownFiles);
                }
                
                CEULogFile.OutPutDebug("2-1  database ower:" + owner);

                CEULogFile.OutPutDebug("3 get options");
                System.Collections.Specialized.StringCollection strFiles = new System.Collections.Specialized.StringCollection();
                for (int i = 0; i < files.Count; i++)
                {
                    CEULogFile.OutPutDebug("4 add files:" + files[i]);
                    strFiles.Add(files[i]);
                }
                CEULogFile.OutPutDebug("5 get options");
                // Any option value not matched below leaves the attach with no options.
                AttachOptions smoOptions = AttachOptions.None;
                switch (options)
                {
                    case AttachDBOptions.EnableBroker:
                        smoOptions = AttachOptions.EnableBroker;
                        break;
                    case AttachDBOptions.NewBroker:
                        smoOptions = AttachOptions.NewBroker;
                        break;
                    case AttachDBOptions.ErrorBrokerConversations:
                        smoOptions = AttachOptions.ErrorBrokerConversations;
                        break;
                    case AttachDBOptions.None:
                        smoOptions = AttachOptions.None;
                        break;
                    case AttachDBOptions.RebuildLog:
                        smoOptions = AttachOptions.RebuildLog;
                        break;
                }
                // Removing the handler before adding it keeps a single subscription, even though
                // the public overload may run this method up to six times on the same connection.
                m_server.ConnectionContext.StatementExecuted -= new StatementEventHandler(ConnectionContext_StatementExecuted);
                m_server.ConnectionContext.StatementExecuted += new StatementEventHandler(ConnectionContext_StatementExecuted);
                CEULogFile.OutPutDebug("6 attach data begin");
                m_server.AttachDatabase(databaseName, strFiles, owner, smoOptions);
                CEULogFile.OutPutDebug("7 attach data end");

            }
            catch (System.Exception ex)
            {
                // Placeholder files are deleted, and a database detached above is attached again
                // from its own files with no options. If that reattach throws, its exception
                // leaves this method instead of false.
                if (createdFiles != null)
                {
                    for (int i = 0; i < createdFiles.Count; i++)
                    {
                        System.IO.File.Delete(createdFiles[i]);
                    }
                }
                if (keptFiles != null)
                {
                    m_server.AttachDatabase(databaseName, keptFiles, owner, AttachOptions.None);
                }
                CEULogFile.OutPutDebug("ex:" + (ex.InnerException ?? ex).ToString());
                CEULogFile.OutPutDebug("ex:" + (ex.InnerException ?? ex).Message);
                return false;
            }
            return true;
        }

        void ConnectionContext_StatementExecuted(object sender, StatementEventArgs e)
        {
            Console.WriteLine(e.SqlStatement);
        }

        /// <summary>
        /// Tries the compatibility levels from Version100 down to Version60 and stops at the first
        /// attempt that returns true; false comes back only after all six fail. For example, if
        /// attaching at Version100 fails for a name that did not exist, the placeholder was already
        /// detached before the attach, so the Version90 attempt creates a fresh one.
        /// </summary>
        public bool AttachDataBase(string databaseName, List<string> files, AttachDBOptions options)
        {
            if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version100))
            {
                return true;
            }
            else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version90))
            {
                return true;
            }
            else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version80))
            {
                return true;
            }
            else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version70))
            {
                return true;
            }
            else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version65))
            {
                return true;
            }
            else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version60))
            {
                return true;
            }
            return false;
        }

        public bool DeAttachDataBase(string databaseName, bool updateStatistics)
        {
            try
            {
                // The file list is read while the database is still attached, because the deleting
                // comes after the detach.
                CEUSMO2008DataBase db = new CEUSMO2008DataBase();
                db.Attach(m_server.Databases[databaseName]);
                List<string> listFile = db.getDBFiles();
                db = null;

                // Detaching comes first, then the files recorded above are deleted, so this call
                // removes the database files from disk, not just from the server.
                m_server.DetachDatabase(databaseName, updateStatistics, true);

                deleDbFile(listFile);

                return true;
            }
            catch (Exception ex)
            {
                // Failures are rethrown as their inner exception when there is one, otherwise as
                // caught, so false is never returned.
                throw ex.InnerException ?? ex;
            }

        }

        public void KellProcess(string databaseName)
        {
            try
            {
                // Ends every server process connected to the named database.
                m_server.KillAllProcesses(databaseName);
            }
            catch (Exception ex)
            {
                throw ex.InnerException ?? ex;
            }
        }

        public bool CreateDataBase(string databaseName)
        {
            try
            {
                // Creates the database with the server's default settings and file locations. It
                // returns true or throws, never false.
                Database db = new Database(m_server, databaseName);
                db.Create();
            }
            catch (Exception ex)
            {
                throw ex.InnerException ?? ex;
            }
            return true;
        }

        public bool KillDataBase(string databaseName)
        {
            try
            {
                // A missing database gives false. An existing one is removed with SMO
                // KillDatabase, which also ends its connections.
                if (m_server.Databases.Contains(databaseName))
                {
                    m_server.KillDatabase(databaseName);

                }
                else
                {
                    return false;
                }
                
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return true;
        }

        #endregion

    }
}
