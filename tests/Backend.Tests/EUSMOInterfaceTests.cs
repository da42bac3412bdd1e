/*
 * Checks that CDBFileName's Path setter splits a path into file name, extension and base name, and
 * that CEULogFile.OutPutDebug appends each message as a line to SQLBk.Log in the current
 * directory.
 */
using System;
using System.IO;
using EUSMOInterface;
using Xunit;

namespace Backend.Tests
{
    public class EUSMOInterfaceTests
    {
        [Fact]
        public void PathSplitsIntoFileExtensionAndPreName()
        {
            CDBFileName name = new CDBFileName();
            name.Path = @"C:\Data\sales.mdf";
            Assert.Equal("sales.mdf", name.FileName);
            Assert.Equal("mdf", name.ExtName);
            Assert.Equal("sales", name.PreName);
        }

        [Fact]
        public void DotInFolderNameStaysOutOfFileName()
        {
            CDBFileName name = new CDBFileName();
            // The dot in the folder "SQL.1" checks that the extension is taken after the last path
            // separator, not at the first dot in the path.
            name.Path = @"C:\SQL.1\Data\sales_log.ldf";
            Assert.Equal("sales_log.ldf", name.FileName);
            Assert.Equal("ldf", name.ExtName);
            Assert.Equal("sales_log", name.PreName);
        }

        [Fact]
        public void OutPutDebugAppendsToSQLBkLogInCurrentDirectory()
        {
            // The working directory is process-wide, so it is restored in finally; a fresh temp
            // folder keeps lines from other runs out of the log that is read back.
            string saved = Environment.CurrentDirectory;
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                Environment.CurrentDirectory = dir;
                CEULogFile.OutPutDebug("first line");
                CEULogFile.OutPutDebug("second line");
                Assert.Equal(new[] { "first line", "second line" },
                    File.ReadAllLines(Path.Combine(dir, "SQLBk.Log")));
            }
            finally
            {
                Environment.CurrentDirectory = saved;
                Directory.Delete(dir, true);
            }
        }
    }
}
