using System;
using GalmeTo;
using GalmeTo.Tests;
using SqlServerStandIn;
using SqlServerTds;
using Xunit;

namespace GalmeTo005.Tests
{
    /// <summary>005's own jobs, over the TDS front: a 10.50 instance beside StandIn's 11.0 one.</summary>
    public class GalmeTo005Tests : IClassFixture<StandIn>
    {
        readonly StandIn m_si;
        readonly SqlInstance m_r2;
        /// <summary>
        /// Static, so the listener is built once per process; xUnit makes a new class instance for
        /// each test, and an instance field would start a new listener every time.
        /// </summary>
        static readonly TdsListener s_r2 = new TdsListener(@".\R2");
        /// <summary>
        /// The value Start returns is appended after the host and comma to form the server string
        /// used for logins.
        /// </summary>
        static readonly string s_r2Server = "localhost," + s_r2.Start(0);

        public GalmeTo005Tests(StandIn si)
        {
            m_si = si;
            // Set before Install, so the 10.50 instance is created under the same root that the
            // fixture and the TDS listeners use.
            Environment.SetEnvironmentVariable(SqlStore.RootVariable, si.Root);
            m_r2 = SqlStore.Install("R2", "10.50", "sa", StandIn.Password);
        }

        static CRenvaZaInstance Login(string server)
        {
            var ins = new CRenvaZaInstance();
            Assert.Equal(0, ins.LoginWithDBUser(server, "sa", StandIn.Password));
            return ins;
        }

        [Fact]
        public void IsSqlVerHigher2008R2ByProductVersion()
        {
            Assert.True(Login(StandIn.Server).IsSqlVerHigher2008R2());     // 11.0.7001.0
            Assert.False(Login(s_r2Server).IsSqlVerHigher2008R2());        // 10.50.6000.34
        }

        [Fact]
        public void EnumOneDataBasePrivateReadsCatalogAndFiles()
        {
            string db = m_si.NewDb("prv");
            // Gives the database a FILESTREAM directory name, which the catalog read below must
            // report back unchanged.
            m_si.Instance.SetFilestream(db, "fs_" + db, 2);
            var ins = Login(StandIn.Server);
            // Read under a locale whose decimal separator is a comma.
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            CEuDatabase d;
            // The finally block restores the caller's culture even if the read throws, so later
            // tests do not inherit the comma separator.
            try { d = ins.EnumOneDataBase_private(db); }
            finally { System.Globalization.CultureInfo.CurrentCulture = culture; }
            Assert.Equal(db, d.m_strDbName);
            Assert.False(d.m_IsSystemObject);
            Assert.Equal("fs_" + db, d.ms_strFilestreamDirectoryName);
            Assert.Equal(3, d.m_i32FsNonTransAccess);   // sys.database_filestream_options: 3 = FULL
            Assert.Equal(db + "_log", d.m_LogFiles[0].m_FileLogicName);
            Assert.Equal(1024, d.m_LogFiles[0].m_dwFileSize);
            Assert.Equal(db, d.m_FileGroups[0].m_Files[0].m_FileLogicName);
            Assert.Equal(3.0, d.m_dwDBSize);            // sp_spaceused: 2 MB data + 1 MB log
            Assert.Equal(2, d.m_DBOptions.m_PageVerify);
            // A separate login reads the system database and must flag it as a system object.
            Assert.True(Login(StandIn.Server).EnumOneDataBase_private("master").m_IsSystemObject);
            // An unknown database name gives null rather than an exception.
            Assert.Null(ins.EnumOneDataBase_private("nosuchdb"));

            // Before 11.0 the FILESTREAM options are not asked for.
            var r2 = Login(s_r2Server);
            // Creates the same database name directly in the 10.50 store, so the read below finds
            // it.
            var s = m_r2.Login("sa", StandIn.Password);
            m_r2.CreateDatabase(s, db);
            m_r2.Logout(s);
            // Empty, not null, when the options are not read.
            Assert.Equal("", r2.EnumOneDataBase_private(db).ms_strFilestreamDirectoryName);
        }
    }
}
