using System;
using System.Data;
using System.IO;
using GalmeTo;
using SqlServerStandIn;
using Xunit;

namespace GalmeTo.Tests
{
    /// <summary>A SQL Server stand-in instance (11.0, login sa) of its own in a temp folder.</summary>
    public class StandIn : IDisposable
    {
        public const string Password = "Galme#1";
        // The instance as GalmeTo's callers name it.
        public static string Server = ".";
        public readonly string Root;
        public readonly SqlInstance Instance;

        public StandIn()
        {
            Root = Path.Combine(Path.GetTempPath(), "galmeto-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable(SqlStore.RootVariable, Root);
            Instance = SqlStore.Install(".", "11.0", "sa", Password);
            // A second login for the refused logins (a client pool may remember a failed open).
            SqlStore.Install(".", "11.0", "other", Password);
        }

        /// <summary>A new database, made by the store as a CREATE DATABASE would.</summary>
        public string NewDb(string prefix)
        {
            string name = prefix + Guid.NewGuid().ToString("N").Substring(0, 6);
            var s = Instance.Login("sa", Password);
            Instance.CreateDatabase(s, name);
            Instance.Logout(s);
            return name;
        }

        public void Dispose()
        {
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }
    }

    public class GalmeToTests : IClassFixture<StandIn>
    {
        // The single-bit options SetDBAgainstAttribute writes.
        const ulong AgainstBits = 0xFFFFul | 0x20000ul | 0x100000ul | 0x400000ul;
        readonly StandIn m_si;

#if GALMETO005
        // The value 005 (SqlClient; tests/GalmeTo005.Tests defines GALMETO005) gives where it differs from 004 (SMO).
        static T By<T>(T in004, T in005) { return in005; }
#else
        static T By<T>(T in004, T in005) { return in004; }
#endif

        public GalmeToTests(StandIn si)
        {
            m_si = si;
            Environment.SetEnvironmentVariable(SqlStore.RootVariable, si.Root);
        }

        CRenvaZaInstance Login()
        {
            var ins = new CRenvaZaInstance();
            Assert.Equal(0, ins.LoginWithDBUser(StandIn.Server, "sa", StandIn.Password));
            return ins;
        }

        static ulong Options(CRenvaZaInstance ins, string db)
        {
            return ins.EnumOneDataBase(db).GetDbOptions(0);
        }

        string Backup(CRenvaZaInstance ins, string db, bool compression)
        {
            string file = Path.Combine(m_si.Root, db + (compression ? ".zip.bak" : ".bak"));
            Assert.Equal(0, ins.BackupDB(db, file, compression));
            return file;
        }

        [Fact]
        public void LoginWithWindowsUserAndDisconnect()
        {
            var ins = new CRenvaZaInstance();
            Assert.Equal(0, ins.LoginWithWindowsUser(StandIn.Server));
            Assert.Equal(1, ins.InsHaveDBforName("master"));
            Assert.True(ins.Disconnect());
            Assert.Equal(-1, ins.InsHaveDBforName("master"));
            Assert.Equal(-1, ins.LoginWithWindowsUser(@".\NOSUCHINSTANCE"));
        }

        [Fact]
        public void LoginWithDBUserCodes()
        {
            var ins = Login();
            Assert.Equal(-1, new CRenvaZaInstance().LoginWithDBUser(StandIn.Server, "sa", "wrong"));
            m_si.Instance.SetSingleUser(true);
            try
            {
                // Another session is open: the single-user server refuses with 18461.
                Assert.Equal(1, new CRenvaZaInstance().LoginWithDBUser(StandIn.Server, "other", StandIn.Password));
            }
            finally
            {
                m_si.Instance.SetSingleUser(false);
            }
            ins.Disconnect();
        }

        [Fact]
        public void InstanceLookups()
        {
            string db = m_si.NewDb("fs");
            m_si.Instance.SetFilestream(db, "fsdir_" + db, 2);
            var ins = Login();
            Assert.Equal(1, ins.InsHaveDBforName(db));
            Assert.Equal(0, ins.InsHaveDBforName("nosuchdb"));
            Assert.Equal(1, ins.HaveDBFsDirNameInIns("fsdir_" + db));
            Assert.Equal(0, ins.HaveDBFsDirNameInIns("nosuchdir"));
            string path = ins.GetInsDefaultWorkPath();
            Assert.EndsWith("master.mdf", path);
            Assert.True(File.Exists(path));
            Assert.Equal("ERROR", new CRenvaZaInstance().GetInsDefaultWorkPath());
        }

