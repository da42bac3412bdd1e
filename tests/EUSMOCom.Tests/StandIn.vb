''' <summary>
''' Two stand-in SQL Server instances in a temp SQLSERVER_STANDIN_ROOT (SQL2005 at 9.0, SQL2008 at
''' 10.0, each with the SQL login sa and the current user as a Windows login) and a registry of
''' their own. SMOApplication's plug-in is Shared, so every test runs in this one collection.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public Const Password As String = "Sa-Pass1"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "eusmocom-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly oldDirectory As String = Environment.CurrentDirectory

    Public Sub New()
        Directory.CreateDirectory(Root)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"))
        Environment.SetEnvironmentVariable("SQLSERVER_STANDIN_ROOT", Root)
        ' CEULogFile writes SQLBk.Log into the current directory.
        Environment.CurrentDirectory = Root
        SqlServerStandIn.SqlStore.Install("SQL2005", "9.0", "sa", Password)
        SqlServerStandIn.SqlStore.Install("SQL2008", "10.0", "sa", Password)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = oldDirectory
        Directory.Delete(Root, True)
    End Sub
End Class

<CollectionDefinition("SQL Server stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class

<Collection("SQL Server stand-in")>
Public MustInherit Class StandInTests
    Protected ReadOnly Fixture As StandInFixture
    Protected Shared ReadOnly PluginFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)

    Protected Sub New(fixture As StandInFixture)
        Me.Fixture = fixture
    End Sub

    ''' <summary>Loads the plug-in of the version ("2005" or "2008") and logs in as sa to its instance.</summary>
    Protected Function Connect(version As String) As SMOInstance
        Dim app As New SMOApplication()
        Assert.True(If(version = "2005", app.InitApplication2005(PluginFolder), app.InitApplication2008(PluginFolder)))
        Dim server As New SMOInstance()
        server.Name = ".\SQL" & version
        Assert.True(server.Login("sa", StandInFixture.Password, False))
        Return server
    End Function

    Protected Shared Function Names(server As SMOInstance) As List(Of String)
        Dim dbs As SMODataBaseCollection = server.EnumDBNames()
        Dim list As New List(Of String)
        For i As Integer = 0 To dbs.GetCount() - 1
            list.Add(dbs.Item(i).Name)
        Next
        Return list
    End Function

    ''' <summary>A plug-in instance of its own, logged in as sa (for what EUSMOCom does not expose).</summary>
    Protected Shared Function Plugin(version As String) As EUSMOInterface.IEUSMOInstance
        Dim server As EUSMOInterface.IEUSMOInstance = SMOApplication.getInstance()
        server.LoginWithDBUser(".\SQL" & version, "sa", StandInFixture.Password)
        Return server
    End Function

    ''' <summary>The database's files as the plug-in reports them.</summary>
    Protected Shared Function FilesOf(version As String, database As String) As SMOStringCollection
        Dim files As New SMOStringCollection()
        For Each f As String In Plugin(version).getDataBase(database).getDBFiles()
            files.Add(f)
        Next
        Return files
    End Function

    Protected Function NewFile(name As String) As String
        Return Path.Combine(Fixture.Root, name & "-" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".bak")
    End Function

    Protected Shared Sub Backup(server As SMOInstance, database As String, file As String, full As Boolean)
        Dim bk As New SMOBackup()
        bk.DataBaseName = database
        bk.IsFullBackup = full
        Assert.True(bk.BackupDataBase(server, file, RecoverMode.FullRecover))
    End Sub
End Class
