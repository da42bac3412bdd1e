/*
 * Restores a database or a log from a backup file, either in place or with every file moved into a
 * target folder, and reads backup headers. Each restore builds a new SMO Restore, connects its
 * events to m_event, runs SqlRestore, then brings the database online and verifies the backup. On
 * failure the database is set back online, or dropped when the relocating restore created it.
 * OnAbort stops the Restore held in m_Restore.
 */
using System;
using System.Data;
using System.IO;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;
using EUSMOInterface;

namespace SMO2005
{
     public class CEUSMO2005Restore : CVirtualEUSMORestore
     {
         /// <summary>
         /// nFileNumber chooses which backup set inside the file to restore, counting from 1.
         /// </summary>
         protected override void OnRestore( IEUSMOInstance instance, string sourceFileName, int nFileNumber ) 
         {
             try
             {


                 Console.WriteLine("<<<smo2005:get server>>>");

                 Server server = ( Server )instance.GetInstance( );
                 Console.WriteLine("<<<smo2005:create restore>>>");

                 // A new Restore on each call means handlers from an earlier restore are not
                 // attached to this one.
                 m_Restore = new Microsoft.SqlServer.Management.Smo.Restore( );
                 m_Restore.PercentComplete += new PercentCompleteEventHandler( RestorePercentComplete );
                 m_Restore.Information += new Microsoft.SqlServer.Management.Common.ServerMessageEventHandler( RestoreInformation );
                 m_Restore.Complete += new Microsoft.SqlServer.Management.Common.ServerMessageEventHandler( RestoreComplete );

                 Console.WriteLine("<<<smo2005:create device item>>>");

                 BackupDeviceItem item = new BackupDeviceItem( sourceFileName, DeviceType.File );
                 m_Restore.Devices.Add( item );
                 m_Restore.FileNumber = nFileNumber;
                 m_Restore.Database = this.DataBasename;
                 m_Restore.PercentCompleteNotification = 1;
                 // ReplaceDatabase lets the restore overwrite an existing database of that name.
                 m_Restore.ReplaceDatabase = true;

                 // IsActionDB chooses a full database restore; otherwise a log restore is read
                 // from the same file.
                 if ( this.IsActionDB ) 
                 {
                     m_Restore.Action = RestoreActionType.Database;
                 }
                 else
                 {
                     m_Restore.Action = RestoreActionType.Log;
                 }

                 // With Replace false the database stays in the restoring state so further log
                 // backups can follow, and it is neither set online nor verified.
                 if ( !this.Replace ) 
                 {
                     m_Restore.NoRecovery = true;
                 }

                 Console.WriteLine("<<<smo2005:restore start>>>");
                 m_Restore.SqlRestore( server );
                 Console.WriteLine("<<<smo2005:set database online>>>");

                 if ( this.Replace ) 
                 {
                    // Only after a recovering restore is the database set online and the backup
                    // verified; a failed check throws with the server's text, which the catch
                    // rethrows as is.
                    server.Databases[this.DataBasename].SetOnline( );
                     string strError;
                     if ( !m_Restore.SqlVerify( server, true, out strError ) ) 
                     {
                         throw new Exception( strError );
                     }
                 }
             }
             catch ( Exception ex )
             {
                 // On failure the database is forced back online before rethrowing, so a half
                 // finished restore does not leave it offline; a failure there is only logged.
                 try 
                 {
                     Server server = ( Server )instance.GetInstance( );
                     server.Databases[this.DataBasename].SetOnline( );
                 }
                 catch ( Exception innerEx ) 
                 {
                    Console.WriteLine("<<<online error :" + (innerEx.InnerException ?? innerEx).Message + ">>>");
                 }
                 // Rethrows the inner exception, which holds the server error, or the exception
                 // itself when it has none.
                 Console.WriteLine("<<<error :" + (ex.InnerException ?? ex).Message + ">>>");
                 throw ex.InnerException ?? ex;
             }
         }

         #region "Event fire"
         private void RestoreComplete(object sender, ServerMessageEventArgs e)
         {
             if ( null != m_event )
             {
                 Console.WriteLine("<<<smo2005:restore complete>>>");
                 // Without m_event these handlers write nothing at all, not even the console line.
                 m_event.CommpleteEvent( e.Error.Message );
             }
         }

         private void RestoreInformation(object sender, ServerMessageEventArgs e)
         {
             if ( null != m_event )
             {
                 Console.WriteLine( string.Format( "<<<smo2005:restore notify:{0}>>>", e.Error.Message ) );
                 m_event.NotifyEvent( e.Error.Message );
             }
         }