        [Fact]
        public void ChangeDBNameCodes()
        {
            string a = m_si.NewDb("ren"), b = m_si.NewDb("ren");
            var ins = Login();
            Assert.Equal(0, ins.ChangeDBName(a, a + "x"));
            Assert.Equal(0, ins.InsHaveDBforName(a));
            Assert.Equal(1, ins.InsHaveDBforName(a + "x"));
            Assert.Equal(1, ins.ChangeDBName(a, "other"));
            Assert.Equal(2, ins.ChangeDBName(a + "x", b));
            Assert.Equal(-1, new CRenvaZaInstance().ChangeDBName(b, "other"));
        }

        [Fact]
        public void EnumDataBasesLeavesOutTempdbAndOffline()
        {
            string on = m_si.NewDb("on"), off = m_si.NewDb("off");
            m_si.Instance.SetOffline(off);
            var ins = Login();
            var all = ins.EnumDataBases(true);
            var noTemp = ins.EnumDataBases(false);
            Assert.Equal(all.GetDBsCount() - 1, noTemp.GetDBsCount());
            Assert.True(all.HaveDBinServer(null, "tempdb") >= 0);
            Assert.Equal(-1, noTemp.HaveDBinServer(null, "tempdb"));
            Assert.True(noTemp.HaveDBinServer(null, on) >= 0);
            Assert.Equal(-1, all.HaveDBinServer(null, off));
            Assert.Null(new CRenvaZaInstance().EnumDataBases(true));
        }

        [Fact]
        public void EnumDataBasesNameAndGetDbName()
        {
            string db = m_si.NewDb("nm");
            var ins = Login();
            int n = ins.EnumDataBasesName();
            Assert.Equal(m_si.Instance.Snapshot().Databases.Count, n);
            bool found = false;
            for (int i = 0; i < n; i++)
                found |= ins.GetDbName(i) == db;
            Assert.True(found);
            Assert.Equal(-1, new CRenvaZaInstance().EnumDataBasesName());
        }

        [Fact]
        public void EnumOneDataBaseAndItsGetters()
        {
            string db = m_si.NewDb("one");
            m_si.Instance.SetFilestream(db, "dir_" + db, 1);
            var ins = Login();
            // 005 gives an empty collection.
            Assert.Equal(By<int?>(null, 0), ins.EnumOneDataBase("nosuchdb")?.GetDBsCount());
            var d = ins.EnumOneDataBase(db);
            Assert.Equal(1, d.GetDBsCount());
            Assert.Equal(db, d.GetDbName(0));
            Assert.Equal(0, d.HaveDBinServer(StandIn.Server, db));
            Assert.Equal(-1, d.HaveDBinServer(StandIn.Server, "master"));
            Assert.False(d.IsSystemDB(0));
            Assert.Equal("dir_" + db, d.GetDBFsDirName(0));
            Assert.Equal(1, d.GetDBFsNonTransAccess(0));

            Assert.Equal(1, d.GetFileGroupCount(0));
            Assert.Equal(1, d.GetFileGroupFilesCount(0, 0));
            Assert.False(d.IsFileStreamFileGroup(0, 0));
            Assert.EndsWith(".mdf", d.GetDataFilePath(0, 0, 0));
            Assert.True(File.Exists(d.GetDataFilePath(0, 0, 0)));
            Assert.Equal(db, d.GetDataFileLogicName(0, 0, 0));
            Assert.Equal(1, d.GetDataFileID(0, 0, 0));
            Assert.Equal(1, d.GetLogFilesCount(0));
            Assert.EndsWith(".ldf", d.GetLogFilePath(0, 0));
            Assert.Equal(db + "_log", d.GetLogFileLogicName(0, 0));
            Assert.Equal(2, d.GetLogFileID(0, 0));
            double data = d.GetDataFileSize(0, 0, 0), log = d.GetLogFileSize(0, 0);
            Assert.True(data > 0 && log > 0);
            Assert.Equal((data + log) / 1024, d.GetDbSize(0), 3);
        }

