Imports Xunit

''' <summary>
''' Writes an old-style WRDB.ini into a fresh workspace, runs UpgradeWRDB5_6, and checks that
''' application keys and project sections carry over and that no further upgrade is then reported.
''' </summary>
Public Class UpgradeTests
    <Fact>
    Public Sub UpgradeImportsApplicationKeysAndProjects()
        Dim dir As String = NewWorkspace()
        clsApplicationSettings.UserName = "ann"
        IO.File.WriteAllLines(IO.Path.Combine(dir, "WRDB.ini"), {
            "[Application]", "AppExpertMode = True", "AppGridFontName = Courier", "AppSQLServerURL = http://reports",
            "[Lake]", "Description = Lake study", "DatabaseType = SQLServer", "DataSource = " & IO.Path.Combine(dir, "lake.sqlite"),
            "TitleBarText = Lake title", "IsReadOnly = False", "QueryOption = 2",
            "[Lost]", "Description = Lost study", "DatabaseType = SQLServer", "DataSource = " & IO.Path.Combine(dir, "gone", "lost.sqlite"),
            "[Odd]", "DatabaseType = NoSuchType",
            "[ExternalConnections]", "Lab = SQLServer"})
        ' The test expects an upgrade to be reported as needed while WRDB.ini is present.
        Assert.True(clsConnections.IsUpgradeNeeded)
        clsConnections.UpgradeWRDB5_6()

        Assert.Equal("True", clsApplicationSettings.GetKey(enumKey.ExpertMode, ""))
        Assert.Equal("Courier", clsApplicationSettings.GetKey(enumKey.GridFontName, ""))
        ' Only Lake and Lost are expected, in file order: Lost is kept even though its folder does
        ' not exist, while Odd and ExternalConnections are not listed.
        Assert.Equal({"Lake", "Lost"}, clsConnections.GetProjectList.Keys.ToArray)

        Dim prj As New clsProject With {.Name = "Lake"}
        clsConnections.GetProjectInfo(prj)
        Dim settings As New clsProjectSettings(prj)
        settings.GetProjectInfo()
        Assert.Equal("Lake title", prj.TitlebarText)
        ' The old QueryOption = 2 is expected to read back as View.
        Assert.Equal(clsProject.enumQueryOption.View, prj.QueryOption)
        ' The application section's SQLServerURL is expected to be readable through the project's
        ' settings.
        Assert.Equal("http://reports", settings.GetKey(enumKey.SQL_ServerURL, ""))
        Assert.False(clsConnections.IsUpgradeNeeded)
    End Sub
End Class
