// Stand-in for SQL Server: BACKUP and RESTORE over the store, and the stand-in's own backup media
// format (a file of backup sets: "SQLSTANDIN-BAK 1\n", then per set an Int32 length and the set as
// XML with the database files' bytes inside). RESTORE HEADERONLY / FILELISTONLY give SQL Server's
// documented columns in SQL Server's documented order.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Xml.Serialization;

namespace SqlServerStandIn
{
    public partial class SqlInstance
    {
        /// <summary>
        /// Backup builds the set from the database inside one Update call and checks every device.
        /// A second Update then writes the set to each device and commits its LSNs to the catalog.
        /// Restore reads the chosen set and checks it in one Update; in another Update,
        /// ApplyRestore checks again, writes the files to their targets and replaces or adds the
        /// database's catalog entry. Store errors from Backup, Restore and the media reads of
        /// HEADERONLY and FILELISTONLY end with error 3013 unless they already carry it.
        /// </summary>
        static readonly XmlSerializer s_setXml = new XmlSerializer(typeof(BackupSetRecord));
        static readonly byte[] MediaMagic = Encoding.ASCII.GetBytes("SQLSTANDIN-BAK 1\n");

        static SqlStoreException Terminating(SqlStoreException ex, string verb)
        {
            if (!ex.Errors.Any(e => e.Number == 3013))
            {
                ex.Then(3013, verb + " is terminating abnormally.");
            }
            return ex;
        }

        /// <summary>Reads every backup set of a media file: 3201 when it cannot be opened, 3241 when it is no backup.</summary>
        public static List<BackupSetRecord> ReadMedia(string device, bool headersOnly = false)
        {
            string path = SqlStore.LocalPath(device);
            if (!File.Exists(path))
            {
                throw new SqlStoreException(3201, string.Format("Cannot open backup device '{0}'. Operating system error 2(The system cannot find the file specified.).", device));
            }
            var sets = new List<BackupSetRecord>();
            using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var r = new BinaryReader(fs))
            {
                byte[] magic = r.ReadBytes(MediaMagic.Length);
                if (!magic.SequenceEqual(MediaMagic))
                {
                    throw new SqlStoreException(3241, string.Format("The media family on device '{0}' is incorrectly formed. SQL Server cannot process this media family.", device));
                }
                while (fs.Position < fs.Length)
                {
                    int len = r.ReadInt32();
                    byte[] xml = r.ReadBytes(len);
                    using (var ms = new MemoryStream(xml))
                    {
                        var set = (BackupSetRecord)s_setXml.Deserialize(ms);
                        if (headersOnly) set.Files.ForEach(f => f.Data = null);
                        sets.Add(set);
                    }
                }
            }
            return sets;
        }

        static void WriteMedia(string device, BackupSetRecord set, bool initialize)
        {
            string path = SqlStore.LocalPath(device);
            string dir = Path.GetDirectoryName(Path.GetFullPath(path));
            if (!Directory.Exists(dir))
            {
                throw new SqlStoreException(3201, string.Format("Cannot open backup device '{0}'. Operating system error 3(The system cannot find the path specified.).", device));
            }
            byte[] xml;
            using (var ms = new MemoryStream())
            {
                s_setXml.Serialize(ms, set);
                xml = ms.ToArray();
            }
            bool fresh = initialize || !File.Exists(path) || new FileInfo(path).Length == 0;
            using (var fs = new FileStream(path, fresh ? FileMode.Create : FileMode.Append, FileAccess.Write))
            using (var w = new BinaryWriter(fs))
            {
                if (fresh) w.Write(MediaMagic);
                w.Write(xml.Length);
                w.Write(xml);
            }
        }

        static byte[] Pack(byte[] data, bool compress)
        {
            if (!compress) return data;
            using (var ms = new MemoryStream())
            {
                using (var gz = new GZipStream(ms, CompressionMode.Compress)) gz.Write(data, 0, data.Length);
                return ms.ToArray();
            }
        }

        static byte[] Unpack(byte[] data, bool compressed)
        {
            if (!compressed) return data;
            using (var gz = new GZipStream(new MemoryStream(data), CompressionMode.Decompress))
            using (var ms = new MemoryStream())
            {
                gz.CopyTo(ms);
                return ms.ToArray();
            }
        }