        [Fact]
        public void GetDbOptionsBitLayout()
        {
            string db = m_si.NewDb("opt"), copy = m_si.NewDb("cpy");
            var ins = Login();
            // AnsiNullDefault, AutoShrink, Broker, NumericRoundAbort, page verify None,
            // RecursiveTriggers, BulkLogged, Restricted user.
            ulong word = 0x1ul | 0x80ul | 0x400ul | 0x20000ul | 0x80000ul | 0x400000ul | 0x1000000ul | 0x4000000ul;
            ins.ChangeDBAttribute(db, word, false);
            Assert.Equal(word, Options(ins, db));
            var o = m_si.Instance.GetDatabase(db).Options;
            Assert.True(o.AnsiNullDefault && o.AutoShrink && o.BrokerEnabled && o.RecursiveTriggersEnabled);
            Assert.False(o.AutoCreateStatistics || o.QuotedIdentifiersEnabled);
            Assert.Equal(0, o.PageVerify);      // None
            Assert.Equal(2, o.RecoveryModel);   // BulkLogged
            Assert.Equal(2, o.UserAccess);      // Restricted
            // Round trip: with each page verify code (01 Checksum, 10 None, 11 TornPage) the word read
            // back gives another database the same options.
            foreach (ulong code in new[] { 0x40000ul, 0x80000ul, 0xC0000ul })
            {
                ins.ChangeDBAttribute(db, (word & ~0xC0000ul) | code, false);
                ulong read = Options(ins, db);
                Assert.Equal(code, read & 0xC0000ul);
                ins.ChangeDBAttribute(copy, read, false);
                Assert.Equal(read, Options(ins, copy));
            }
        }

        [Fact]
        public void SetDBAgainstAttributeInvertsChangeDBAttribute()
        {
            string a = m_si.NewDb("agn"), b = m_si.NewDb("chg");
            var ins = Login();
            ulong word = 0x5ul | 0x200ul | 0x8000ul | 0x100000ul | 0x40000ul | 0x800000ul | 0x2000000ul;
            ins.SetDBAgainstAttribute(a, word);
            ins.ChangeDBAttribute(b, word, false);
            ulong oa = Options(ins, a), ob = Options(ins, b);
            Assert.Equal(word & AgainstBits, ob & AgainstBits);
            Assert.Equal(AgainstBits, (oa ^ ob) & AgainstBits);
            // A zero word changes nothing.
            ins.SetDBAgainstAttribute(b, 0);
            ins.ChangeDBAttribute(b, 0, false);
            Assert.Equal(ob, Options(ins, b));
        }

        [Fact]
        public void ChangeDBAttributeWithNewBroker()
        {
            string db = m_si.NewDb("brk");
            var ins = Login();
            Guid before = m_si.Instance.GetDatabase(db).Options.ServiceBrokerGuid;
            ins.ChangeDBAttribute(db, 0x400ul | 0x40000ul | 0x800000ul | 0x2000000ul, true);
            Assert.NotEqual(before, m_si.Instance.GetDatabase(db).Options.ServiceBrokerGuid);
            Assert.True(m_si.Instance.GetDatabase(db).Options.BrokerEnabled);
        }

        [Fact]
        public void BackupDBCodes()
        {
            string db = m_si.NewDb("bk");
            var ins = Login();
            string plain = Backup(ins, db, false), packed = Backup(ins, db, true);
            DataTable head = m_si.Instance.ReadBackupHeader(plain);
            Assert.Equal(1, head.Rows.Count);
            Assert.Equal(db, head.Rows[0]["DatabaseName"]);
            Assert.Equal(1, Convert.ToInt32(head.Rows[0]["BackupType"]));
            Assert.Equal(0, Convert.ToInt32(head.Rows[0]["Compressed"]));
            // 005 leaves compression to the server's default (off).
            Assert.Equal(By(1, 0), Convert.ToInt32(m_si.Instance.ReadBackupHeader(packed).Rows[0]["Compressed"]));
            // 004 initializes the file at each backup, 005 appends (NOINIT).
            Backup(ins, db, false);
            Assert.Equal(By(1, 2), m_si.Instance.ReadBackupHeader(plain).Rows.Count);
            Assert.Equal(By(2, 1), ins.BackupDB("nosuchdb", plain + "2", false));
            Assert.Equal(1, new CRenvaZaInstance().BackupDB(db, plain, false));
        }

