' Keeps project and external-connection settings in one INI file in the application data folder,
' through shared methods that each open the file, read or change it, and save. Project sections
' hold database provider details, with passwords passed through EncryptText and DecryptText. One
' section holds external connections, keyed by name, and their table mappings, keyed by connection
' name, a backtick and the mapping name. An upgrade path reads the older settings file, copies
' application settings, and writes a project section for each project it can read, adding
' project-level settings only for projects whose database passes a quick test. Every accessor goes
' through GetIniFileName, which creates the folder when needed, so callers need no particular call
' order.
Imports System.IO
Imports WRDB.DBProviders
Imports WRDB.IniFile

Public Class clsConnections
    ''' <summary>
    ''' Joins a connection name to a mapping name in keys, and also separates the fields inside a
    ''' mapping's value. GetConnectionNames treats any key that contains it as a mapping, so a
    ''' connection name must not contain it.
    ''' </summary>
    Public Const Delimiter As String = "`"

    ''' <summary>
    ''' Creates the app-data folder on demand so later reads and saves always have a directory. Any
    ''' failure while checking or creating it is rethrown as a FileNotFoundException that carries
    ''' only the explanatory message below.
    ''' </summary>
    Private Shared Function GetIniFileName() As String
        Dim dirPath As String = clsApplicationSettings.AppDataPath()
        Try
            If My.Computer.FileSystem.DirectoryExists(dirPath) = False Then
                My.Computer.FileSystem.CreateDirectory(dirPath)
            End If
        Catch ex As Exception
            Throw New System.IO.FileNotFoundException(String.Format("The path to the WRDB6.ini configuration file specified for this computer ({0}) could not be accessed, most likely because the path references a network share which is not currently available. This path is stored in the registry and is normally set using the WRDB application by clicking the Config button on the Open Project form. To troubleshoot this issue, try to manually connect to this path using Windows Explorer, and notify your network administrator if you are unable to do so. If you need to reset the path to the WRDB6.ini file, contact the WRDB Project Supervisor.", dirPath))
        End Try
        ' Only the path is built here. The file may not exist yet, so callers check for it
        ' themselves where that matters.
        Return Path.Combine(dirPath, "WRDB6.INI")
    End Function

    ''' <summary>
    ''' Returns True only when the new file is missing or empty and an older WRDB.ini sits in the
    ''' same folder. For example, if the new file exists with any text, the result is False and the
    ''' old file is never looked at.
    ''' </summary>
    Public Shared Function IsUpgradeNeeded() As Boolean
        ' AndAlso keeps ReadAllText from running on a missing file. GetIniFileName runs twice
        ' here, so the folder check runs twice.
        If My.Computer.FileSystem.FileExists(GetIniFileName) AndAlso My.Computer.FileSystem.ReadAllText(GetIniFileName) <> "" Then Return False
        Dim dirPath As String = clsApplicationSettings.AppDataPath()
        If My.Computer.FileSystem.DirectoryExists(dirPath) = False Then
            My.Computer.FileSystem.CreateDirectory(dirPath)
        End If
        Return My.Computer.FileSystem.FileExists(Path.Combine(dirPath, "WRDB.ini"))
    End Function

    Public Shared Sub UpgradeWRDB5_6()
        ' Once the new file has content, this guard turns every later call into a no-op.
        If IsUpgradeNeeded() = False Then Exit Sub
        Dim iniWRDB5 As New clsWRDB5IniFile
        'Upgrade application settings
        If My.Computer.FileSystem.FileExists(iniWRDB5.FileName) Then
            ' Each setting is copied as text, with the shown default used when the old file lacks
            ' the key. Booleans travel as "True"/"False" and margins default to "1".
            clsApplicationSettings.SetKey(modSettings.enumKey.ShowStartup, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppShowStartup, "True"))
            clsApplicationSettings.SetKey(modSettings.enumKey.ShowNewProject, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppShowNewProject, "True"))
            clsApplicationSettings.SetKey(modSettings.enumKey.ShowGettingStarted, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppShowGettingStarted, "True"))
            clsApplicationSettings.SetKey(modSettings.enumKey.CheckUpdates, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppCheckUpdates, "True"))
            clsApplicationSettings.SetKey(modSettings.enumKey.UpdateLocation, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppUpdateLocation, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.ExpertMode, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppExpertMode, "False"))
            clsApplicationSettings.SetKey(modSettings.enumKey.PromptJournal, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppPromptJournal, "True"))
            clsApplicationSettings.SetKey(modSettings.enumKey.UserName, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppUserName, ""))

            clsApplicationSettings.SetKey(modSettings.enumKey.PrintMarginsLeft, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppPrintMarginsLeft, "1"))
            clsApplicationSettings.SetKey(modSettings.enumKey.PrintMarginsRight, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppPrintMarginsRight, "1"))
            clsApplicationSettings.SetKey(modSettings.enumKey.PrintMarginsTop, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppPrintMarginsTop, "1"))
            clsApplicationSettings.SetKey(modSettings.enumKey.PrintMarginsBottom, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppPrintMarginsBottom, "1"))
            clsApplicationSettings.SetKey(modSettings.enumKey.GridFontName, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppGridFontName, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.GridFontSize, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppGridFontSize, ""))

            ' The report-server settings are copied at application level here and copied again
            ' into each project's settings further down.
            clsApplicationSettings.SetKey(modSettings.enumKey.SQL_ServerURL, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLServerURL, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.SQL_ReportPath, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLReportPath, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.SQL_UserName, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLUserName, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.SQL_Password, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLPassword, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.SQL_Timeout, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLTimeout, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.SQL_Reports, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLReports, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.Rpt_Heading1, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppRptHeading1, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.Rpt_Heading2, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppRptHeading2, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.Rpt_Language, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppRptLanguage, ""))
            clsApplicationSettings.SetKey(modSettings.enumKey.Rpt_Scaling, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppRptScaling, ""))

            ' Each project is handled inside its own Try, so a parse or connection failure skips
            ' only that project and the loop goes on with the next one.
            For Each ProjectName As String In iniWRDB5.GetProjectNames
                Try
                    ' Blank section names and the external-connection section are skipped because
                    ' both share the old file's list of project names. And evaluates both tests,
                    ' which is harmless here.
                    If ProjectName.Trim <> "" And ProjectName <> modSettings.SectionName(modSettings.enumSection.ExternalConnection) Then

                        ' Selects the section that the following Project-section GetKey calls read
                        ' from, so it must run before them.
                        iniWRDB5.SetProjectName(ProjectName)
                        Dim prj As New clsProject
                        prj.Name = ProjectName
                        prj.Description = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Description, "")
                        ' Enum.Parse throws on an empty or unknown database type, and the Catch
                        ' below turns that into skipping the project. The old password is
                        ' decrypted here and encrypted again by SetProjectInfo. The timeout
                        ' defaults to "30".
                        prj.DB = clsDB.GetDataProvider([Enum].Parse(GetType(clsDB.enumDBType), iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.DatabaseType, "")),
                                                        clsProject.ReplaceMyDocs(iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.DataSource, "")),
                                                        iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.DatabaseName, ""),
                                                        iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.DbUserName, ""),
                                                        DecryptText(iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.DbPassword, "")),
                                                        iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Timeout, "30"))
                        ' The project section is written before the connection test. A project
                        ' whose database fails the test still shows up in the new project list,
                        ' just without the project-level settings below.
                        SetProjectInfo(prj)

                        ' A project that fails the quick test, called with 5, goes straight to the
                        ' next loop pass.
                        If prj.DB.TestConnectionQuick(5) = False Then
                            Continue For
                        End If

                        ' Only projects that passed the quick test get a connection here, a
                        ' clsProjectSettings object and the property copies that follow.
                        prj.DB.CreateConnection()
                        Dim projSettings As New clsProjectSettings(prj)
                        projSettings.SetKey(modSettings.enumKey.SQL_ServerURL, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLServerURL, ""))
                        projSettings.SetKey(modSettings.enumKey.SQL_ReportPath, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLReportPath, ""))
                        projSettings.SetKey(modSettings.enumKey.SQL_UserName, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLUserName, ""))
                        projSettings.SetKey(modSettings.enumKey.SQL_Password, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLPassword, ""))
                        projSettings.SetKey(modSettings.enumKey.SQL_Timeout, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLTimeout, ""))
                        projSettings.SetKey(modSettings.enumKey.SQL_Reports, iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Application, clsWRDB5IniFile.enumKey.AppSQLReports, ""))

                        ' Text values such as "False" are assigned straight to project properties
                        ' and rely on implicit conversion. A value that can't be converted throws
                        ' and skips the rest of this project.
                        prj.AdvancedMenusVisible = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.AdvancedMenus, "False")

                        prj.TitlebarText = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.TitleBarText, "")
                        prj.DesktopGraphicFile = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.DesktopGraphic, "")
                        ' The default is the enum member's own name, so a missing key parses to
                        ' Centered. An unrecognised name throws, and then the project-settings
                        ' save at the end never runs for this project.
                        prj.DesktopGraphicOption = DirectCast([Enum].Parse(GetType(clsProject.enumDesktopGraphicOption), iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.DesktopGraphicOption, clsProject.enumDesktopGraphicOption.Centered.ToString)), clsProject.enumDesktopGraphicOption)
                        prj.DesktopColorTheme = DirectCast([Enum].Parse(GetType(clsProject.enumDesktopColorTheme), iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.DesktopColorTheme, clsProject.enumDesktopColorTheme.None.ToString)), clsProject.enumDesktopColorTheme)

                        prj.WorkingDir = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Path_Working, "")
                        prj.MasterDir = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Path_Master, "")
                        prj.SupportDir = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Path_Support, "")
                        prj.SupportDirProject = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Path_SupportProj, "")


                        prj.MasterTableName = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.MasterTable, "")
                        ' The default is an enum value where text is expected, so it becomes its
                        ' numeric text. Subselect is then mapped to View, and View becomes Table
                        ' when the project lacks table permissions. For example, a stored
                        ' Subselect with no permissions ends as Table.
                        prj.QueryOption = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.QueryOption, clsProject.enumQueryOption.View)
                        If prj.QueryOption = clsProject.enumQueryOption.Subselect Then prj.QueryOption = clsProject.enumQueryOption.View
                        If prj.HasTablePermissions = False And prj.QueryOption = clsProject.enumQueryOption.View Then prj.QueryOption = clsProject.enumQueryOption.Table
                        prj.IsReadOnly = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.IsReadOnly, "True")
                        prj.WQXVisible = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.WQXVisible, "False")

                        prj.SQLDir = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Path_SQL, "")
                        prj.RptDir = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Path_Rpt, "")

                        prj.SelectAvailable = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.Select_Available, "False")
                        prj.GisQuickList = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.GisQuickList, "False")
                        prj.GisQuickTable = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.GisQuickTable, "False")
                        prj.GisDirectory = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.GisDirectory, "")
                        prj.GisBasemapStations = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.GisBasemapStations, "")
                        prj.GisBasemapOutput = iniWRDB5.GetKey(clsWRDB5IniFile.enumSection.Project, clsWRDB5IniFile.enumKey.GisBasemapOutput, "")


                        ' Runs after every assignment above, so the saved project settings include
                        ' all the values copied from the old file.
                        projSettings.SetProjectInfo()

                    End If
                Catch ex As Exception

                End Try

            Next

            ' Drops the reference to the old file reader once all projects have been processed.
            iniWRDB5 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Gets a list of project names that can be accessed by the current user
    ''' </summary>
    Public Shared Function GetProjectList() As Dictionary(Of String, String)
        ' Reads fresh from disk on each call, so the list reflects the latest saves by any method
        ' here.
        Dim ini As New clsIniFile(GetIniFileName, True)
        Dim list As New Dictionary(Of String, String)
        For Each sect As String In ini.GetSectionNames
            ' The application and external-connection sections hold no project, so only the
            ' remaining non-blank sections are listed.
            If sect <> modSettings.SectionName(modSettings.enumSection.Application) And sect <> modSettings.SectionName(modSettings.enumSection.ExternalConnection) And sect.Trim <> "" Then
                Dim allowedUsersValue As String = ini.GetKeyText(sect, modSettings.enumKey.AllowedUsers.ToString, "")
                Dim allowedUsers As New List(Of String)
                ' AllowedUsers is a comma-separated list that is split without trimming. For
                ' example, "ann, bob" yields "ann" and " bob", so a current user named "bob" does
                ' not match.
                allowedUsers.AddRange(allowedUsersValue.Split(","))
                ' An empty AllowedUsers value opens the project to everyone. Otherwise the current
                ' user name must equal one entry exactly.
                If allowedUsersValue.Trim = "" Or allowedUsers.Contains(clsApplicationSettings.UserName) Then
                    ' The key is the section name, i.e. the project name, and the value is its
                    ' description, empty if none.
                    list.Add(sect, ini.GetKeyText(sect, modSettings.enumKey.Description.ToString(), ""))
                End If
            End If
        Next
        Return list
    End Function

    Public Shared Function GetProviderType(ProjectName As String) As clsDB.enumDBType
        Dim ini As New clsIniFile(GetIniFileName, True)
        ' Reads the same key that SetProjectInfo writes from the provider's DatabaseType name.
        Dim provider As String = ini.GetKeyText(ProjectName, modSettings.enumKey.DatabaseType.ToString())
        Dim ptype As clsDB.enumDBType = clsDB.enumDBType.Texas_ASCII
        ' Parsing ignores case; a missing or unknown type gives Texas_ASCII.
        If Not [Enum].TryParse(Of clsDB.enumDBType)(provider, True, ptype) Then ptype = clsDB.enumDBType.Texas_ASCII
        Return ptype
    End Function

    Public Shared Function GetDatasource(ProjectName As String) As String
        Dim ini As New clsIniFile(GetIniFileName, True)
        ' Applies the same ReplaceMyDocs step that SetProjectInfo uses when saving and
        ' GetProjectInfo uses when loading.
        Return clsProject.ReplaceMyDocs(ini.GetKeyText(ProjectName, modSettings.enumKey.DataSource.ToString()))
    End Function

    ''' <summary>
    ''' Removes a project from the connections list
    ''' </summary>
    Public Shared Function DeleteProject(ProjectName As String) As Boolean
        Dim ini As New IniFile.clsIniFile(GetIniFileName, True)
        ' Saves only when the section existed. If nothing was removed, the method returns False
        ' and leaves the file untouched.
        If ini.DeleteSection(ProjectName) Then
            ini.Save("")
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function RenameProject(OldName As String, NewName As String) As Boolean
        Dim ini As New IniFile.clsIniFile(GetIniFileName, True)
        ' As with DeleteProject, the file is saved and True returned only when RenameSection
        ' reports success.
        If ini.RenameSection(OldName, NewName) Then
            ini.Save("")
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes all info in the connections file
    ''' </summary>
    Public Shared Sub ResetConnectionFile()
        ' Deletes the whole file, external connections included. If the older WRDB.ini is still
        ' present, the next IsUpgradeNeeded call returns True again.
        If My.Computer.FileSystem.FileExists(GetIniFileName()) Then
            My.Computer.FileSystem.DeleteFile(GetIniFileName)
        End If
    End Sub

