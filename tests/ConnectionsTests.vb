Imports WRDB.DBProviders
Imports Xunit

Public Class ConnectionsTests
    <Fact>
    Public Sub ProjectListSavesLoadsRenamesAndDeletesProjects()
        Dim dir As String = NewWorkspace()
        ' A data source under My Documents\WRDB lets the test check that the saved file does not
        ' hold that folder as literal text.
        Dim source As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "WRDB", "lake.sqlite")
        Dim prj As New clsProject With {.Name = "Lake", .Description = "Lake study",
            .DB = clsDB.GetDataProvider(clsDB.enumDBType.SQLServer, source, "lakedb", "sa", "secret", 45)}
        clsConnections.SetProjectInfo(prj)

        ' The saved text must not show the My Documents folder, the password in plain text or the
        ' word Blank, although all of the details read back below.
        Dim text As String = IniText(dir)
        Assert.DoesNotContain(My.Computer.FileSystem.SpecialDirectories.MyDocuments, text)
        Assert.DoesNotContain("secret", text)
        Assert.DoesNotContain("Blank", text)

        ' Only the name is set; GetProjectInfo fills the rest from the saved entry and leaves the
        ' project's own Password empty while DB.Password gets back "secret".
        Dim back As New clsProject With {.Name = "Lake"}
        clsConnections.GetProjectInfo(back)
        Assert.Equal("Lake study", back.Description)
        Assert.Equal(clsDB.enumDBType.SQLServer, back.DB.DatabaseType)
        Assert.Equal(source, back.DB.DataSource)
        Assert.Equal("lakedb", back.DB.DatabaseName)
        Assert.Equal("sa", back.DB.UserName)
        Assert.Equal("secret", back.DB.Password)
        Assert.Equal(45, back.DB.CommandTimeout)
        Assert.Equal("", back.Password)

        Assert.True(clsConnections.ProjectExists("Lake"))
        Assert.Equal(clsDB.enumDBType.SQLServer, clsConnections.GetProviderType("Lake"))
        Assert.Equal(source, clsConnections.GetDatasource("Lake"))

        ' A rename moves the entry with its description, and a second delete of the same name
        ' returns False because nothing is left to remove.
        Assert.True(clsConnections.RenameProject("Lake", "Pond"))
        Assert.False(clsConnections.ProjectExists("Lake"))
        Assert.Equal("Lake study", clsConnections.GetProjectList()("Pond"))
        Assert.True(clsConnections.DeleteProject("Pond"))
        Assert.False(clsConnections.DeleteProject("Pond"))
        Assert.Empty(clsConnections.GetProjectList())

        NewProject(dir, "River")
        ' The test expects ResetConnectionFile to remove WRDB6.INI even though a project was added
        ' just before.
        clsConnections.ResetConnectionFile()
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "WRDB6.INI")))
    End Sub

    <Fact>
    Public Sub ProjectListHonoursAllowedUsers()
        Dim dir As String = NewWorkspace()
        ' The test expects "ann" to be matched against the upper-case lists, so the user name is
        ' compared in upper case.
        clsApplicationSettings.UserName = "ann"
        ' Worked case: "BOB" leaves ANN out, and "BOB, ANN" splits into "BOB" and " ANN", neither
        ' of which equals "ANN", so only "P" and "PBOB,ANN" are listed, in the order they were
        ' saved.
        For Each users As String In {"", "BOB,ANN", "BOB", "BOB, ANN"}
            Dim prj As New clsProject With {.Name = "P" & users, .AllowedUsers = users,
                .DB = clsDB.GetDataProvider(clsDB.enumDBType.SQLServer, "x.sqlite", "", "", "", 30)}
            clsConnections.SetProjectInfo(prj)
        Next
        ' An empty list opens a project to all; the list is split on commas without trimming.
        Assert.Equal({"P", "PBOB,ANN"}, clsConnections.GetProjectList().Keys.ToArray)
    End Sub

    <Fact>
    Public Sub ExternalConnectionsAndTableMappings()
        NewWorkspace()
        ' Writing the indexed property stores a connection. "Lab2" is given only a name.
        clsConnections.ConnectionInfo("Lab") = New clsExternalConnection("Lab", clsDB.enumDBType.Oracle, "srv", "labdb", "me", "pw")
        clsConnections.ConnectionInfo("Lab2") = New clsExternalConnection("Lab2")
        Dim conn As clsExternalConnection = clsConnections.ConnectionInfo("Lab")
        Assert.Equal({"Oracle", "srv", "labdb", "me", "pw"}, {conn.DatabaseType.ToString, conn.ServerAddress, conn.DatabaseName, conn.UserName, conn.Password})

        ' Judged by the asserts below, the arguments run: mapping name, table name, bypass flag,
        ' field names, available stations, selected stations, available parameters, selected
        ' parameters, minimum date, maximum date.
        Dim map As New clsTableMapping("MEASURES", "TBL", True, New ArrayList From {"F1", "F2"}, New ArrayList From {"S1", "S2"},
                                       New ArrayList From {"S1"}, New ArrayList From {"P1"}, New ArrayList, #1/2/2020#, #3/4/2021#)
        Assert.True(map.Validate)
        clsConnections.TableMappingInfo("Lab", "MEASURES") = map
        clsConnections.TableMappingInfo("Lab", "LAKES") = New clsTableMapping("LAKES")
        clsConnections.TableMappingInfo("Lab2", "MEASURES") = New clsTableMapping("MEASURES")

        Dim back As clsTableMapping = clsConnections.TableMappingInfo("Lab", "MEASURES")
        Assert.Equal("TBL", back.TableName)
        Assert.Equal(New ArrayList From {"F1", "F2"}, back.alFieldNames)
        Assert.Equal(New ArrayList From {"S1", "S2"}, back.alAvailStations)
        Assert.Equal(New ArrayList From {"S1"}, back.alSelectedStations)
        Assert.Equal(New ArrayList From {"P1"}, back.alAvailParameters)
        Assert.Empty(back.alSelectedParameters)
        Assert.Equal(#1/2/2020#, back.MinDate)
        Assert.Equal(#3/4/2021#, back.MaxDate)
        Assert.True(back.BypassMapping)

        ' Connections and the tables of each mapping list in the order they were stored, and
        ' external connections never show up in the project list.
        Assert.Equal(New ArrayList From {"Lab", "Lab2"}, clsConnections.GetConnectionNames)
        Assert.Equal(New ArrayList From {"MEASURES", "LAKES"}, clsConnections.GetMappingTables("Lab"))
        Assert.Empty(clsConnections.GetProjectList())
        clsConnections.DeleteTableMapping("Lab", "LAKES")
        Assert.Equal(New ArrayList From {"MEASURES"}, clsConnections.GetMappingTables("Lab"))

        ' Deleting a connection also drops its table mappings, while the mappings of other
        ' connections stay.
        clsConnections.DeleteConnection("Lab")
        Assert.Equal(New ArrayList From {"Lab2"}, clsConnections.GetConnectionNames)
        Assert.Empty(clsConnections.GetMappingTables("Lab"))
        Assert.Equal(New ArrayList From {"MEASURES"}, clsConnections.GetMappingTables("Lab2"))

        ' A backtick separates the parts of a stored mapping (see "Lab`T = TBL`F1" in the next
        ' test), and the test expects Validate to reject a value that contains one.
        map.alSelectedParameters.Add("P`2")
        Assert.False(map.Validate)
    End Sub

    <Fact>
    Public Sub DamagedOrShortEntriesLoadWithDefaults()
        Dim dir As String = NewWorkspace()
        ' A hand-written file: a project with passwords that cannot be read back, a connection
        ' holding only a type and a server separated by a tab, a mapping holding only a table and
        ' one field, and a project with an unknown type name.
        IO.File.WriteAllText(IO.Path.Combine(dir, "WRDB6.INI"),
            "[Old]" & vbLf & "DatabaseType = MS_Access2000" & vbLf & "DataSource = old.mdb" & vbLf & "Password = garbage" & vbLf & "DbPassword = !!" & vbLf &
            "[ExternalConnections]" & vbLf & "Lab = SQLServer" & vbTab & "srv" & vbLf & "Lab`T = TBL`F1" & vbLf &
            "[Odd]" & vbLf & "DatabaseType = NoSuchType" & vbLf)
        Dim prj As New clsProject With {.Name = "Old"}
        clsConnections.GetProjectInfo(prj)
        ' Passwords that cannot be read back load as empty rather than failing the load.
        Assert.Equal("", prj.Password)
        Assert.Equal("", prj.DB.Password)
        ' A relative file path resolves under My Documents\WRDB.
        Assert.Equal(IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "WRDB", "old.mdb"), prj.DB.DataSource)

        Dim conn As clsExternalConnection = clsConnections.ConnectionInfo("Lab")
        ' Missing parts of a short entry load as empty strings, empty lists, Date.MinValue and
        ' Date.MaxValue, and no bypass.
        Assert.Equal({"SQLServer", "srv", "", ""}, {conn.DatabaseType.ToString, conn.ServerAddress, conn.DatabaseName, conn.Password})
        Dim map As clsTableMapping = clsConnections.TableMappingInfo("Lab", "T")
        Assert.Equal(New ArrayList From {"F1"}, map.alFieldNames)
        Assert.Empty(map.alAvailStations)
        Assert.Equal({Date.MinValue, Date.MaxValue}, {map.MinDate, map.MaxDate})
        Assert.False(map.BypassMapping)

        ' For an unknown type name, GetProviderType falls back to Texas_ASCII, while a full
        ' GetProjectInfo throws ArgumentException.
        Assert.Equal(clsDB.enumDBType.Texas_ASCII, clsConnections.GetProviderType("Odd"))
        Assert.Throws(Of ArgumentException)(Sub() clsConnections.GetProjectInfo(New clsProject With {.Name = "Odd"}))
        ' A project with no entry in the file loads without error and is left with no DB.
        Dim none As New clsProject With {.Name = "Missing"}
        clsConnections.GetProjectInfo(none)
        Assert.Null(none.DB)
    End Sub
End Class