        [Fact]
        public void RestoreDataBaseCodes()
        {
            string db = m_si.NewDb("rs");
            var ins = Login();
            ins.ChangeDBAttribute(db, 0x80ul | 0x40000ul | 0x1800000ul | 0x2000000ul, false);
            ulong saved = Options(ins, db);
            string file = Backup(ins, db, false);
            ins.ChangeDBAttribute(db, 0x1ul | 0x80000ul | 0x800000ul | 0x2000000ul, false);
            Assert.Equal(0, ins.RestoreDataBase(db, file));
            Assert.Equal(saved, Options(ins, db));
            // 005's RestoreDataBase gives 1 for every failure.
            Assert.Equal(By(2, 1), ins.RestoreDataBase("nosuchdb", file));
            Assert.Equal(By(3, 1), ins.RestoreDataBase(db, file + ".missing"));
            Assert.Equal(1, new CRenvaZaInstance().RestoreDataBase(db, file));
        }

        [Fact]
        public void DetachAndAttachDataBase()
        {
            string db = m_si.NewDb("att");
            var ins = Login();
            var d = ins.EnumOneDataBase(db);
            string mdf = d.GetDataFilePath(0, 0, 0), ldf = d.GetLogFilePath(0, 0);
            Assert.Equal(0, ins.DetachDataBase(db));
            Assert.Equal(0, ins.InsHaveDBforName(db));
            Assert.Equal(1, ins.DetachDataBase(db));
            Assert.Equal(1, ins.AddAttachFilePath(mdf, true));
            Assert.Equal(1, ins.AttachDataBase(db));
            Assert.Equal(2, ins.AddAttachFilePath(ldf, false));
            Assert.Equal(0, ins.AttachDataBase(db));
            Assert.Equal(1, ins.InsHaveDBforName(db));
            Assert.Equal(mdf, ins.EnumOneDataBase(db).GetDataFilePath(0, 0, 0));
        }

        [Fact]
        public void ExecSqlScriptCodes()
        {
            string db = m_si.NewDb("sql");
            var ins = Login();
            ins.AddSqlScript("ALTER DATABASE [" + db + "] SET RECOVERY SIMPLE", true);
            Assert.Equal(0, ins.ExecSqlScript(db, false));
            Assert.Equal(3, m_si.Instance.GetDatabase(db).Options.RecoveryModel);   // Simple
            // Every queued line runs.
            ins.AddSqlScript("ALTER DATABASE [" + db + "] SET RECOVERY FULL", true);
            ins.AddSqlScript("ALTER DATABASE [" + db + "] SET READ_ONLY", false);
            Assert.Equal(0, ins.ExecSqlScript(null, true));
            var o = m_si.Instance.GetDatabase(db).Options;
            Assert.Equal(1, o.RecoveryModel);                                       // Full
            Assert.True(o.ReadOnly);
            // A database that does not exist, or a failing statement.
            Assert.Equal(1, ins.ExecSqlScript("nosuchdb", false));
            ins.AddSqlScript("FROBNICATE THE SERVER", true);
            Assert.Equal(1, ins.ExecSqlScript(db, false));
        }

        [Fact]
        public void DeleteDdByOffLineDropsTheDatabase()
        {
            string db = m_si.NewDb("del");
            var ins = Login();
            Assert.Equal(0, ins.DeleteDdByOffLine(db));
            Assert.Equal(0, ins.InsHaveDBforName(db));
            Assert.Equal(1, ins.DeleteDdByOffLine(db));
        }

        [Fact]
        public void KillAllProcessesEndsTheDatabasesSessions()
        {
            string db = m_si.NewDb("kil");
            var other = m_si.Instance.Login("sa", StandIn.Password);
            m_si.Instance.UseDatabase(other, db);
            var ins = Login();
            new CRenvaZaInstance().KillAllProcesses(db);
            Assert.True(m_si.Instance.IsAlive(other));
            ins.KillAllProcesses(db);
            Assert.False(m_si.Instance.IsAlive(other));
            Assert.Equal(1, ins.InsHaveDBforName(db));
        }
    }
}
