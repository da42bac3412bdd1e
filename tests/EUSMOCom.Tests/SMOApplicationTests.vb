''' <summary>
''' These tests check how SMOApplication loads a version plug-in, either explicitly through
''' InitApplication2005 or InitApplication2008, or through InitApplication, which picks by the
''' registry keys 90 and 100. Which plug-in is loaded is told from the assembly name of the objects
''' returned by getRestore or getBackup. The registry test deletes both keys and recreates them in
''' Finally, so later tests in the shared collection still see both versions installed.
''' </summary>
Public Class SMOApplicationTests
    Inherits StandInTests

    Public Sub New(fixture As StandInFixture)
        MyBase.New(fixture)
    End Sub

    <Theory>
    <InlineData("2005")>
    <InlineData("2008")>
    Public Sub LoadsPluginAndListsLocalInstances(version As String)
        Dim app As New SMOApplication()
        ' Pointed at the fixture root instead of the plug-in folder, the load returns False before
        ' the real load is tried.
        Assert.False(app.InitApplication2005(Fixture.Root))
        Assert.True(If(version = "2005", app.InitApplication2005(PluginFolder), app.InitApplication2008(PluginFolder)))
        Assert.Equal("SMO" & version, SMOApplication.getRestore().GetType().Assembly.GetName().Name)
        ' The asserted list comes from the second call. Because it must hold exactly two entries,
        ' a repeated call may not list any instance twice.
        app.EnumInstances()
        Dim instances As SMOStringCollection = app.EnumInstances()
        Dim found As New List(Of String)
        For i As Integer = 0 To instances.GetCount() - 1
            found.Add(instances.Item(i).ToUpperInvariant())
        Next
        Dim host As String = Environment.MachineName.ToUpperInvariant()
        ' Both local instances are listed whichever plug-in is loaded. They are compared in upper
        ' case and sorted.
        Assert.Equal({host & "\SQL2005", host & "\SQL2008"}, found.OrderBy(Function(s) s))
        app.ClearMemory()
    End Sub

    <Fact>
    Public Sub InitApplicationPicksPluginByRegistryKey()
        Dim app As New SMOApplication()
        Dim key As String = "SOFTWARE\Microsoft\Microsoft SQL Server\"
        ' Passing False means deleting a missing key does not throw.
        Registry.LocalMachine.DeleteSubKeyTree(key & "90", False)
        Registry.LocalMachine.DeleteSubKeyTree(key & "100", False)
        Try
            Assert.False(app.InitApplication(PluginFolder))
            Registry.LocalMachine.CreateSubKey(key & "90").Close()
            Assert.True(app.InitApplication(PluginFolder))
            Assert.Equal("SMO2005", SMOApplication.getBackup().GetType().Assembly.GetName().Name)
            ' With both versions installed the 2008 plug-in wins.
            Registry.LocalMachine.CreateSubKey(key & "100").Close()
            Assert.True(app.InitApplication(PluginFolder))
            Assert.Equal("SMO2008", SMOApplication.getBackup().GetType().Assembly.GetName().Name)
        Finally
            ' CreateSubKey opens a key that already exists, so both keys are present afterwards
            ' whatever the test reached.
            Registry.LocalMachine.CreateSubKey(key & "90").Close()
            Registry.LocalMachine.CreateSubKey(key & "100").Close()
        End Try
    End Sub
End Class
