Imports WRDB.DBProviders
Imports Xunit

' The library keeps its workspace and user in shared state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestWorkspace
    ''' <summary>Points the workspace at a new temp folder and returns it.</summary>
    Function NewWorkspace() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "wrdb-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        clsApplicationSettings.SetTempAppDataPath(dir)
        Return dir
    End Function

    ''' <summary>A project on a SQLite file in the workspace, saved to the project list.</summary>
    Function NewProject(dir As String, Name As String) As clsProject
        Dim prj As New clsProject With {.Name = Name, .Description = Name & " study",
            .DB = clsDB.GetDataProvider(clsDB.enumDBType.SQLServer, IO.Path.Combine(dir, Name & ".sqlite"), "", "", "", 30)}
        clsConnections.SetProjectInfo(prj)
        Return prj
    End Function

    Function IniText(dir As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(dir, "WRDB6.INI"))
    End Function
End Module