#Region "Project Save/Load code"
    ''' <summary>
    ''' Sets project info into projects list (ie project name, description, login info, db path, etc)
    ''' </summary>
    Public Shared Sub SetProjectInfo(ByVal Project As clsProject)
        ' Writes every key under a section named after Project.Name, creating keys as needed
        ' ("alwayscreate"), and saves once after all keys are set.
        Dim ini As New clsIniFile(GetIniFileName, True)
        With Project
            ini.SetKeyText(.Name, modSettings.enumKey.Description.ToString(), .Description, "alwayscreate")
            ini.SetKeyText(.Name, modSettings.enumKey.DatabaseType.ToString(), .DB.DatabaseType.ToString(), "alwayscreate")
            ' ReplaceMyDocs runs here and again on load, so both sides apply the same transform to
            ' the stored path.
            ini.SetKeyText(.Name, modSettings.enumKey.DataSource.ToString(), clsProject.ReplaceMyDocs(.DB.DataSource), "alwayscreate")
            ini.SetKeyText(.Name, modSettings.enumKey.DatabaseName.ToString(), .DB.DatabaseName, "alwayscreate")
            ' CommandTimeout is passed to a text parameter and is converted implicitly.
            ini.SetKeyText(.Name, modSettings.enumKey.Timeout.ToString(), .DB.CommandTimeout, "alwayscreate")
            ini.SetKeyText(.Name, modSettings.enumKey.DbUserName.ToString(), .DB.UserName, "alwayscreate")
            ini.SetKeyText(.Name, modSettings.enumKey.DbPassword.ToString(), EncryptText(.DB.Password), "alwayscreate")

            ' An empty project password is stored as the encrypted word Blank. GetProjectInfo maps
            ' that back to an empty string.
            ini.SetKeyText(.Name, modSettings.enumKey.Password.ToString(), EncryptText(IIf(.Password = "", "Blank", .Password)), "alwayscreate")
            ini.SetKeyText(.Name, modSettings.enumKey.AllowedUsers.ToString(), .AllowedUsers, "alwayscreate")
            ini.Save("")
        End With
    End Sub
    ''' <summary>
    '''  Gets project info given the name of the project and returns it (ie project name, description, login info, db path, etc)
    ''' </summary>
    Public Shared Sub GetProjectInfo(ByRef Project As clsProject)
        ' Project.Name must already be set, since every key is read from the section with that
        ' name. Only members of the object are changed.
        Dim ini As New clsIniFile(GetIniFileName, True)
        With Project
            .Description = ini.GetKeyText(.Name, modSettings.enumKey.Description.ToString())
            ' A password that can't be decrypted loads as empty rather than failing the whole
            ' load.
            Try
                .Password = DecryptText(ini.GetKeyText(.Name, modSettings.enumKey.Password.ToString()))
                If .Password = "Blank" Then .Password = ""
            Catch ex As Exception
                .Password = ""
            End Try

            .AllowedUsers = ini.GetKeyText(.Name, modSettings.enumKey.AllowedUsers.ToString(), "")
            ' The default is the DesktopApp enum value, which becomes its numeric text. Enum.Parse
            ' accepts numeric text, so a missing key gives DesktopApp.
            Dim dbType As String = ini.GetKeyText(.Name, modSettings.enumKey.DatabaseType.ToString(), DBProviders.clsDB.enumDBType.DesktopApp)

            ' DesktopApp projects skip all database setup and keep whatever DB object they already
            ' had.
            If Not [Enum].Parse(GetType(clsDB.enumDBType), dbType) = DBProviders.clsDB.enumDBType.DesktopApp Then
                Try
                    ' The provider is created with empty connection fields and a timeout of 30,
                    ' then filled in from the file below. The Finally closes any connection
                    ' whether or not creation succeeded.
                    .DB = clsDB.GetDataProvider([Enum].Parse(GetType(clsDB.enumDBType), dbType), "", "", "", "", 30)
                Catch ex As DBProviders.DbSqlException
                    Throw
                Finally
                    If .DB IsNot Nothing Then .DB.CloseConnection()
                End Try

                ' Every branch above that reaches this line has assigned .DB, because a failed
                ' creation has already propagated out of the method.
                .DB.DataSource = clsProject.ReplaceMyDocs(ini.GetKeyText(.Name, modSettings.enumKey.DataSource.ToString()))
                Select Case .DB.DatabaseType
                    Case clsDB.enumDBType.MS_Access2000, clsDB.enumDBType.MS_Access2003,
                    clsDB.enumDBType.MS_Access2007, clsDB.enumDBType.Oracle, clsDB.enumDBType.Texas_ASCII
                        ' File-based types with a relative path are anchored under My
                        ' Documents\WRDB. For example, "Data\x.mdb" becomes
                        ' MyDocuments\WRDB\Data\x.mdb, while a rooted or blank path stays as it
                        ' is.
                        If .DB.DataSource.Trim <> "" AndAlso Not Path.IsPathRooted(.DB.DataSource) Then .DB.DataSource = Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "WRDB", .DB.DataSource)
                End Select

                .DB.DatabaseName = ini.GetKeyText(.Name, modSettings.enumKey.DatabaseName.ToString())
                ' A missing Timeout key falls back to 30.
                .DB.CommandTimeout = ini.GetKeyText(.Name, modSettings.enumKey.Timeout.ToString(), 30)
                .DB.UserName = ini.GetKeyText(.Name, modSettings.enumKey.DbUserName.ToString())
                Try
                    ' As with the project password, a database password that can't be decrypted
                    ' becomes empty.
                    .DB.Password = DecryptText(ini.GetKeyText(.Name, modSettings.enumKey.DbPassword.ToString()))
                Catch ex As Exception
                    .DB.Password = ""
                End Try

            End If
        End With
    End Sub
    ''' <summary>
    ''' Searches the raw file text for "[ProjectName]" with case-sensitive Contains. ReadAllText
    ''' throws when the file does not exist.
    ''' </summary>
    Public Shared Function ProjectExists(ProjectName As String) As Boolean
        Dim s As String = My.Computer.FileSystem.ReadAllText(GetIniFileName())
        Return (s.Contains("[" & ProjectName & "]"))

    End Function
