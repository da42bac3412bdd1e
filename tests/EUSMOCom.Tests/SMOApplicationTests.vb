Public Class SMOApplicationTests
    <Fact>
    Public Sub InitApplicationFailsWithoutSqlServerRegistryKey()
        Dim app As New SMOApplication()
        Assert.False(app.InitApplication(AppDomain.CurrentDomain.BaseDirectory))
    End Sub
End Class
