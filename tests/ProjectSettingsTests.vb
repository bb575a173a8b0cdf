Imports WRDB.DBProviders
Imports Xunit

Public Class ProjectSettingsTests
    ''' <summary>
    ''' Loads as a new session would: the connection file first, because that sets the DB the
    ''' settings are then read from.
    ''' </summary>
    Private Shared Function Reload(Name As String) As clsProject
        Dim prj As New clsProject With {.Name = Name}
        clsConnections.GetProjectInfo(prj)
        Dim settings As New clsProjectSettings(prj)
        settings.GetProjectInfo()
        Return prj
    End Function

    <Fact>
    Public Sub SettingsAreSavedInAndLoadedFromTheProjectDatabase()
        Dim dir As String = NewWorkspace()
        Dim prj As clsProject = NewProject(dir, "Lake")
        Dim working As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "WRDB")
        With prj
            ' The apostrophe checks that text with quotes survives the trip through the Settings
            ' table.
            .TitlebarText = "Lake's data"
            .WorkingDir = working
            .MasterTableName = "Master"
            .QueryOption = clsProject.enumQueryOption.Table
            .IsReadOnly = True
            .GisNumPoints = 7
            .ReportHeading1 = "Heading"
            .CriteriaRegGroup = "GA"
        End With
        Dim settings As New clsProjectSettings(prj)
        settings.SetProjectInfo()
        ' The stored working folder begins with the token %MyDocuments% (13 characters) instead of
        ' the literal path, and the path is expanded again on load.
        Assert.Equal("%MyDocuments%", prj.DB.ExecuteScalar("SELECT Setting FROM Settings WHERE KeyName='Path_Working'").ToString.Substring(0, 13))

        Dim back As clsProject = Reload("Lake")
        Assert.Equal("Lake's data", back.TitlebarText)
        Assert.Equal(working, back.WorkingDir)
        Assert.Equal("Master", back.MasterTableName)
        Assert.Equal(clsProject.enumQueryOption.Table, back.QueryOption)
        Assert.True(back.IsReadOnly)
        Assert.Equal(7, back.GisNumPoints)
        Assert.Equal("Heading", back.ReportHeading1)
        Assert.Equal("GA", back.CriteriaRegGroup)
        ' GetKey on a new settings object reads the saved row directly, without GetProjectInfo.
        Assert.Equal("Lake's data", New clsProjectSettings(back).GetKey(enumKey.TitleBarText, ""))

        ' A SQL Server project whose working folder holds its data source keeps its reports there.
        Dim pond As clsProject = NewProject(dir, "Pond")
        pond.WorkingDir = dir
        ' The pond project's data source lies in dir, which is also its working folder, so the
        ' test expects RptDir to come back as dir.
        Call New clsProjectSettings(pond).SetProjectInfo()
        Assert.Equal(dir, Reload("Pond").RptDir)
    End Sub

    <Fact>
    Public Sub FailedSaveIsReported()
        Dim dir As String = NewWorkspace()
        Dim prj As clsProject = NewProject(dir, "Lake")
        Dim settings As New clsProjectSettings(prj)
        settings.SetProjectInfo()
        ' Once the table is gone, a later Save is expected to surface the database error as
        ' DbSqlException rather than fail without a sign.
        prj.DB.ExecuteNonQuery(Nothing, "DROP TABLE Settings")
        Assert.Throws(Of DbSqlException)(Sub() settings.Save())
    End Sub

    <Fact>
    Public Sub SettingsTableWithoutTheExpectedColumnsIsRebuilt()
        Dim dir As String = NewWorkspace()
        Dim prj As clsProject = NewProject(dir, "Lake")
        ' A Settings table without the expected columns is expected to be replaced on save;
        ' KEYNAME is upper case because GetColumnList returns upper-case names.
        prj.DB.ExecuteNonQuery(Nothing, "CREATE TABLE Settings (Foo TEXT)")
        prj.TitlebarText = "Rebuilt"
        Dim settings As New clsProjectSettings(prj)
        settings.SetProjectInfo()
        Assert.Contains("KEYNAME", prj.DB.GetColumnList("Settings"))
        Assert.Equal("Rebuilt", Reload("Lake").TitlebarText)
    End Sub

    <Fact>
    Public Sub SettingsViewIsReadButNotWritten()
        Dim dir As String = NewWorkspace()
        Dim prj As clsProject = NewProject(dir, "Lake")
        ' When Settings is a view, its rows are read but SetProjectInfo neither writes to it nor
        ' replaces it with a table.
        prj.DB.ExecuteNonQuery(Nothing, "CREATE VIEW Settings AS SELECT 'Project' AS SectionName, 'TitleBarText' AS KeyName, 'From view' AS Setting")
        prj.TitlebarText = "Changed"
        Dim settings As New clsProjectSettings(prj)
        settings.SetProjectInfo()
        Assert.Equal("From view", Reload("Lake").TitlebarText)
        Assert.False(prj.DB.TableExists("Settings"))

        ' A view that cannot be read leaves the settings empty.
        Dim pond As clsProject = NewProject(dir, "Pond")
        ' A view without the expected columns gives the default instead of an error.
        pond.DB.ExecuteNonQuery(Nothing, "CREATE VIEW Settings AS SELECT 1 AS Other")
        Assert.Equal("none", New clsProjectSettings(pond).GetKey(enumKey.TitleBarText, "none"))
    End Sub

    <Fact>
    Public Sub UnlistedOrUnreachableProjectStartsEmpty()
        Dim dir As String = NewWorkspace()
        Dim prj As clsProject = NewProject(dir, "Lake")
        prj.TitlebarText = "Saved"
        Dim settings As New clsProjectSettings(prj)
        settings.SetProjectInfo()
        ' Once the project is removed from the connection file, a new settings object finds
        ' nothing, although the database still holds the row.
        clsConnections.DeleteProject("Lake")
        Assert.Equal("none", New clsProjectSettings(prj).GetKey(enumKey.TitleBarText, "none"))

        Dim lost As clsProject = NewProject(dir, "Lost")
        ' The data source now points into a folder that does not exist, so the database cannot be
        ' reached and the default comes back.
        lost.DB.DataSource = IO.Path.Combine(dir, "gone", "lost.sqlite")
        Assert.Equal("none", New clsProjectSettings(lost).GetKey(enumKey.TitleBarText, "none"))
    End Sub
End Class
