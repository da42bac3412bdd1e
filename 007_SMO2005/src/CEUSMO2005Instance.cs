/*
 * Keeps one SMO Server connection for an instance and does server-level work on it: listing
 * databases with their status, attaching sets of files, detaching, creating and dropping
 * databases, and ending connections. A login method has to run first, because the other methods
 * work on m_server, and once a Server exists later logins change nothing. GetInstance hands that
 * same Server to the backup and restore wrappers, which cast it back. Attaching tries
 * compatibility levels from newest to oldest, and each attempt creates or detaches the target
 * database before it attaches the given files.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections.Specialized;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;
using EUSMOInterface;

namespace SMO2005
{
     public class CEUSMO2005Instance : IEUSMOInstance
    {
        public bool LoginWithWindowsUser(string instance)
        {
            try
            {
                // A Server is built only when none exists, so a second login, even with another
                // instance name, keeps the first connection and still returns true.
                if (null == m_server)
                {
                    this.m_instance = instance;
                    ServerConnection connection = new ServerConnection(m_instance);
                    // LoginSecure set to true uses the Windows account of the running process.
                    connection.LoginSecure = true;
                    m_server = new Server(connection);                    
                }
            }
            catch (Exception ex)
            {
                // Resetting m_server to null lets a later login try again.
                Console.WriteLine("err message:" + ex.Message);
                m_server = null;
                return false;
            }

            return true;
        }
         public bool LoginWithDBUser( string instance , string strUser, string Password ) 
         {
             try
             {
                 if (null == m_server)
                 {
                     this.m_instance = instance;
                     ServerConnection connection = new ServerConnection(m_instance);
                     // SQL Server authentication: the given user name and password are used
                     // instead of Windows credentials.
                     connection.LoginSecure = false;
                     connection.Login = strUser;
                     connection.Password = Password;
                     m_server = new Server(connection);
                     
                 }
             }
             catch (Exception ex)
             {
                Console.WriteLine("err message:" + ex.Message);
                m_server = null;
                return false;
             }

             return true;
         }

         /// <summary>
         /// Each entry is the name, a dot and the database status, so an online database named
         /// Sales gives Sales.Normal; the list is empty before a login.
         /// </summary>
         public List<string> EnumDataBases()
         {
            List<string> dblst = new List<string>();
            if (null != m_server)
            {
                if (null == m_server.Databases)
                {
                    Console.WriteLine("<<<* the property Databases is null *>>>");
                }
                else
                {
                    try
                    {
                        Console.WriteLine("data base Refresh!");
                        // Refresh reloads the collection so that databases created or attached
                        // since the last read appear; a failed refresh is only logged, and the
                        // cached list is used.
                        m_server.Databases.Refresh();
                    }
                    catch (Exception err)
                    {
                        Console.WriteLine("data base Refresh error:" + err.Message);
                    }
                    for (int i = 0; i < m_server.Databases.Count; ++i)
                    {
                        try
                        {
                            Console.WriteLine("enum database Name" + m_server.Databases[i].Name);
                        }
                        catch (Exception err)
                        {
                            Console.WriteLine("enum database Name error:" + err.Message);
                        }
                        try
                        {
                            // When reading Status throws, the catch below still adds the name with
                            // the Normal suffix, so there is one entry for each database.
                            dblst.Add(m_server.Databases[i].Name + "." + m_server.Databases[i].Status.ToString());
                        }
                        catch (Exception ex)
                        {
                            dblst.Add(m_server.Databases[i].Name + ".Normal");
                            Console.WriteLine("Databases Status is null:" + m_server.Databases[i].Name);
                            Console.WriteLine("err message:" + ex.Message);
                        }
                    }
                }
            }




             return dblst;
         }

         /// <summary>
         /// Returns the shared Server, or null before a successful login.
         /// </summary>
         public object GetInstance( ) 
         {
             return m_server;
         }

         /// <summary>
         /// Attaches files under a name: if the name does not exist a placeholder database is
         /// created to get an owner and is then detached; otherwise the existing one is detached
         /// and replaced by the given files, or attached again from its own files when they fail.
         /// </summary>
         private bool AttachDataBase( string databaseName, List<string> files , AttachDBOptions options, CompatibilityLevel compatibilityLevel ) 
         {
             // Declared outside the try so the catch can tell which branch ran: delLst holds
             // placeholder files to delete, and oldFiles holds original files to attach back.
             List<string> delLst = null;
             StringCollection oldFiles = null;
             string owner = null;
             try
             {
                 bool bDelDB = false;
                 Console.WriteLine("1 search database:" + databaseName);
                 // This check fixes the branch for the whole call; bDelDB records that the
                 // database was created here.
                 if (!m_server.Databases.Contains(databaseName)) 
                 {
                     bDelDB = true;
                     Console.WriteLine("1-1 no found and create database:" + databaseName);
                     if (!CreateDataBase(databaseName))
                     {
                         return false;
                     }
                     CEUSMO2005DataBase newdb = new CEUSMO2005DataBase();
                     newdb.Attach(m_server.Databases[databaseName]);
                     // Paths of the placeholder's files are kept so they can be deleted once it is
                     // detached, since detaching leaves them on disk.
                     delLst = newdb.getDBFiles();
                     newdb = null;
                 }
                 Console.WriteLine("2 detach database:" + databaseName);
                 // The owner is read before any detach because the attach below passes it on.
                 owner = m_server.Databases[databaseName].Owner;
                 m_server.Databases[databaseName].CompatibilityLevel = compatibilityLevel;
                 if (bDelDB)
                 {
                     // The placeholder is detached with statistics updated and its files are
                     // deleted, so only its owner is carried into the attach.
                     DeAttachDataBase(databaseName, true);
                     for (int i = 0; i < delLst.Count; ++i)
                     {
                         File.Delete(delLst[i]);
                     }
                 }
                 else
                 {
                     CEUSMO2005DataBase olddb = new CEUSMO2005DataBase();
                     olddb.Attach(m_server.Databases[databaseName]);
                     // Paths are read before detaching, since a detached database can no longer be
                     // asked for them.
                     string[] ownFiles = olddb.getDBFiles().ToArray();
                     m_server.DetachDatabase(databaseName, true);
                     oldFiles = new StringCollection();
                     oldFiles.AddRange(ownFiles);
                 }
                 Console.WriteLine("2-1  database ower:" + owner);
                 Console.WriteLine("3 get options");


                 StringCollection objFiles = new StringCollection( );
                 for ( int n = 0; n < files.Count; ++n )
                 {
                     Console.WriteLine("4 add files:" + files[n]);
                     objFiles.Add( files[n] );
                 }

                Console.WriteLine("5 get options");
                 AttachOptions smoOptions = AttachOptions.None;
                 switch ( options ) 
                 {
                     // Options map by name, and unknown values stay None.
                     case AttachDBOptions.ErrorBrokerConversations:
                         smoOptions = AttachOptions.ErrorBrokerConversations;
                         break;
                     case AttachDBOptions.EnableBroker:
                         smoOptions = AttachOptions.EnableBroker;
                         break;
                     case AttachDBOptions.NewBroker:
                         smoOptions = AttachOptions.NewBroker;
                         break;
                     case AttachDBOptions.None:
                         smoOptions = AttachOptions.None;
                         break;
                     case AttachDBOptions.RebuildLog:
                         smoOptions = AttachOptions.RebuildLog;
                         break;
                 }

                Console.WriteLine("6 attach data begin");
                 // Passing the saved owner makes the attached database keep the owner that was
                 // read before the detach.
                 m_server.AttachDatabase( databaseName, objFiles, owner, smoOptions );
                Console.WriteLine("7 attach data end");

             }
             catch ( Exception ex ) 
             {
                 // delLst is non-null only once the placeholder exists, so a failure inside
                 // CreateDataBase deletes nothing; an exception thrown here or by the re-attach
                 // below leaves the method instead of returning false.
                 if ( null != delLst )
                 {
                    for (int i = 0; i < delLst.Count; ++i)
                    {
                        File.Delete(delLst[i]);
                    }
                 }
                 if ( null != oldFiles )
                 {
                     m_server.AttachDatabase( databaseName, oldFiles, owner, AttachOptions.None );
                 }
                Console.WriteLine("ex:" + (ex.InnerException ?? ex).ToString());
                Console.WriteLine("ex:" + (ex.InnerException ?? ex).Message);
                // False sends the public overload on to the next older compatibility level.
                return false ;
             }
             return true;
         }
         public bool AttachDataBase(string databaseName, List<string> files, AttachDBOptions options)
         {
             // Tries Version90 down to Version60 and stops at the first success; each attempt
             // repeats the whole create or detach cycle, so for a missing name a placeholder can
             // be created and removed up to five times.
             if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version90 ))
                 return true;
             else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version80))
                 return true;
             else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version70))
                 return true;
             else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version65))
                 return true;
             else if (AttachDataBase(databaseName, files, options, Microsoft.SqlServer.Management.Smo.CompatibilityLevel.Version60))
                 return true;             
            return false;
         }

         public bool DeAttachDataBase( string databaseName, bool updateStatistics ) 
         {
             try
             {
                 // Failures are rethrown as the nested server exception, so a true result means
                 // the detach ran.
                 m_server.DetachDatabase( databaseName, updateStatistics );
             }
             catch ( Exception ex )
             {
                 throw ex.InnerException ?? ex;
             }
             return true;
         }

         public void KellProcess( string databaseName ) 
         {
             try
             {
                 // Ends every server process connected to the named database.
                 m_server.KillAllProcesses( databaseName );
             }
             catch ( Exception ex ) 
             {
                 throw ex.InnerException ?? ex;
             }
         }

         public bool CreateDataBase( string databaseName ) 
         {
             try
             {
                 // Creates the database with the server's default files and settings; failures are
                 // rethrown, so true always means it was created.
                 Microsoft.SqlServer.Management.Smo.Database newDatabase = new Microsoft.SqlServer.Management.Smo.Database(m_server, databaseName);
                 newDatabase.Create();

             }
             catch ( Exception ex ) 
             {
                 throw ex.InnerException ?? ex;
             }
             return true;
         }
         public bool KillDataBase( string databaseName ) 
         {
             try
             {
                 // A missing name returns false instead of throwing; KillDatabase drops an
                 // existing database after ending its connections.
                 if (m_server.Databases.Contains(databaseName))
                 {

                     m_server.KillDatabase(databaseName);
                 }
                 else
                 {
                     return false;
                 }
             }
             catch ( Exception ex )
             {
                 throw ex;
             }
             return true;
         }

         public IEUSMODataBase getDataBase(string dbName)
         {
            Console.WriteLine("***smo2005 get database:" + dbName + "***");
            CEUSMO2005DataBase retdb = new CEUSMO2005DataBase();
            // Unlike the other lookups, this throws when the name is absent.
            if (m_server.Databases.Contains(dbName))
            {
                retdb.Attach(m_server.Databases[dbName]);
                return retdb;
            }
            throw new Exception("***no found database name***");
         }

         private string m_instance;
         /// <summary>
         /// Null until a login succeeds; apart from EnumDataBases, GetInstance and the logins, each
         /// method needs it set.
         /// </summary>
         private Server m_server;
     }
}
