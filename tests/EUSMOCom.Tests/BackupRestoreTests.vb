''' <summary>
''' These tests check backup, backup-file header reading and restore against each plug-in, as every
''' theory runs once with "2005" and once with "2008". Each test connects through Connect and gives
''' its database a name ending in the version, so the two runs never share one. NewFile gives each
''' test fresh backup paths under the fixture root. Event handlers feed lists whose counts, order
''' and last values are asserted. Database state is read through Names, where "x.Normal" or
''' "x.Restoring" shows the state. Where the wrapper exposes nothing, the tests call the plug-in
''' objects from getBackup, getRestore and Plugin directly. Differences between the two plug-ins are
''' asserted by branching on the version.
''' </summary>
Public Class BackupRestoreTests
    Inherits StandInTests

    Public Sub New(fixture As StandInFixture)
        MyBase.New(fixture)
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub BacksUpDatabaseAndLogWithEvents(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim name As String = "bk" & version
        server.CreateDataBase(name)
        Dim bk As New SMOBackup()
        ' Every event is recorded in the order it arrives, so later asserts can check how many
        ' fired, their order and the final value.
        Dim percents As New List(Of Integer), infos As New List(Of String), completes As New List(Of String)
        AddHandler bk.OnBackupPercentComplete, Sub(p) percents.Add(p)
        AddHandler bk.OnBackupInformation, Sub(m) infos.Add(m)
        AddHandler bk.OnBackupComplete, Sub(m) completes.Add(m)
        bk.DataBaseName = name
        bk.IsFullBackup = True
        bk.IsCompression = True
        Dim file As String = NewFile(name)
        ' The backup is made with LogRecover. The next check reads the recovery model through a
        ' fresh connection, which shows the choice was stored on the server and not only in this
        ' object.
        Assert.True(bk.BackupDataBase(server, file, RecoverMode.LogRecover))
        ' The recovery model chosen for the backup is saved on the server.
        Assert.Equal(RecoverMode.LogRecover, Connect(version).GetDataBase(name).RecoverMode)
        Assert.Equal(100, percents.Last())
        ' Comparing the list with its sorted copy proves the percentages never go down: 10, 50,
        ' 100 passes, while 50, 10, 100 fails.
        Assert.Equal(percents.OrderBy(Function(p) p), percents)
        Assert.NotEmpty(infos)
        Assert.Single(completes)
        ' The log backup runs on the same object with the same handlers, so its own complete event
        ' raises the count from 1 to 2.
        Assert.True(bk.BackupDataLog(server, NewFile(name), RecoverMode.FullRecover))
        Assert.Equal(2, completes.Count)
        ' SMO 2008 honours compression; SMO 2005 has none.
        Dim rows As DataTable = SMOApplication.getRestore().GetBackFileHead(Plugin(version), file)
        ' Only the first header row is checked. The 2008 plug-in reports Compressed as 1 because
        ' IsCompression was set, and the 2005 plug-in reports 0.
        Assert.Equal(If(version = "2008", 1, 0), Convert.ToInt32(rows.Rows(0)("Compressed")))
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub ReadBackFileHeadGivesOneItemPerSet(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim name As String = "head" & version
        server.CreateDataBase(name)
        Dim file As String = NewFile(name)
        ' Starting the window one second early gives a margin, so a start time stored at a coarser
        ' precision still falls inside the range.
        Dim before As Date = Date.Now.AddSeconds(-1)
        Backup(server, name, file, True)
        Backup(server, name, file, False)
        Dim sets As SMOBackupFileHeadItemCollection = New SMOBackupFileHead().ReadBackFileHead(server, file)
        ' SMO 2005 appends to the file; SMO 2008 sets Initialize, so the second set overwrites the first.
        Dim expected As String() = If(version = "2005", {"tb full backup", "tb different backup"}, {"tb different backup"})
        ' The set count is 2 for 2005, where both sets are kept, and 1 for 2008, where only the
        ' differential set is left.
        Assert.Equal(expected.Length, sets.GetCount())
        For i As Integer = 0 To sets.GetCount() - 1
            Dim item As SMOBackupFileHeadItem = sets.Item(i)
            Assert.Equal(expected(i), item.BackupName)
            ' Positions start at 1, so item 0 has Position 1.
            Assert.Equal(i + 1, item.Position)
            Assert.Equal(name, item.DatabaseName)
            ' ServerName is host and instance together, for example HOST\SQL2005, compared without
            ' regard to case.
            Assert.Equal(Environment.MachineName & "\SQL" & version, item.ServerName, ignoreCase:=True)
            Assert.Equal(Environment.MachineName, item.MachineName, ignoreCase:=True)
            ' The range also proves that each set's finish date is not earlier than its start
            ' date.
            Assert.InRange(item.BackupStartDate, before, item.BackupFinishDate)
        Next
        ' An index equal to the count gives Nothing rather than an exception.
        Assert.Null(sets.Item(sets.GetCount()))

        ' In append mode both plug-ins keep every log backup.
        Dim logs As String = NewFile(name)
        Dim bk As New SMOBackup()
        bk.DataBaseName = name
        ' IsAppendMode makes the second log backup add a set instead of replacing the file. That
        ' is why both plug-ins report 2 sets here, unlike the 2008 full and differential case
        ' above.
        bk.IsAppendMode = True
        Assert.True(bk.BackupDataLog(server, logs, RecoverMode.FullRecover))
        Assert.True(bk.BackupDataLog(server, logs, RecoverMode.FullRecover))
        Assert.Equal(2, New SMOBackupFileHead().ReadBackFileHead(server, logs).GetCount())
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub OnePluginObjectServesOneFileEachCall(version As String)
        Dim files As String() = {NewFile("one" & version), NewFile("two" & version)}
        ' The same plug-in backup and restore objects serve both files. Each file then holding
        ' exactly one row, named after its own database, shows that every call wrote only the file
        ' passed to it.
        Dim bk As EUSMOInterface.IEUSMOBackup = SMOApplication.getBackup()
        Dim rs As EUSMOInterface.IEUSMORestroe = SMOApplication.getRestore()
        For i As Integer = 0 To 1
            Connect(version).CreateDataBase("file" & i & version)
            bk.DataBaseName = "file" & i & version
            bk.IsFullBackup = True
            ' Plugin gives a plug-in instance already logged in as sa, which the raw interface
            ' requires in place of SMOInstance.
            bk.BackupDataBase(Plugin(version), files(i), EUSMOInterface.RecoverMode.FullRecover)
        Next
        For i As Integer = 0 To 1
            Dim rows As DataTable = rs.GetBackFileHead(Plugin(version), files(i))
            Assert.Equal(1, rows.Rows.Count)
            Assert.Equal("file" & i & version, rows.Rows(0)("DatabaseName"))
        Next
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub RestoresInPlaceAndRelocatedWithEvents(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim name As String = "rs" & version
        server.CreateDataBase(name)
        Dim file As String = NewFile(name)
        Backup(server, name, file, True)

        Dim rs As New SMORestore()
        Dim percents As New List(Of Integer), infos As New List(Of String), completes As New List(Of String)
        AddHandler rs.OnRestorePercentComplete, Sub(p) percents.Add(p)
        AddHandler rs.OnRestoreInformation, Sub(m) infos.Add(m)
        AddHandler rs.OnRestoreComplete, Sub(m) completes.Add(m)
        rs.DataBaseName = name
        ' No set number is given, so the file's only set is restored in place over the database of
        ' the same name.
        Assert.True(rs.Restore(server, file))
        Assert.Contains(name & ".Normal", Names(server))
        Assert.Equal(100, percents.Last())
        Assert.NotEmpty(infos)
        Assert.Single(completes)

        ' Relocated into a folder under a new name, which RestoreForce creates first.
        Dim folder As String = Path.Combine(Fixture.Root, "moved" & version)
        Directory.CreateDirectory(folder)
        ' The same SMORestore is reused under a new name. Its handlers stay attached, so the
        ' complete count reaches 2 after this restore.
        rs.DataBaseName = name & "copy"
        Assert.True(rs.RestoreForce(server, file, folder))
        Assert.Contains(name & "copy.Normal", Names(server))
        ' SMO 2005 keeps the backup's file names; SMO 2008 names them after the database.
        Dim expected As String() = If(version = "2005", {name & ".mdf", name & "_log.ldf"}, {name & "copy0.mdf", name & "copy1.ldf"})
        ' The names are sorted so the check does not depend on the order GetFiles returns them.
        ' For 2008 they are built from the new name, for example rs2008copy0.mdf.
        Assert.Equal(expected, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(2, completes.Count)
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub RestoreForceRelocatesTheChosenSet(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim file As String = NewFile("sets" & version)
        ' Both databases are appended to one file, so set 1 holds "first" and set 2 holds
        ' "second".
        For Each name As String In {"first" & version, "second" & version}
            server.CreateDataBase(name)
            Dim bk As EUSMOInterface.IEUSMOBackup = SMOApplication.getBackup()
            bk.DataBaseName = name
            bk.IsFullBackup = True
            bk.IsAppendMode = True
            bk.BackupDataBase(Plugin(version), file, EUSMOInterface.RecoverMode.FullRecover)
        Next
        Dim folder As String = Path.Combine(Fixture.Root, "set2-" & version)
        Directory.CreateDirectory(folder)
        Dim rs As New SMORestore()
        rs.DataBaseName = "second" & version & "copy"
        ' The fourth argument chooses set 2, the backup of the "second" database, restored under a
        ' new name into the folder.
        Assert.True(rs.RestoreForce(server, file, folder, 2))
        Assert.Contains("second" & version & "copy.Normal", Names(server))
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub RestoreForceDropsOnlyTheDatabaseItCreated(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim rs As New SMORestore()
        rs.DataBaseName = "forced" & version
        ' NewFile only builds a path and creates nothing, so every restore from this file fails
        ' when it opens the device.
        Dim missing As String = NewFile("missing")
        ' In place, a new database's restore error reaches the caller.
        Assert.StartsWith("Cannot open backup device", Assert.ThrowsAny(Of Exception)(Function() rs.Restore(server, missing)).Message)
        Assert.ThrowsAny(Of Exception)(Function() rs.RestoreForce(server, missing, Fixture.Root))
        ' Matching on the name followed by "." covers every state suffix. This proves no database
        ' of that name is left after the failed RestoreForce.
        Assert.DoesNotContain(Names(server), Function(n) n.StartsWith("forced" & version & "."))
        ' An existing database is kept.
        server.CreateDataBase("kept" & version)
        rs.DataBaseName = "kept" & version
        ' This time the target database already exists, and it must still be Normal after the
        ' failure.
        Assert.ThrowsAny(Of Exception)(Function() rs.RestoreForce(server, missing, Fixture.Root))
        Assert.Contains("kept" & version & ".Normal", Names(server))
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub RestoresFullDifferentialAndLogAsChain(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim name As String = "chain" & version
        server.CreateDataBase(name)
        ' Each kind of backup gets its own file, so each restore step reads exactly one set.
        Dim full As String = NewFile("full"), diff As String = NewFile("diff"), log As String = NewFile("log")
        Backup(server, name, full, True)
        Backup(server, name, diff, False)
        Dim bk As New SMOBackup()
        bk.DataBaseName = name
        Assert.True(bk.BackupDataLog(server, log, RecoverMode.FullRecover))

        Dim rs As New SMORestore()
        rs.DataBaseName = name
        ' With Replace False, the full and differential restores each leave the database
        ' Restoring, which lets the next backup in the chain be applied.
        rs.Replace = False
        Assert.True(rs.Restore(server, full))
        Assert.Contains(name & ".Restoring", Names(server))
        Assert.True(rs.Restore(server, diff))
        Assert.Contains(name & ".Restoring", Names(server))
        ' Only the last step changes IsActionDB and Replace. After the log restore, the database
        ' must be back to Normal.
        rs.IsActionDB = False
        rs.Replace = True
        Assert.True(rs.Restore(server, log))
        Assert.Contains(name & ".Normal", Names(server))
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub AbortStopsRunningBackupAndRestore(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim name As String = "abort" & version
        server.CreateDataBase(name)
        Dim file As String = NewFile(name)
        ' A full backup is made first, so the restore half of the test has a set to read.
        Backup(server, name, file, True)

        Dim bk As New SMOBackup()
        bk.DataBaseName = name
        bk.IsFullBackup = True
        ' The event is set by the first percent callback, so Abort is called while the operation
        ' is running. The ten-second Wait fails the test instead of letting it hang.
        Dim started As New Threading.ManualResetEventSlim()
        AddHandler bk.OnBackupPercentComplete, Sub(p) started.Set()
        Dim running As Task = Task.Run(Sub() bk.BackupDataBase(server, file, RecoverMode.FullRecover))
        Assert.True(started.Wait(10000))
        bk.Abort()
        ' The aborted operation's exception comes out of the task through Wait.
        Assert.ThrowsAny(Of Exception)(Sub() running.Wait())
        ' The file count is checked only for 2005, which appends, because there the earlier set
        ' must survive the aborted one.
        If version = "2005" Then
            ' Appended to the file, the aborted backup leaves only the earlier set there.
            Assert.Equal(1, New SMOBackupFileHead().ReadBackFileHead(server, file).GetCount())
        End If

        Dim rs As New SMORestore()
        rs.DataBaseName = name
        ' The same event is reset and reused to catch the restore's first progress callback.
        started.Reset()
        AddHandler rs.OnRestorePercentComplete, Sub(p) started.Set()
        running = Task.Run(Sub() rs.Restore(server, file))
        Assert.True(started.Wait(10000))
        rs.Abort()
        Assert.ThrowsAny(Of Exception)(Sub() running.Wait())
    End Sub
End Class