         private void RestorePercentComplete(object sender, PercentCompleteEventArgs e)
         {
             if ( null != m_event )
             {
                 Console.WriteLine( string.Format( "<<<smo2005:restore percent:{0}>>>", e.Percent ) );
                 // Steps follow PercentCompleteNotification: every percent for an in-place
                 // restore, every 10 percent when files are relocated.
                 m_event.PercentEvent( e.Percent );
             }
         }

         protected override void OnRestore( IEUSMOInstance instance, string sourceFileName, string destFolder, int nFileNumber ) 
         {
             // Records whether this call created the database, so the catch drops it instead of
             // only setting it online.
             bool bCreate = false;
             try
             {
                 Server server = ( Server )instance.GetInstance( );
                 if ( !server.Databases.Contains( this.DataBasename ) )
                 {
                     // Creating the database first makes the name exist before the restore, and
                     // ReplaceDatabase below lets the backup overwrite it.
                     instance.CreateDataBase( this.DataBasename );
                     bCreate = true;
                 }
                 m_Restore = new Microsoft.SqlServer.Management.Smo.Restore( );
                 m_Restore.PercentComplete += new PercentCompleteEventHandler( RestorePercentComplete );
                 m_Restore.Information += new Microsoft.SqlServer.Management.Common.ServerMessageEventHandler( RestoreInformation );
                 m_Restore.Complete += new Microsoft.SqlServer.Management.Common.ServerMessageEventHandler( RestoreComplete );
                 
                 BackupDeviceItem item = new BackupDeviceItem( sourceFileName, DeviceType.File );
                 m_Restore.Devices.Add( item );


                 m_Restore.FileNumber = nFileNumber;
                 // Reads the file list of the chosen backup set: column 0 is the logical name and
                 // column 1 the stored physical path.
                 DataTable tableFiles = m_Restore.ReadFileList( server );
                 foreach ( DataRow dr in tableFiles.Rows ) 
                 {
                     string strLogicalName = dr[0].ToString();
                     CDBFileName dbFileName = new CDBFileName( );
                     dbFileName.Path = dr[1].ToString( );
                     // destFolder and the name are joined with a backslash, so a destFolder that
                     // already ends in one gives a doubled separator.
                     string strNewFileName = string.Format( @"{0}\{1}", destFolder, dbFileName.FileName );
                     RelocateFile relocatefile = new RelocateFile( strLogicalName, strNewFileName );
                     // Every logical file gets a RelocateFile, so none is restored to its stored
                     // location.
                     m_Restore.RelocateFiles.Add( relocatefile );
                 }


                m_Restore.Database = this.DataBasename;

                m_Restore.PercentCompleteNotification = 10;
                m_Restore.ReplaceDatabase = true;

                m_Restore.SqlRestore( server );
                server.Databases[this.DataBasename].SetOnline( );
                string strError;
                if ( !m_Restore.SqlVerify( server, true, out strError ) ) 
                {
                    throw new Exception( strError );
                }
             }
             catch ( Exception ex )
             {
                 try
                 {
                     // A database this call created is dropped; an existing one is only set back
                     // online.
                     if ( bCreate  ) 
                     {
                         instance.KillDataBase( this.DataBasename );
                     }
                     else
                     {
                         Server server = ( Server )instance.GetInstance( );
                         server.Databases[this.DataBasename].SetOnline( );
                     }
                 }
                 catch ( Exception innerEx )
                 {
                     // Cleanup errors are only logged, so callers receive the original restore
                     // error.
                     Console.WriteLine("<<<cleanup error :" + (innerEx.InnerException ?? innerEx).Message + ">>>");
                 }
                 throw ex.InnerException ?? ex;
             }
         }

         #endregion

         protected override void OnAbort()
         {
             if ( null != m_Restore )
             {
                 // Stops the Restore made by the latest restore or header read; before either has
                 // run, nothing happens.
                 m_Restore.Abort( );
             }
         }

         /// <summary>
         /// Reads the header of a backup file; m_Restore is reused when present, with its devices
         /// replaced by this file.
         /// </summary>
         protected override DataTable OnGetBackFileHead( IEUSMOInstance instance, string sourceFileName )
         {
             // A Restore created here has no event handlers, and the next OnRestore replaces it.
             if ( null == m_Restore ) 
             {
                 m_Restore = new Microsoft.SqlServer.Management.Smo.Restore( );
             }
             Server server = ( Server )instance.GetInstance( );

             BackupDeviceItem item = new BackupDeviceItem( sourceFileName, DeviceType.File );
             m_Restore.Devices.Clear( );
             m_Restore.Devices.Add( item );
          
             // Returns one row for each backup set in the file; a row's Position column is the
             // number OnRestore takes as nFileNumber.
             return m_Restore.ReadBackupHeader( server );
         }

         /// <summary>
         /// Shared by restore, abort and header reading, and replaced on each restore.
         /// </summary>
         private Restore m_Restore;
     }
}
