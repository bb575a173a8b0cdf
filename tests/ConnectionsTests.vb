Imports WRDB.DBProviders
Imports Xunit

Public Class ConnectionsTests
    <Fact>
    Public Sub ProjectListRoundTrip()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "wrdbtest")
        IO.Directory.CreateDirectory(dir)
        clsApplicationSettings.SetTempAppDataPath(dir)
        clsConnections.ResetConnectionFile()
        Dim prj As New clsProject With {.Name = "Lake", .Description = "Lake study",
            .DB = clsDB.GetDataProvider(clsDB.enumDBType.SQLServer, IO.Path.Combine(dir, "lake.sqlite"), "", "sa", "pw", 30)}
        clsConnections.SetProjectInfo(prj)
        Assert.True(clsConnections.GetProjectList.ContainsKey("Lake"))
        Dim back As New clsProject With {.Name = "Lake"}
        clsConnections.GetProjectInfo(back)
        Assert.Equal("pw", back.DB.Password)
    End Sub
End Class