#End Region

#Region "External Database Functions"
    ''' <summary>
    ''' Gets an arraylist containing the names of the different connections for this project
    ''' </summary>
    Public Shared Function GetConnectionNames() As ArrayList
        ' Connection entries are the keys without the delimiter. Keys that contain it are table
        ' mappings and are left out.
        Dim ini As New clsIniFile(GetIniFileName, True)
        Dim al As New ArrayList
        For Each key As String In ini.GetKeyNames(modSettings.SectionName(modSettings.enumSection.ExternalConnection))
            If key.Contains(Delimiter) = False And key.Trim <> "" Then
                al.Add(key)
            End If
        Next
        Return al
    End Function

    ''' <summary>
    ''' Deletes the given table mapping for the given connection.
    ''' </summary>
    ''' <param name="ConnectionName">The name of the connection that the given table mapping is under </param>
    ''' <param name="TableMappingName">The name of the table mapping to delete</param>
    Public Shared Sub DeleteTableMapping(ByVal ConnectionName As String, ByVal TableMappingName As String)
        Dim ini As New clsIniFile(GetIniFileName, True)
        ' DeleteKey takes the key before the section, the reverse of the section-then-key order
        ' used by GetKeyText and SetKeyText in this class.
        ini.DeleteKey(ConnectionName & Delimiter & TableMappingName, modSettings.SectionName(modSettings.enumSection.ExternalConnection))
        ini.Save("")
    End Sub

    ''' <summary>
    ''' Deletes a connection (along with all of its table mappings)
    ''' </summary>
    ''' <param name="ConnectionName">name of the connection to delete</param>
    Public Shared Sub DeleteConnection(ByVal ConnectionName As String)
        Dim ini As New clsIniFile(GetIniFileName, True)
        For Each key As String In ini.GetKeyNames(modSettings.SectionName(modSettings.enumSection.ExternalConnection))
            ' The prefix includes the delimiter, so deleting "Lab" removes "Lab" and "Lab`X" but
            ' leaves "Lab2" and "Lab2`X".
            If key = ConnectionName Or key.StartsWith(ConnectionName & Delimiter) Then
                ini.DeleteKey(key, modSettings.SectionName(modSettings.enumSection.ExternalConnection))
            End If
        Next
        ini.Save("")
    End Sub

    ''' <summary>
    ''' Gets an clsExternalConnection object representing info relating to the given connection's server, login info, db type, etc
    ''' </summary>
    ''' <value>The name of the connection</value>
    Public Shared Property ConnectionInfo(ConnectionName As String) As clsExternalConnection
        Get
            'get the data for the given connection
            Dim ini As New clsIniFile(GetIniFileName, True)
            ' The value is tab-separated, in this order: database type, server, database name,
            ' user name and encrypted password, the order the setter writes.
            Dim data As String = ini.GetKeyText(modSettings.SectionName(modSettings.enumSection.ExternalConnection), ConnectionName)
            Dim arr() As String = data.Split(vbTab)

            'put data into clsExternalConnection object
            Dim conn As New clsExternalConnection(ConnectionName)
            With conn
                ' A blank value returns an object that carries only the name. Fewer than five
                ' fields leave the missing members unset, and any extra fields are ignored.
                If data.Trim <> "" Then
                    For i As Integer = 0 To arr.Length - 1
                        Select Case i
                            Case 0
                                ' Enum.Parse throws if the stored type name isn't a member of
                                ' enumDBType.
                                .DatabaseType = [Enum].Parse(GetType(clsDB.enumDBType), arr(i))
                            Case 1
                                .ServerAddress = arr(i)
                            Case 2
                                .DatabaseName = arr(i)
                            Case 3
                                .UserName = arr(i)
                            Case 4
                                .Password = DecryptText(arr(i))
                        End Select
                    Next
                End If
            End With
            Return conn
        End Get
        Set(ByVal Connection As clsExternalConnection)
            Dim ini As New clsIniFile(GetIniFileName, True)
            'tabs don't get saved, so replace tabs with string "\t"
            Dim sValue As String = String.Format("{0}\t{1}\t{2}\t{3}\t{4}", Connection.DatabaseType.ToString, Connection.ServerAddress, Connection.DatabaseName, Connection.UserName, EncryptText(Connection.Password)).Replace("\t", vbTab)
            ini.SetKeyText(modSettings.SectionName(modSettings.enumSection.ExternalConnection), ConnectionName, sValue, "alwayscreate")
            ini.Save("")
        End Set
    End Property

    ''' <summary>
    ''' Gets an arraylist containing names of each table mapping associated with a particular connection name
    ''' </summary>
    ''' <param name="ConnectionName">Name of the connection</param>
    ''' <remarks>The connection name should already exist.  Its existence is not checked</remarks>
    Public Shared Function GetMappingTables(ByVal ConnectionName As String) As ArrayList
        Dim ini As New clsIniFile(GetIniFileName, True)
        Dim al As New ArrayList
        For Each key As String In ini.GetKeyNames(modSettings.SectionName(modSettings.enumSection.ExternalConnection))
            ' Only mapping keys contain the delimiter. The part before it must equal the
            ' connection name exactly, and the part after it is returned.
            If key.Contains(Delimiter) Then
                If key.Split(Delimiter)(0) = ConnectionName Then
                    al.Add(key.Split(Delimiter)(1)) 'ie MEASURES, LAKES, etc
                End If
            End If
        Next
        Return al
    End Function

    Public Shared Property TableMappingInfo(ConnectionName As String, TableConnectionName As String) As clsTableMapping
        Get
            'get the data for the given connection
            Dim ini As New clsIniFile(GetIniFileName, True)
            ' Fields are separated by the delimiter and lists inside them by tabs. The order is
            ' table name, field names, available stations, selected stations, available
            ' parameters, selected parameters, min date, max date, bypass flag.
            Dim data As String = ini.GetKeyText(modSettings.SectionName(modSettings.enumSection.ExternalConnection), ConnectionName & Delimiter & TableConnectionName)
            Dim arr() As String = data.Split(Delimiter)
            ' For example, a value "MEASURES`A<tab>B" gives TableName MEASURES, fields A and B,
            ' empty station and parameter lists, MinValue and MaxValue dates, and BypassMapping
            ' False.
            Dim tm As New clsTableMapping(TableConnectionName)
            With tm
                .TableName = arr(0)
                ' Unlike the lists below, field names are added even when the field is empty,
                ' which yields one empty entry.
                If arr.Length >= 2 Then .alFieldNames.AddRange(arr(1).Split(vbTab))
                If arr.Length >= 3 AndAlso arr(2) <> "" Then .alAvailStations.AddRange(arr(2).Split(vbTab))
                If arr.Length >= 4 AndAlso arr(3) <> "" Then .alSelectedStations.AddRange(arr(3).Split(vbTab))
                If arr.Length >= 5 AndAlso arr(4) <> "" Then .alAvailParameters.AddRange(arr(4).Split(vbTab))
                If arr.Length >= 6 AndAlso arr(5) <> "" Then .alSelectedParameters.AddRange(arr(5).Split(vbTab))
                ' Dates are accepted only if IsDate parses them. A missing or bad min or max date
                ' widens to Date.MinValue or Date.MaxValue.
                If arr.Length >= 7 AndAlso IsDate(arr(6)) Then .MinDate = arr(6) Else .MinDate = Date.MinValue
                If arr.Length >= 8 AndAlso IsDate(arr(7)) Then .MaxDate = arr(7) Else .MaxDate = Date.MaxValue
                ' Only "true" or "false" in any case is accepted. Anything else, or a missing
                ' field, gives False.
                If arr.Length >= 9 AndAlso (arr(8).ToUpper = "TRUE" Or arr(8).ToUpper = "FALSE") Then .BypassMapping = arr(8) Else .BypassMapping = False
            End With
            Return tm
        End Get
        Set(ByVal TableMapping As clsTableMapping)
            Dim ini As New clsIniFile(GetIniFileName, True)
            With TableMapping
                Dim sFieldNames As String = ""
                For Each f As String In .alFieldNames
                    ' Builds a tab-joined list, adding a tab only before the second and later
                    ' items.
                    sFieldNames &= IIf(sFieldNames = "", "", vbTab) & f
                Next

                Dim sbAvailStations As New System.Text.StringBuilder("")
                If TableMapping.alAvailStations IsNot Nothing Then
                    For Each f As String In TableMapping.alAvailStations
                        sbAvailStations.Append(IIf(sbAvailStations.Length = 0, "", vbTab) & f)
                    Next
                End If

                Dim sbSelectedStations As New System.Text.StringBuilder("")
                If TableMapping.alSelectedStations IsNot Nothing Then
                    For Each f As String In TableMapping.alSelectedStations
                        sbSelectedStations.Append(IIf(sbSelectedStations.Length = 0, "", vbTab) & f)
                    Next
                End If

                ' Selected parameters are built before available ones, but the format below writes
                ' available parameters first, matching the getter's field order.
                Dim sbSelectedParameters As New System.Text.StringBuilder("")
                If TableMapping.alSelectedParameters IsNot Nothing Then
                    For Each f As String In TableMapping.alSelectedParameters
                        sbSelectedParameters.Append(IIf(sbSelectedParameters.Length = 0, "", vbTab) & f)
                    Next

                End If

                Dim sbAvailParameters As New System.Text.StringBuilder("")
                If TableMapping.alAvailParameters IsNot Nothing Then
                    For Each f As String In TableMapping.alAvailParameters
                        sbAvailParameters.Append(IIf(sbAvailParameters.Length = 0, "", vbTab) & f)
                    Next
                End If

                ' {0} is the delimiter and fields 1 to 9 follow the getter's order. MM/dd/yyyy
                ' uses the current culture's date separator, and the getter's IsDate also reads
                ' with the current culture. Date.MaxValue is written as its date part and reads
                ' back as midnight of that day.
                ini.SetKeyText(modSettings.SectionName(modSettings.enumSection.ExternalConnection), ConnectionName & Delimiter & TableConnectionName, String.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}{7:MM/dd/yyyy}{0}{8:MM/dd/yyyy}{0}{9}", Delimiter, .TableName, sFieldNames, sbAvailStations.ToString, sbSelectedStations.ToString, sbAvailParameters.ToString, sbSelectedParameters.ToString, .MinDate.Date, .MaxDate.Date, .BypassMapping), "alwayscreate")
            End With
            ' The whole file is saved, so any changes to other sections made in this instance are
            ' written too.
            ini.Save("")
        End Set
    End Property

#End Region

End Class
