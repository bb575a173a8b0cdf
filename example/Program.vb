Imports WRDB.DBProviders
Imports WRDB.Project

''' <summary>
''' Uses WRDB.Project as a caller would, in the workspace folder named by the argument: saves a
''' project on a SQLite file there, lists the projects, loads the project back, saves and reloads
''' its settings, stores a few records and prints them sorted by date.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim dir As String = IO.Path.GetFullPath(args(0))
        IO.Directory.CreateDirectory(dir)
        clsApplicationSettings.SetTempAppDataPath(dir)

        Dim prj As New clsProject With {.Name = "Example", .Description = "Example lake study",
            .DB = clsDB.GetDataProvider(clsDB.enumDBType.SQLServer, IO.Path.Combine(dir, "example.sqlite"), "", "", "", 30)}
        clsConnections.SetProjectInfo(prj)
        For Each entry As KeyValuePair(Of String, String) In clsConnections.GetProjectList
            Console.WriteLine("Project {0}: {1}", entry.Key, entry.Value)
        Next

        Dim loaded As New clsProject With {.Name = "Example"}
        clsConnections.GetProjectInfo(loaded)
        loaded.TitlebarText = "Example lake"
        Dim settings As New clsProjectSettings(loaded)
        settings.SetProjectInfo()
        settings = New clsProjectSettings(loaded)
        settings.GetProjectInfo()
        Console.WriteLine("Database: {0} {1}; title: {2}", loaded.DB.DatabaseType, loaded.DB.DataSource, loaded.TitlebarText)

        Dim table As New clsDataTable(loaded, "Working")
        table.InsertRecord(New clsDataRecord("LAKE1", #6/3/2026 9:00#, "DO", 7.8))
        table.InsertRecord(New clsDataRecord("LAKE1", #6/1/2026 9:00#, "DO", 8.2))
        table.InsertRecord(New clsDataRecord("LAKE2", #6/2/2026 14:30#, "TEMP", 24.5))
        table.Close(clsDataTable.enumEndTransaction.Commit)

        Dim records As List(Of clsDataRecord) = New clsDataTable(loaded, "Working").SelectRecords()
        records.Sort()
        For Each record As clsDataRecord In records
            Console.WriteLine(record)
        Next
    End Sub
End Module