        /// <summary>The on-disk database version a server writes (611 for 2005, 655 for 2008, 661 for 2008 R2, 706 for 2012).</summary>
        static int DbVersion(string version)
        {
            int major = SqlStore.ParseMajor(version);
            // Unlike SQL Server, which gives other versions their own numbers, this stub gives
            // every major other than 9 and 10 the value 706, including 8.
            return major == 9 ? 611 : major == 10 ? (version.StartsWith("10.50") ? 661 : 655) : 706;
        }

        static int Pages(long bytes)
        {
            // Page counts come from the whole file length rounded up to 8192-byte pages, at least
            // 1, not from the pages in use as in SQL Server: a 20000-byte file gives (20000 +
            // 8191) / 8192 = 3.
            return (int)Math.Max(1, (bytes + 8191) / 8192);
        }

        static string Verb(int backupType, bool restore)
        {
            return (restore ? "RESTORE " : "BACKUP ") + (backupType == 2 ? "LOG" : "DATABASE");
        }

        // ---------------------------------------------------------------- BACKUP

        /// <summary>BACKUP DATABASE / LOG to the request's devices; messages go to op (3211, 4035, 3014).</summary>
        public void Backup(BackupRequest req, StoreOperation op)
        {
            string verb = req.Action == 2 ? "BACKUP LOG" : "BACKUP DATABASE";
            try
            {
                BackupSetRecord set = Update(st => PrepareBackup(st, req));
                if (set == null)
                {
                    op.Send(3014, "BACKUP LOG WITH TRUNCATE_ONLY successfully processed 0 pages in 0.001 seconds (0.000 MB/sec).");
                    return;
                }
                foreach (string device in req.Devices)
                {
                    if (!Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(SqlStore.LocalPath(device)))))
                    {
                        throw new SqlStoreException(3201, string.Format("Cannot open backup device '{0}'. Operating system error 3(The system cannot find the path specified.).", device));
                    }
                    if (!req.Initialize && File.Exists(SqlStore.LocalPath(device)) && new FileInfo(SqlStore.LocalPath(device)).Length > 0)
                    {
                        ReadMedia(device, true);
                    }
                    else if (req.Initialize && File.Exists(SqlStore.LocalPath(device)) && new FileInfo(SqlStore.LocalPath(device)).Length > 0)
                    {
                        var unexpired = ReadMedia(device, true).FirstOrDefault(s => s.ExpirationDate.HasValue && s.ExpirationDate.Value > DateTime.Now);
                        if (unexpired != null)
                        {
                            throw new SqlStoreException(4030, string.Format("The medium on device '{0}' expires on {1} and cannot be overwritten.", device, unexpired.ExpirationDate.Value.ToString("MMM d yyyy h:mmtt")));
                        }
                    }
                }
                DateTime start = DateTime.Now;
                op.Progress(verb);
                set.BackupStartDate = start;
                set.BackupFinishDate = DateTime.Now;
                // The catalog changes (LSNs, differential base, log truncation) only once the set is written.
                Update(st =>
                {
                    // Each device receives the complete set, unlike SQL Server, where a backup to
                    // several devices splits the data into one media family per device.
                    foreach (string device in req.Devices) WriteMedia(device, set, req.Initialize);
                    CommitBackup(st, set);
                });
                int total = 0;
                foreach (var f in set.Files)
                {
                    var meta = set.Database.Files.First(x => x.Id == f.FileId);
                    int pages = Pages(Unpack(f.Data, set.Compressed).Length);
                    total += pages;
                    op.Send(4035, string.Format("Processed {0} pages for database '{1}', file '{2}' on file {3}.", pages, set.DatabaseName, meta.LogicalName, set.Position(req.Devices[0])));
                }
                double secs = Math.Max(0.001, (set.BackupFinishDate - start).TotalSeconds);
                op.Send(3014, string.Format("{0} successfully processed {1} pages in {2:0.000} seconds ({3:0.000} MB/sec).", verb, total, secs, total * 8192.0 / 1048576 / secs));
            }
            catch (SqlStoreException ex)
            {
                throw Terminating(ex, verb);
            }
        }

        BackupSetRecord PrepareBackup(InstanceState st, BackupRequest req)
        {
            var db = FindOnline(st, req.Database);
            int major = SqlStore.ParseMajor(st.Version);
            if (SameName(db.Name, "tempdb"))
            {
                throw new SqlStoreException(3147, "Backup and restore operations are not allowed on database tempdb.");
            }
            if (req.Compression && major < 10)
            {
                throw new SqlStoreException(155, "'COMPRESSION' is not a recognized BACKUP option.", 1, 15);
            }
            if (req.Devices.Count == 0)
            {
                throw new SqlStoreException(3206, "No entry in sysdevices for backup device ''. Update sysdevices and rerun statement.");
            }
            int type = req.Action == 2 ? 2 : req.Incremental ? 5 : 1;
            if (type == 2)
            {
                if (req.TruncateOnly)
                {
                    if (major >= 10) throw new SqlStoreException(155, "'TRUNCATE_ONLY' is not a recognized BACKUP option.", 1, 15);
                    TruncateLog(db);
                    db.LastLogBackupLsn = 0;
                    return null;
                }
                if (db.Options.RecoveryModel == 3)
                {
                    throw new SqlStoreException(4208, "The statement BACKUP LOG is not allowed while the recovery model is SIMPLE. Use BACKUP DATABASE or change the recovery model using ALTER DATABASE.");
                }
                if (db.DiffBaseLsn == 0 || db.LastLogBackupLsn == 0)
                {
                    throw new SqlStoreException(4214, "BACKUP LOG cannot be performed because there is no current database backup.");
                }
            }
            if (type == 5)
            {
                if (SameName(db.Name, "master"))
                {
                    throw new SqlStoreException(3024, "You can only perform a full backup of the master database. Use BACKUP DATABASE to back up the entire master database.");
                }
                if (db.DiffBaseLsn == 0)
                {
                    throw new SqlStoreException(3035, string.Format("Cannot perform a differential backup for database \"{0}\", because a current database backup does not exist. Perform a full database backup by reissuing BACKUP DATABASE, omitting the WITH DIFFERENTIAL option.", db.Name));
                }
            }
            var set = new BackupSetRecord
            {
                BackupName = req.Name, BackupDescription = req.Description, BackupType = type, ExpirationDate = req.ExpirationDate,
                Compressed = req.Compression, UserName = req.UserName, ServerName = ServerName, MachineName = SqlStore.MachineName,
                DatabaseName = db.Name, DatabaseVersion = DbVersion(st.Version),
                DatabaseCreationDate = db.CreateDate, CompatibilityLevel = db.CompatibilityLevel, RecoveryModel = db.Options.RecoveryModel,
                SoftwareVersion = st.Version, IsReadOnly = db.Options.ReadOnly, IsSingleUser = db.Options.UserAccess == 1,
                BackupSetGuid = Guid.NewGuid(), FamilyGuid = db.FamilyGuid, Database = db
            };
            if (type == 2)
            {
                set.FirstLsn = db.LastLogBackupLsn;
                set.LastLsn = db.Lsn + 1;
                set.CheckpointLsn = db.Lsn;
                set.DatabaseBackupLsn = db.DiffBaseLsn;
                var log = db.LogFile();
                set.Files.Add(new BackupFileImage { FileId = log.Id, Data = File.ReadAllBytes(SqlStore.LocalPath(log.PhysicalName)) });
            }
            else
            {
                set.FirstLsn = db.Lsn;
                // LSNs here are a counter that each backup raises by exactly one, unlike SQL
                // Server's log positions. With Lsn 40, a full backup records FirstLsn 40 and
                // LastLsn 41, and CommitBackup then raises the database's Lsn to 41.
                set.LastLsn = db.Lsn + 1;
                set.CheckpointLsn = db.Lsn;
                set.DatabaseBackupLsn = db.DiffBaseLsn;
                if (type == 5)
                {
                    set.DifferentialBaseLsn = db.DiffBaseLsn;
                    set.DifferentialBaseGuid = db.DiffBaseGuid;
                }
                WritePrimary(db);
                foreach (var f in db.Files)
                {
                    set.Files.Add(new BackupFileImage { FileId = f.Id, Data = File.ReadAllBytes(SqlStore.LocalPath(f.PhysicalName)) });
                }
            }
            long size = 0, packed = 0;
            foreach (var f in set.Files)
            {
                size += f.Data.Length;
                f.Data = Pack(f.Data, req.Compression);
                packed += f.Data.Length;
            }
            // BackupSize is a fixed formula rather than SQL Server's measured size: the raw bytes
            // rounded down to whole KB, plus 8 KB. For example, 20000 bytes give (19 + 8) * 1024 =
            // 27648.
            set.BackupSize = (size / 1024 + 8) * 1024;
            set.CompressedBackupSize = req.Compression ? packed : set.BackupSize;
            return set;
        }

        void CommitBackup(InstanceState st, BackupSetRecord set)
        {
            var db = st.Databases.FirstOrDefault(d => SameName(d.Name, set.DatabaseName));
            if (db == null) return;
            db.Lsn = Math.Max(db.Lsn, set.LastLsn);
            if (set.BackupType == 1)
            {
                db.DiffBaseLsn = set.CheckpointLsn;
                db.DiffBaseGuid = set.BackupSetGuid;
                if (db.LastLogBackupLsn == 0) db.LastLogBackupLsn = set.FirstLsn;
            }
            else if (set.BackupType == 2)
            {
                db.LastLogBackupLsn = set.LastLsn;
                TruncateLog(db);
            }
            WritePrimary(db);
        }

        static void TruncateLog(DatabaseState db)
        {
            File.WriteAllText(SqlStore.LocalPath(db.LogFile().PhysicalName), LogMagic + " " + db.FamilyGuid + "\n");
        }

        // ---------------------------------------------------------------- RESTORE

        static BackupSetRecord ReadSet(List<string> devices, int fileNumber, out List<BackupSetRecord> all)
        {
            if (devices.Count == 0)
            {
                throw new SqlStoreException(3206, "No entry in sysdevices for backup device ''. Update sysdevices and rerun statement.");
            }
            // Only the first device is read, so the other devices named in the request are neither
            // opened nor checked, unlike SQL Server, which needs every media family of the set.
            all = ReadMedia(devices[0]);
            int n = fileNumber <= 0 ? 1 : fileNumber;
            if (n > all.Count)
            {
                throw new SqlStoreException(4038, string.Format("Cannot find file ID {0} on device '{1}'.", n, devices[0]));
            }
            return all[n - 1];
        }

        /// <summary>RESTORE DATABASE / LOG from the request's first device (the set at FileNumber).</summary>
        public void Restore(RestoreRequest req, StoreOperation op)
        {
            string verb = req.Action == 4 ? "RESTORE LOG" : "RESTORE DATABASE";
            try
            {
                List<BackupSetRecord> all;
                var set = ReadSet(req.Devices, req.FileNumber, out all);
                verb = Verb(set.BackupType, true);
                if ((req.Action == 4) != (set.BackupType == 2))
                {
                    verb = req.Action == 4 ? "RESTORE LOG" : "RESTORE DATABASE";
                    throw new SqlStoreException(3013, string.Format("The backup set at position {0} is a {1} backup, which {2} cannot restore. {2} is terminating abnormally.",
                        all.IndexOf(set) + 1, set.BackupType == 2 ? "log" : "database", verb));
                }
                Update(st => CheckRestore(st, req, set));
                DateTime start = DateTime.Now;
                op.Progress(verb);
                var targets = Update(st => ApplyRestore(st, req, set));
                int total = 0;
                foreach (var f in set.Files)
                {
                    var meta = set.Database.Files.First(x => x.Id == f.FileId);
                    int pages = Pages(Unpack(f.Data, set.Compressed).Length);
                    total += pages;
                    op.Send(4035, string.Format("Processed {0} pages for database '{1}', file '{2}' on file {3}.", pages, req.Database, meta.LogicalName, all.IndexOf(set) + 1));
                }
                double secs = Math.Max(0.001, (DateTime.Now - start).TotalSeconds);
                op.Send(3014, string.Format("{0} successfully processed {1} pages in {2:0.000} seconds ({3:0.000} MB/sec).", verb, total, secs, total * 8192.0 / 1048576 / secs));
            }
            catch (SqlStoreException ex)
            {
                throw Terminating(ex, verb);
            }
        }

        Dictionary<int, string> Targets(InstanceState st, RestoreRequest req, BackupSetRecord set, DatabaseState existing)
        {
            foreach (string logical in req.Relocate.Keys)
            {
                if (!set.Database.Files.Any(f => SameName(f.LogicalName, logical)))
                {
                    throw new SqlStoreException(3234, string.Format("Logical file '{0}' is not part of database '{1}'. Use RESTORE FILELISTONLY to list the logical file names.", logical, req.Database));
                }
            }
            var targets = new Dictionary<int, string>();
            foreach (var f in set.Database.Files)
            {
                string target;
                if (!req.Relocate.TryGetValue(f.LogicalName, out target))
                {
                    var cur = set.BackupType == 1 || existing == null ? null : existing.Files.FirstOrDefault(x => x.Id == f.Id);
                    target = cur != null ? cur.PhysicalName : f.PhysicalName;
                }
                target = SqlStore.WindowsPath(SqlStore.LocalPath(target));
                string local = SqlStore.LocalPath(target);
                foreach (var other in st.Databases)
                {
                    if (other == existing) continue;
                    if (other.Files.Any(o => SameName(SqlStore.LocalPath(o.PhysicalName), local)))
                    {
                        throw new SqlStoreException(1834, string.Format("The file '{0}' cannot be overwritten.  It is being used by database '{1}'.", target, other.Name))
                            .Then(3156, string.Format("File '{0}' cannot be restored to '{1}'. Use WITH MOVE to identify a valid location for the file.", f.LogicalName, target));
                    }
                }
                if (!Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(local))))
                {
                    throw new SqlStoreException(5133, string.Format("Directory lookup for the file \"{0}\" failed with the operating system error 3(The system cannot find the path specified.).", target))
                        .Then(3156, string.Format("File '{0}' cannot be restored to '{1}'. Use WITH MOVE to identify a valid location for the file.", f.LogicalName, target));
                }
                targets[f.Id] = target;
            }
            return targets;
        }

        bool CheckRestore(InstanceState st, RestoreRequest req, BackupSetRecord set)
        {
            if (set.DatabaseVersion > DbVersion(st.Version))
            {
                throw new SqlStoreException(3169, string.Format("The database was backed up on a server running version {0}. That version is incompatible with this server, which is running version {1}. Either restore the database on a server that supports the backup, or use a backup that is compatible with this server.", set.SoftwareVersion, st.Version));
            }
            var db = st.Databases.FirstOrDefault(d => SameName(d.Name, req.Database));
            if (db != null && db.IsSystem && !SameName(db.Name, "master") && !SameName(db.Name, "model") && !SameName(db.Name, "msdb"))
            {
                throw new SqlStoreException(3147, "Backup and restore operations are not allowed on database tempdb.");
            }
            if (set.BackupType == 1)
            {
                // Without REPLACE, only a differing database name stops a full restore over an
                // existing database. SQL Server also refuses with 3159 when the tail of the log of
                // a FULL or BULK_LOGGED database has not been backed up; this stub has no such
                // check.
                if (db != null && !req.Replace && !SameName(db.Name, set.DatabaseName))
                {
                    throw new SqlStoreException(3154, string.Format("The backup set holds a backup of a database other than the existing '{0}' database.", db.Name));
                }
                if (db != null)
                {
                    CheckNotInUse(st, db, 3101, "Exclusive access could not be obtained because the database is in use.");
                }
            }
            else
            {
                if (db == null || db.Status != "RESTORING")
                {
                    throw new SqlStoreException(3117, "The log or differential backup cannot be restored because no files are ready to rollforward.");
                }
                if (set.BackupType == 5 && set.DifferentialBaseGuid != db.RestoredBaseGuid)
                {
                    throw new SqlStoreException(3136, "This differential backup cannot be restored because the database has not been restored to the correct earlier state.");
                }
                if (set.BackupType == 2 && set.FirstLsn > db.RestoredLsn)
                {
                    throw new SqlStoreException(4305, string.Format("The log in this backup set begins at LSN {0}, which is too recent to apply to the database. An earlier log backup that includes LSN {1} can be restored.", set.FirstLsn, db.RestoredLsn));
                }
                if (set.BackupType == 2 && set.LastLsn <= db.RestoredLsn)
                {
                    throw new SqlStoreException(4326, string.Format("The log in this backup set terminates at LSN {0}, which is too early to apply to the database. A more recent log backup that includes LSN {1} can be restored.", set.LastLsn, db.RestoredLsn));
                }
            }
            Targets(st, req, set, db);
            return true;
        }

        Dictionary<int, string> ApplyRestore(InstanceState st, RestoreRequest req, BackupSetRecord set)
        {
            CheckRestore(st, req, set);
            var existing = st.Databases.FirstOrDefault(d => SameName(d.Name, req.Database));
            var targets = Targets(st, req, set, existing);
            DatabaseState db = existing;
            if (set.BackupType != 2)
            {
                if (existing != null && set.BackupType == 1)
                {
                    foreach (var f in existing.Files)
                    {
                        if (!targets.Values.Any(t => SameName(SqlStore.LocalPath(t), SqlStore.LocalPath(f.PhysicalName))))
                        {
                            string p = SqlStore.LocalPath(f.PhysicalName);
                            if (File.Exists(p)) File.Delete(p);
                        }
                    }
                }
                foreach (var img in set.Files)
                {
                    File.WriteAllBytes(SqlStore.LocalPath(targets[img.FileId]), Unpack(img.Data, set.Compressed));
                }
                var meta = set.Database.PrimaryFile();
                db = ReadPrimary(targets[meta.Id]);
                db.Name = req.Database;
                db.IsSystem = existing != null && existing.IsSystem;
                db.Id = existing != null ? existing.Id : st.NextDatabaseId++;
                db.Owner = existing != null ? existing.Owner : (req.UserName ?? db.Owner);
                foreach (var f in db.Files) f.PhysicalName = targets[f.Id];
                if (set.BackupType == 1)
                {
                    db.DiffBaseLsn = set.CheckpointLsn;
                    db.DiffBaseGuid = set.BackupSetGuid;
                    db.RestoredBaseGuid = set.BackupSetGuid;
                    db.LastLogBackupLsn = set.LastLsn;
                }
                else
                {
                    db.DiffBaseLsn = existing.DiffBaseLsn;
                    db.DiffBaseGuid = existing.DiffBaseGuid;
                    db.RestoredBaseGuid = existing.RestoredBaseGuid;
                    db.LastLogBackupLsn = set.LastLsn;
                }
                if (existing != null) st.Databases.Remove(existing);
                st.Databases.Add(db);
            }
            db.RestoredLsn = set.LastLsn;
            db.Lsn = Math.Max(db.Lsn, set.LastLsn);
            if (set.BackupType == 2) db.LastLogBackupLsn = set.LastLsn;
            db.Status = req.NoRecovery ? "RESTORING" : "ONLINE";
            foreach (var s in st.Sessions.Where(s => SameName(s.Database, db.Name))) s.Database = "master";
            WritePrimary(db);
            if (!req.NoRecovery) TruncateLog(db);
            return targets;
        }

        /// <summary>RESTORE VERIFYONLY: the set exists and its files can be read back.</summary>
        public bool VerifyBackup(List<string> devices, int fileNumber, out string message)
        {
            try
            {
                List<BackupSetRecord> all;
                var set = ReadSet(devices, fileNumber, out all);
                // Verification here only re-reads the set and unpacks each file. A failure, of any
                // exception type, comes back as false with its message, where SQL Server's RESTORE
                // VERIFYONLY raises an error ending in 3013.
                foreach (var f in set.Files) Unpack(f.Data, set.Compressed);
                message = string.Format("The backup set on file {0} is valid.", all.IndexOf(set) + 1);
                return true;
            }
            catch (Exception ex)
            {
                message = ex.Message;
                return false;
            }
        }

        // ---------------------------------------------------------------- HEADERONLY / FILELISTONLY

        /// <summary>RESTORE HEADERONLY: one row per backup set, SQL Server's columns in documented order
        /// (CompressedBackupSize from 10.0 on, Containment from 11.0 on).</summary>
        public DataTable ReadBackupHeader(string device)
        {
            int major = VersionMajor;
            List<BackupSetRecord> sets;
            try { sets = ReadMedia(device, true); }
            catch (SqlStoreException ex) { throw Terminating(ex, "RESTORE HEADERONLY"); }
            var t = new DataTable("BackupHeader");
            Action<string, Type> col = (n, ty) => t.Columns.Add(n, ty);
            col("BackupName", typeof(string)); col("BackupDescription", typeof(string)); col("BackupType", typeof(short));
            col("ExpirationDate", typeof(DateTime)); col("Compressed", typeof(byte)); col("Position", typeof(short));
            col("DeviceType", typeof(byte)); col("UserName", typeof(string)); col("ServerName", typeof(string));
            col("DatabaseName", typeof(string)); col("DatabaseVersion", typeof(int)); col("DatabaseCreationDate", typeof(DateTime));
            col("BackupSize", typeof(decimal)); col("FirstLSN", typeof(decimal)); col("LastLSN", typeof(decimal));
            col("CheckpointLSN", typeof(decimal)); col("DatabaseBackupLSN", typeof(decimal)); col("BackupStartDate", typeof(DateTime));
            col("BackupFinishDate", typeof(DateTime)); col("SortOrder", typeof(short)); col("CodePage", typeof(short));
            col("UnicodeLocaleId", typeof(int)); col("UnicodeComparisonStyle", typeof(int)); col("CompatibilityLevel", typeof(byte));
            col("SoftwareVendorId", typeof(int)); col("SoftwareVersionMajor", typeof(int)); col("SoftwareVersionMinor", typeof(int));
            col("SoftwareVersionBuild", typeof(int)); col("MachineName", typeof(string)); col("Flags", typeof(int));
            col("BindingID", typeof(Guid)); col("RecoveryForkID", typeof(Guid)); col("Collation", typeof(string));
            col("FamilyGUID", typeof(Guid)); col("HasBulkLoggedData", typeof(bool)); col("IsSnapshot", typeof(bool));
            col("IsReadOnly", typeof(bool)); col("IsSingleUser", typeof(bool)); col("HasBackupChecksums", typeof(bool));
            col("IsDamaged", typeof(bool)); col("BeginsLogChain", typeof(bool)); col("HasIncompleteMetaData", typeof(bool));
            col("IsForceOffline", typeof(bool)); col("IsCopyOnly", typeof(bool)); col("FirstRecoveryForkID", typeof(Guid));
            col("ForkPointLSN", typeof(decimal)); col("RecoveryModel", typeof(string)); col("DifferentialBaseLSN", typeof(decimal));
            col("DifferentialBaseGUID", typeof(Guid)); col("BackupTypeDescription", typeof(string)); col("BackupSetGUID", typeof(Guid));
            if (major >= 10) col("CompressedBackupSize", typeof(long));
            if (major >= 11) col("Containment", typeof(byte));
            for (int i = 0; i < sets.Count; i++)
            {
                var s = sets[i];
                string[] v = (s.SoftwareVersion ?? "0.0.0").Split('.');
                // BeginsLogChain is judged only by position on this media: the first log set of
                // that database is true and later ones false. For example, media holding full,
                // log, log gives false, true, false, rather than following SQL Server's actual log
                // chain.
                bool beginsChain = s.BackupType == 2 && !sets.Take(i).Any(p => p.BackupType == 2 && p.DatabaseName == s.DatabaseName);
                // Many columns are constants here instead of values from the set. DeviceType is
                // always 2; SortOrder, CodePage, the locale and comparison style, the vendor,
                // Flags and Collation are fixed. BindingID, RecoveryForkID and FirstRecoveryForkID
                // all repeat FamilyGUID, and ForkPointLSN is null. The bulk-logged, snapshot,
                // checksum, damage, incomplete-metadata, force-offline and copy-only flags are
                // always false.
                var row = new List<object>
                {
                    s.BackupName ?? (object)DBNull.Value, s.BackupDescription ?? (object)DBNull.Value, (short)s.BackupType,
                    s.ExpirationDate.HasValue ? (object)s.ExpirationDate.Value : DBNull.Value, (byte)(s.Compressed ? 1 : 0), (short)(i + 1),
                    (byte)2, s.UserName, s.ServerName,
                    s.DatabaseName, s.DatabaseVersion, s.DatabaseCreationDate,
                    (decimal)s.BackupSize, (decimal)s.FirstLsn, (decimal)s.LastLsn,
                    (decimal)s.CheckpointLsn, (decimal)s.DatabaseBackupLsn, s.BackupStartDate,
                    s.BackupFinishDate, (short)52, (short)0,
                    1033, 196609, (byte)s.CompatibilityLevel,
                    4608, int.Parse(v[0]), int.Parse(v[1]),
                    v.Length > 2 ? int.Parse(v[2]) : 0, s.MachineName, 512,
                    s.FamilyGuid, s.FamilyGuid, "SQL_Latin1_General_CP1_CI_AS",
                    s.FamilyGuid, false, false,
                    s.IsReadOnly, s.IsSingleUser, false,
                    false, beginsChain, false,
                    false, false, s.FamilyGuid,
                    DBNull.Value, s.RecoveryModel == 3 ? "SIMPLE" : s.RecoveryModel == 2 ? "BULK-LOGGED" : "FULL",
                    s.BackupType == 5 ? (object)(decimal)s.DifferentialBaseLsn : DBNull.Value,
                    s.BackupType == 5 ? (object)s.DifferentialBaseGuid : DBNull.Value,
                    s.BackupType == 1 ? "Database" : s.BackupType == 2 ? "Transaction Log" : "Database Differential",
                    s.BackupSetGuid
                };
                if (major >= 10) row.Add(s.CompressedBackupSize);
                if (major >= 11) row.Add((byte)0);
                t.Rows.Add(row.ToArray());
            }
            return t;
        }

        /// <summary>RESTORE FILELISTONLY: one row per database file of the set, documented column order
        /// (TDEThumbprint from 10.0 on).</summary>
        public DataTable ReadFileList(string device, int fileNumber)
        {
            BackupSetRecord set;
            try
            {
                List<BackupSetRecord> all;
                set = ReadSet(new List<string> { device }, fileNumber, out all);
            }
            catch (SqlStoreException ex) { throw Terminating(ex, "RESTORE FILELIST"); }
            int major = VersionMajor;
            var t = new DataTable("FileList");
            t.Columns.Add("LogicalName", typeof(string)); t.Columns.Add("PhysicalName", typeof(string));
            t.Columns.Add("Type", typeof(string)); t.Columns.Add("FileGroupName", typeof(string));
            t.Columns.Add("Size", typeof(decimal)); t.Columns.Add("MaxSize", typeof(decimal));
            t.Columns.Add("FileId", typeof(long)); t.Columns.Add("CreateLSN", typeof(decimal));
            t.Columns.Add("DropLSN", typeof(decimal)); t.Columns.Add("UniqueId", typeof(Guid));
            t.Columns.Add("ReadOnlyLSN", typeof(decimal)); t.Columns.Add("ReadWriteLSN", typeof(decimal));
            t.Columns.Add("BackupSizeInBytes", typeof(long)); t.Columns.Add("SourceBlockSize", typeof(int));
            t.Columns.Add("FileGroupId", typeof(int)); t.Columns.Add("LogGroupGUID", typeof(Guid));
            t.Columns.Add("DifferentialBaseLSN", typeof(decimal)); t.Columns.Add("DifferentialBaseGUID", typeof(Guid));
            t.Columns.Add("IsReadOnly", typeof(bool)); t.Columns.Add("IsPresent", typeof(bool));
            if (major >= 10) t.Columns.Add("TDEThumbprint", typeof(byte[]));
            foreach (var f in set.Database.Files)
            {
                var img = set.Files.FirstOrDefault(x => x.FileId == f.Id);
                // MaxSize, SourceBlockSize and the DropLSN, ReadOnlyLSN and ReadWriteLSN values
                // are constants in this stub. FileGroupId is 1 for data files and 0 otherwise,
                // whatever their filegroup, and LogGroupGUID and TDEThumbprint are always null.
                var row = new List<object>
                {
                    f.LogicalName, f.PhysicalName, f.Type, f.FileGroup ?? (object)DBNull.Value,
                    (decimal)(f.SizeKB * 1024), 35184372080640m, (long)f.Id, (decimal)f.CreateLsn,
                    0m, f.UniqueId, 0m, 0m,
                    img != null && img.Data != null ? (long)Unpack(img.Data, set.Compressed).Length : 0L, 512,
                    f.Type == "D" ? 1 : 0, DBNull.Value,
                    set.BackupType == 5 ? (object)(decimal)set.DifferentialBaseLsn : 0m, set.DifferentialBaseGuid,
                    false, img != null
                };
                if (major >= 10) row.Add(DBNull.Value);
                t.Rows.Add(row.ToArray());
            }
            return t;
        }
    }

    static class BackupSetExtensions
    {
        /// <summary>Position the set got on the device (after it was written).</summary>
        public static int Position(this BackupSetRecord set, string device)
        {
            try
            {
                var sets = SqlInstance.ReadMedia(device, true);
                int i = sets.FindIndex(s => s.BackupSetGuid == set.BackupSetGuid);
                return i + 1;
            }
            catch (SqlStoreException) { return 1; }
        }
    }
}
