Public Class SMOInstanceTests
    Inherits StandInTests

    Public Sub New(fixture As StandInFixture)
        MyBase.New(fixture)
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub LogsInWithSqlAndWindowsUser(version As String)
        Assert.Contains("master.Normal", Names(Connect(version)))
        Dim windows As New SMOInstance()
        windows.Name = ".\SQL" & version
        Assert.True(windows.Login("", "", True))
        Assert.Contains("msdb.Normal", Names(windows))
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub LoginRefusedWithWrongPassword(version As String)
        Connect(version)
        Dim server As New SMOInstance()
        server.Name = ".\SQL" & version
        If version = "2008" Then
            Assert.False(server.Login("sa", "wrong", False))
        Else
            ' The 2005 plug-in does not connect at login; the refusal shows on first use.
            Assert.True(server.Login("sa", "wrong", False))
            Assert.ThrowsAny(Of Exception)(Sub() server.EnumDBNames())
        End If
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub CreatesOpensAttachesDetachesAndKills(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim name As String = "inst" & version
        Assert.True(server.CreateDataBase(name))
        Assert.False(server.CreateDataBase(name))
        Assert.Contains(name & ".Normal", Names(server))

        Dim db As SMODataBase = server.GetDataBase(name)
        db.RecoverMode = RecoverMode.Simple
        Assert.Equal(RecoverMode.Simple, db.RecoverMode)
        Assert.Equal(RecoverMode.Simple, Connect(version).GetDataBase(name).RecoverMode)
        db.RecoverMode = RecoverMode.FullRecover
        Assert.Equal(RecoverMode.FullRecover, db.RecoverMode)
        Assert.ThrowsAny(Of Exception)(Function() server.GetDataBase("missing" & version))

        ' Attaching the database's own files under its name detaches it and attaches them again.
        Dim files As SMOStringCollection = FilesOf(version, name)
        For Each opt As AttachDBOptions In [Enum].GetValues(GetType(AttachDBOptions))
            Assert.True(server.AttachDatabase(name, files, opt))
            Assert.Contains(name & ".Normal", Names(server))
        Next
        ' Another client working in the database loses its session.
        Dim other As SqlServerStandIn.SqlInstance = SqlServerStandIn.SqlStore.OpenInstance(".\SQL" & version)
        Dim session As SqlServerStandIn.SqlSession = other.Login("sa", StandInFixture.Password)
        other.UseDatabase(session, name)
        Assert.True(server.KillProcess(name))
        Assert.False(other.IsAlive(session))

        Assert.True(server.DetachDatabase(name, True))
        Assert.DoesNotContain(name & ".Normal", Names(server))
        Assert.Equal("Server is nothing", Assert.ThrowsAny(Of Exception)(Function() New SMOInstance().DetachDatabase(name, True)).Message)
        ' The 2008 plug-in deletes the detached files; 2005 keeps them, so they attach under a new name.
        Assert.Equal(version = "2005", File.Exists(files.Item(0)))
        If version = "2005" Then
            Assert.True(server.AttachDatabase(name & "b", files, AttachDBOptions.None))
            Assert.Contains(name & "b.Normal", Names(server))
        End If
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub AttachFallsBackThroughCompatibilityLevelsAndCleansUp(version As String)
        Dim server As SMOInstance = Connect(version)
        Dim source As String = "fbsrc" & version
        Assert.True(server.CreateDataBase(source))
        ' The files are in use by the source, so every compatibility level fails; each try drops
        ' the placeholder it created.
        Assert.False(server.AttachDatabase("fb" & version, FilesOf(version, source), AttachDBOptions.None))
        Assert.DoesNotContain(Names(server), Function(n) n.StartsWith("fb" & version & "."))
        Assert.Empty(Directory.GetFiles(Fixture.Root, "fb" & version & "*", SearchOption.AllDirectories))
        Assert.Contains(source & ".Normal", Names(server))
        ' A database already under the name is attached again from its own files.
        Assert.True(server.CreateDataBase("fbkept" & version))
        Assert.False(server.AttachDatabase("fbkept" & version, FilesOf(version, source), AttachDBOptions.None))
        Assert.Contains("fbkept" & version & ".Normal", Names(server))
    End Sub
End Class
