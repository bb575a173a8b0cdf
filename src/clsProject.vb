' Holds a project's external-connection and table-mapping records and its settings.
' clsProjectSettings loads the Project section of the project's Settings table into an in-memory
' dictionary when it is built. GetProjectInfo then copies those strings onto the clsProject
' properties, applying defaults and type conversions. SetProjectInfo turns the properties back
' into strings, and Save rewrites the whole table in one transaction. Paths go through
' clsProject.ReplaceMyDocs in both directions, so a path under My Documents is stored with a
' marker and expanded again on load. clsProject names, checks, creates and drops tables through
' its DB object, using the column templates it builds.
Option Explicit On
Option Strict On
Imports System.IO
Imports WRDB.DBProviders

''' <summary>
''' Plain holder for the details of one named external database connection; the short constructor
''' leaves every other field at its default, Access with empty strings.
''' </summary>
Public Class clsExternalConnection
    Public Property ConnectionName As String = ""
    Public Property DatabaseType As clsDB.enumDBType = clsDB.enumDBType.Access
    Public Property ServerAddress As String = ""
    Public Property DatabaseName As String = ""
    Public Property UserName As String = ""
    Public Property Password As String = ""

    Public Sub New(_ConnectionName As String)
        ConnectionName = _ConnectionName
    End Sub

    Public Sub New(_ConnectionName As String, _DatabaseType As clsDB.enumDBType, _ServerAddress As String, _DatabaseName As String, _
                   _UserName As String, _Password As String)
        ConnectionName = _ConnectionName
        DatabaseType = _DatabaseType
        ServerAddress = _ServerAddress
        DatabaseName = _DatabaseName
        UserName = _UserName
        Password = _Password
    End Sub
End Class

''' <summary>
''' One table's mapping settings: field names plus available and selected stations and parameters,
''' kept as ArrayLists of strings, and a date window whose defaults span the whole Date range.
''' </summary>
Public Class clsTableMapping
    Public Property TableConnectionName As String = ""
    Public Property TableName As String = ""
    Public Property BypassMapping As Boolean = False
    Public Property alFieldNames As New ArrayList
    Public Property alAvailStations As New ArrayList
    Public Property alSelectedStations As New ArrayList
    Public Property alAvailParameters As New ArrayList
    Public Property alSelectedParameters As New ArrayList
    Public Property MinDate As Date = Date.MinValue
    Public Property MaxDate As Date = Date.MaxValue

    Public Sub New(_TableMappingName As String)
        TableConnectionName = _TableMappingName
    End Sub

    ''' <summary>
    ''' The lists are reference types and are assigned, not copied, so this object and the caller
    ''' share the same ArrayList instances; a later change by either is seen by both.
    ''' </summary>
    Public Sub New(_TableConnectionName As String, _TableName As String, _BypassMapping As Boolean, _
    _alFieldNames As ArrayList, _alAvailStations As ArrayList, _alSelectedStations As ArrayList, _
    _alAvailParameters As ArrayList, _alSelectedParameters As ArrayList, _MinDate As Date, _
    _MaxDate As Date)
        TableConnectionName = _TableConnectionName
        TableName = _TableName
        BypassMapping = _BypassMapping
        alFieldNames = _alFieldNames
        alAvailStations = _alAvailStations
        alSelectedStations = _alSelectedStations
        alAvailParameters = _alAvailParameters
        alSelectedParameters = _alSelectedParameters
        MinDate = _MinDate
        MaxDate = _MaxDate
    End Sub

    ''' <summary>
    ''' Returns False as soon as any list item, the connection name or the table name contains
    ''' clsConnections.Delimiter, and True otherwise. An empty list passes, and the dates and
    ''' BypassMapping are not checked.
    ''' </summary>
    Public Function Validate() As Boolean
        Dim VldCharacter As String = clsConnections.Delimiter
        'character that is illegal as the delimiter in string
        For ParamListCtr As Integer = 1 To 5
            ' Choose is 1-based, so counter values 1 to 5 pick the five lists in the order
            ' written; adding a list means raising the loop bound as well as extending the Choose
            ' arguments.
            Dim CollectionToTest As ArrayList = CType(Choose(ParamListCtr, alFieldNames, alAvailStations, alSelectedStations, _
                                                             alAvailParameters, alSelectedParameters), ArrayList)
            For Each Item As String In CollectionToTest
                If Item.Contains(VldCharacter) Then
                    Return False
                End If
            Next
        Next
        ' Uses non-short-circuit Or, so both names are tested even when the first one already
        ' fails.
        If Me.TableConnectionName.Contains(VldCharacter) Or _
           Me.TableName.Contains(VldCharacter) Then Return False
        Return True
    End Function
End Class

Public Class clsProjectSettings
    ''' <summary>
    ''' The project whose DB and properties every method here reads and writes; it may be Nothing,
    ''' which the constructor and GetProjectInfo tolerate but CheckTable, SetProjectInfo and Save do
    ''' not.
    ''' </summary>
    Private _Project As clsProject
    ''' <summary>
    ''' Set by CheckTable; while True the settings source is a view, so CheckTable leaves it alone
    ''' and Save writes nothing.
    ''' </summary>
    Private SettingsIsView As Boolean = False
    ''' <summary>
    ''' Section name to (key to value). Only the "Project" section is ever filled, because the
    ''' constructor reads only those rows and every public setter targets that section.
    ''' </summary>
    Private _Settings As New Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Loads settings only when the project, its DB and its entry in the project list all exist and
    ''' the quick connection test passes; otherwise the dictionary stays empty and every GetKey
    ''' returns its default.
    ''' </summary>
    Public Sub New(ByRef Project As clsProject)
        _Project = Project
        If Not Project Is Nothing Then
            If Not Project.DB Is Nothing Then
                If clsConnections.GetProjectList.ContainsKey(Project.Name) Then
                    Project.DB.CreateConnection()
                    If Project.DB.TestConnectionQuick(10) Then
                        ' CheckTable runs before the read, so a Settings table without the three
                        ' expected columns is dropped and recreated empty, and this load then
                        ' finds no rows.
                        CheckTable()
                        With _Project
                            Dim rst As Common.DbDataReader
                            rst = .DB.ExecuteReader("SELECT SectionName, KeyName, Setting FROM {0} WHERE SectionName='Project'", .DB.FullTableName(.TableName(clsProject.enumTableTypes.Settings)))
                            ' A DBNull column is read as an empty string. When the same key
                            ' appears on several rows, SetKey overwrites the earlier value, so the
                            ' last row read wins.
                            While (Not rst Is Nothing) AndAlso (rst.Read)
                                Dim Section As String = ""
                                Dim Key As String = ""
                                Dim Value As String = ""
                                If Not rst.IsDBNull(0) Then Section = rst.GetString(0)
                                If Not rst.IsDBNull(1) Then Key = rst.GetString(1)
                                If Not rst.IsDBNull(2) Then Value = rst.GetString(2)
                                SetKey(Section, Key, Value)
                            End While
                            If rst IsNot Nothing Then rst.Close()
                            ' The connection is closed only on this path; when the quick test
                            ' fails, nothing is read and CloseConnection is not called here.
                            .DB.CloseConnection()
                        End With
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes sure the Settings source exists. A view is accepted as it stands. A table is kept only
    ''' if its column list contains SECTIONNAME, KEYNAME and SETTING; otherwise it is dropped, with
    ''' errors ignored, and recreated from the Settings template, losing any rows it had.
    ''' </summary>
    Private Sub CheckTable()
        With _Project
            SettingsIsView = .DB.ViewExists(.TableName(clsProject.enumTableTypes.Settings))
            If Not SettingsIsView Then
                'if it's not a view, it's at least supposed to be a table.
                Dim Col As List(Of String)
                If .TableExists(clsProject.enumTableTypes.Settings, "") Then
                    'does it have the expected columns?
                    Col = .DB.GetColumnList(.TableName(clsProject.enumTableTypes.Settings))
                    ' A failure while reading the column list is raised here instead of being
                    ' treated as missing columns, which would drop the table.
                    If Not .DB.LastException Is Nothing Then Throw .DB.LastException
                    ' List.Contains is case-sensitive, so the column names must come back exactly
                    ' in upper case for an existing table to be kept.
                    If Col.Contains("SECTIONNAME") AndAlso Col.Contains("KEYNAME") AndAlso Col.Contains("SETTING") Then
                        'yup
                        Exit Sub
                    End If
                End If
                'If we got here, the table is not right or does not exist.
                .DeleteTable(.TableName(clsProject.enumTableTypes.Settings), True)
                .CreateTable(clsProject.enumTableTypes.Settings, "")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Two-level lookup that never throws for a missing section or key; either gap returns
    ''' DefaultValue, which is how GetProjectInfo supplies defaults for settings never saved.
    ''' </summary>
    Private Function GetKey(ByVal Section As String, ByVal Key As String, _
                            ByVal DefaultValue As String) As String
        If _Settings.ContainsKey(Section) Then
            If _Settings(Section).ContainsKey(Key) Then
                Return _Settings(Section)(Key)
            Else
                Return DefaultValue
            End If
        Else
            Return DefaultValue
        End If
    End Function

    ''' <summary>
    ''' The enum member's name is the key text, so GetKey(enumKey.TitleBarText, "") looks up
    ''' "Project"/"TitleBarText"; renaming an enum member orphans values already stored under the
    ''' old name.
    ''' </summary>
    Private Function GetKey(ByVal Section As String, ByVal Key As modSettings.enumKey, _
                            ByVal DefaultValue As String) As String
        Return GetKey(Section, Key.ToString, DefaultValue)
    End Function

    Public Function GetKey(ByVal Key As modSettings.enumKey, ByVal DefaultValue As String) As String
        Return GetKey("Project", Key, DefaultValue)
    End Function

    Public Function GetKey(ByVal Key As String, ByVal DefaultValue As String) As String
        Return GetKey("Project", Key, DefaultValue)
    End Function

    ''' <summary>
    ''' Adds the section on first use and then adds or overwrites the key, so setting a key twice
    ''' keeps only the newer value.
    ''' </summary>
    Private Sub SetKey(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        If Not _Settings.ContainsKey(Section) Then _Settings.Add(Section, New Dictionary(Of String, String))
        If Not _Settings(Section).ContainsKey(Key) Then
            _Settings(Section).Add(Key, Value)
        Else
            _Settings(Section)(Key) = Value
        End If
    End Sub

    Private Sub SetKey(ByVal Section As String, ByVal Key As modSettings.enumKey, ByVal Value As String)
        SetKey(Section, Key.ToString, Value)
    End Sub

    Public Sub SetKey(ByVal Key As modSettings.enumKey, ByVal Value As String)
        SetKey("Project", Key, Value)
    End Sub

    Public Sub SetKey(ByVal Key As String, ByVal Value As String)
        SetKey("Project", Key, Value)
    End Sub

    ''' <summary>
    ''' Removing a key that is absent, or removing from an empty dictionary, does nothing.
    ''' </summary>
    Public Sub RemoveKey(ByVal Key As modSettings.enumKey)
        If _Settings.ContainsKey("Project") Then
            If _Settings("Project").ContainsKey(Key.ToString) Then
                _Settings("Project").Remove(Key.ToString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies every stored setting onto the project, with a default for each one never saved.
    ''' Conversions throw on text they cannot read: Enum.Parse on an unknown name, CBool on text
    ''' that is not a Boolean, and CInt or CType on non-numeric text. Only Val-based values fall
    ''' back to 0 instead of throwing.
    ''' </summary>
    Public Sub GetProjectInfo()
        If Not _Project Is Nothing Then
            If Not _Project.DB Is Nothing Then
                With _Project
                    .TitlebarText = GetKey(modSettings.enumKey.TitleBarText, "")
                    ' ReplaceMyDocs expands a stored "%MyDocuments%" prefix back to the current
                    ' user's My Documents folder.
                    .DesktopGraphicFile = clsProject.ReplaceMyDocs(GetKey(modSettings.enumKey.DesktopGraphic, ""))
                    ' Enum settings stored by name, such as DesktopGraphicOption, are parsed with
                    ' Enum.Parse, which is case-sensitive here. Those stored by number, such as
                    ' DisplayRecordCount, are converted directly. The form must match what
                    ' SetProjectInfo writes.
                    .DesktopGraphicOption = CType([Enum].Parse(GetType(clsProject.enumDesktopGraphicOption), _
                                                               GetKey(modSettings.enumKey.DesktopGraphicOption, "Centered")), clsProject.enumDesktopGraphicOption)
                    .DesktopColorTheme = CType([Enum].Parse(GetType(clsProject.enumDesktopColorTheme), _
                                                            GetKey(modSettings.enumKey.DesktopColorTheme, "None")), clsProject.enumDesktopColorTheme)
                    .WorkingDir = clsProject.ReplaceMyDocs(GetKey(modSettings.enumKey.Path_Working, ""))
                    .MasterDir = clsProject.ReplaceMyDocs(GetKey(modSettings.enumKey.Path_Master, ""))
                    .SupportDir = clsProject.ReplaceMyDocs(GetKey(modSettings.enumKey.Path_Support, ""))
                    .SupportDirProject = clsProject.ReplaceMyDocs(GetKey(modSettings.enumKey.Path_SupportProj, ""))
                    .MasterTableName = GetKey(modSettings.enumKey.MasterTable, "")
                    .DisplayRecordCount = CType(GetKey(modSettings.enumKey.DisplayRecordCount, "1"), clsProject.enumDisplayRecordCount)
                    ' The default is View's number as text, "1", the same form SetProjectInfo
                    ' writes with CInt(...).ToString.
                    .QueryOption = CType(GetKey(modSettings.enumKey.QueryOption, CInt(clsProject.enumQueryOption.View).ToString), clsProject.enumQueryOption)
                    .ExtendedFieldSize = CBool(GetKey(modSettings.enumKey.ExtendedFieldSize, "False"))
                    .AdvancedMenusVisible = CBool(GetKey(modSettings.enumKey.AdvancedMenus, "False"))
                    .IsReadOnly = CBool(GetKey(modSettings.enumKey.IsReadOnly, "False"))
                    .DisplaySeconds = CBool(GetKey(modSettings.enumKey.DisplaySeconds, "False"))
                    .WQXVisible = CBool(GetKey(modSettings.enumKey.WQXVisible, "False"))
                    'GIS Settings
                    .GisQuickList = CBool(GetKey(modSettings.enumKey.Gis_QuickList, "False"))
                    .GisQuickTable = CBool(GetKey(modSettings.enumKey.Gis_QuickTable, "False"))
                    .GisDirectory = GetKey(modSettings.enumKey.Gis_Directory, "")
                    .GisBasemapStations = GetKey(modSettings.enumKey.Gis_BasemapStations, "")
                    .GisBasemapOutput = GetKey(modSettings.enumKey.Gis_BasemapOutput, "")
                    .GisOutputOption = CType([Enum].Parse(GetType(clsProject.enumGisOutputOption), _
                                                          GetKey(modSettings.enumKey.Gis_OutputOption, clsProject.enumGisOutputOption.Points.ToString)), clsProject.enumGisOutputOption)

                    .GisClippingLayerFilename = GetKey(modSettings.enumKey.Gis_ClippingLayerName, "")
                    .GisOutputGridSize = CInt(GetKey(modSettings.enumKey.Gis_OutputGridSize, "100"))
                    .GisNumPoints = CInt(GetKey(modSettings.enumKey.Gis_NumPoints, "5"))
                    .GisRecalcWeights = CBool(GetKey(modSettings.enumKey.Gis_RecalcWeights, "False"))

                    .SQLDir = clsProject.ReplaceMyDocs(GetKey(modSettings.enumKey.Path_SQL, ""))
                    ' With no saved SQL folder and a known data source, SQL Server projects
                    ' default to the working folder, while Excel, Plugin and Conn projects use the
                    ' folder of the data source; for example, "C:\Data\lab.xls" gives "C:\Data".
                    ' Other database types get no default here.
                    If .SQLDir = "" And Not .DB.DataSource = "" Then
                        Select Case .DB.DatabaseType
                            Case clsDB.enumDBType.SQLServer
                                'set the default directory to the working directory
                                .SQLDir = .WorkingDir()
                            Case clsDB.enumDBType.Excel, clsDB.enumDBType.Plugin, clsDB.enumDBType.Conn
                                .SQLDir = Path.GetDirectoryName(.DB.DataSource)
                        End Select
                    End If
                    ' A blank or non-existent folder falls back to "Saved Queries" under
                    ' MyDataPath. If MyDataPath returns "", Path.Combine yields the relative path
                    ' "Saved Queries".
                    If .SQLDir = "" OrElse Not My.Computer.FileSystem.DirectoryExists(.SQLDir) Then .SQLDir = Path.Combine(MyDataPath, "Saved Queries")

                    .RptDir = clsProject.ReplaceMyDocs(GetKey(modSettings.enumKey.Path_Rpt, ""))
                    ' Same default scheme as SQLDir, except that SQL Server gets the working
                    ' folder only when it equals the data source's folder.
                    If .RptDir = "" And Not .DB.DataSource = "" Then
                        Select Case .DB.DatabaseType
                            Case clsDB.enumDBType.SQLServer
                                'We need to check to see if the working directory and the db.datasource are the same, then report directory should be the same
                                If .WorkingDir = Path.GetDirectoryName(.DB.DataSource) Then .RptDir = .WorkingDir
                            Case clsDB.enumDBType.Excel, clsDB.enumDBType.Plugin, clsDB.enumDBType.Conn
                                .RptDir = Path.GetDirectoryName(.DB.DataSource)
                        End Select
                    End If
                    If .RptDir = "" OrElse Not My.Computer.FileSystem.DirectoryExists(.RptDir) Then .RptDir = Path.Combine(MyDataPath, "Saved Reports")

                    .SelectAvailable = CBool(GetKey(modSettings.enumKey.Select_Available, "False"))

                    Select Case .DB.DatabaseType
                        Case clsDB.enumDBType.Excel, clsDB.enumDBType.Plugin, clsDB.enumDBType.Conn
                        Case Else
                    End Select

                    .ReportHeading1 = GetKey(modSettings.enumKey.Rpt_Heading1, "")
                    .ReportHeading2 = GetKey(modSettings.enumKey.Rpt_Heading2, "")
                    ' Val reads the leading number as a Double and gives 0 for non-numeric text,
                    ' so "3" becomes 3 (Normal) and "abc" becomes 0 without an exception.
                    .ReportScaling = CType(Val(GetKey(modSettings.enumKey.Rpt_Scaling, "3")), clsProject.enumReportScaling)
                    .ReportLanguage = CType(Val(GetKey(modSettings.enumKey.Rpt_Language, "0")), clsProject.enumReportLanguage)
                    .CriteriaRegGroup = GetKey(modSettings.enumKey.CriteriaRegGroup, "")
                    .AllowedUsers = GetKey(modSettings.enumKey.AllowedUsers, "")
                    .IncludeInBackup = CBool(GetKey(modSettings.enumKey.AutoBackup, "False"))
                    .AutoBDL = CBool(GetKey(modSettings.enumKey.AutoBDL, "False"))
                    ' The default is the name "PCode", matching SetProjectInfo, which saves
                    ' UnitSource by name.
                    .UnitSource = CType([Enum].Parse(GetType(clsProject.enumUnitSource), _
                                                     GetKey(modSettings.enumKey.UnitSource, clsProject.enumUnitSource.PCode.ToString)), clsProject.enumUnitSource)

                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the WRDB folder under My Documents, creating it if needed, or "" when the Personal
    ''' folder path comes back empty. DoNotVerify returns the path without checking that the folder
    ''' exists.
    ''' </summary>
    Friend Function MyDataPath() As String
        Dim appdatadir As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal, Environment.SpecialFolderOption.DoNotVerify)
        If Not String.IsNullOrEmpty(appdatadir) Then
            appdatadir = Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "WRDB")
            If Not My.Computer.FileSystem.DirectoryExists(appdatadir) Then My.Computer.FileSystem.CreateDirectory(appdatadir)
            Return appdatadir
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Writes every project property back into the dictionary and then persists all of it with
    ''' Save. CheckTable runs first so the table exists and has the expected columns before Save
    ''' deletes and inserts rows. Keys already loaded but not listed here are kept and saved again.
    ''' </summary>
    Public Sub SetProjectInfo()
        With _Project
            CheckTable()
            SetKey(modSettings.enumKey.TitleBarText, .TitlebarText)
            SetKey(modSettings.enumKey.DesktopGraphic, clsProject.ReplaceMyDocs(.DesktopGraphicFile))
            SetKey(modSettings.enumKey.DesktopGraphicOption, .DesktopGraphicOption.ToString)
            SetKey(modSettings.enumKey.DesktopColorTheme, .DesktopColorTheme.ToString)
            SetKey(modSettings.enumKey.Path_Working, clsProject.ReplaceMyDocs(.WorkingDir))
            SetKey(modSettings.enumKey.Path_Master, clsProject.ReplaceMyDocs(.MasterDir))
            SetKey(modSettings.enumKey.Path_Support, clsProject.ReplaceMyDocs(.SupportDir))
            SetKey(modSettings.enumKey.Path_SupportProj, clsProject.ReplaceMyDocs(.SupportDirProject))
            SetKey(modSettings.enumKey.MasterTable, .MasterTableName)
            ' Stored as numbers, unlike the enums above, which are stored by name; GetProjectInfo
            ' reads each one in the same form.
            SetKey(modSettings.enumKey.DisplayRecordCount, CInt(.DisplayRecordCount).ToString)
            SetKey(modSettings.enumKey.QueryOption, CInt(.QueryOption).ToString)
            SetKey(modSettings.enumKey.ExtendedFieldSize, .ExtendedFieldSize.ToString)
            SetKey(modSettings.enumKey.AdvancedMenus, .AdvancedMenusVisible.ToString)
            SetKey(modSettings.enumKey.IsReadOnly, .IsReadOnly.ToString)
            SetKey(modSettings.enumKey.WQXVisible, .WQXVisible.ToString)
            SetKey(modSettings.enumKey.DisplaySeconds, .DisplaySeconds.ToString)
            SetKey(modSettings.enumKey.Path_SQL, clsProject.ReplaceMyDocs(.SQLDir))
            SetKey(modSettings.enumKey.Path_Rpt, clsProject.ReplaceMyDocs(.RptDir))
            SetKey(modSettings.enumKey.Select_Available, .SelectAvailable.ToString)
            'GIS Settings
            SetKey(modSettings.enumKey.Gis_QuickList, .GisQuickList.ToString)
            SetKey(modSettings.enumKey.Gis_QuickTable, .GisQuickTable.ToString)
            SetKey(modSettings.enumKey.Gis_Directory, .GisDirectory)
            SetKey(modSettings.enumKey.Gis_BasemapStations, .GisBasemapStations)
            SetKey(modSettings.enumKey.Gis_BasemapOutput, .GisBasemapOutput)
            SetKey(modSettings.enumKey.Gis_OutputOption, .GisOutputOption.ToString)
            ' Integer.ToString gives the plain digits that CInt reads back in GetProjectInfo; for
            ' example, 100 becomes "100".
            SetKey(modSettings.enumKey.Gis_OutputGridSize, .GisOutputGridSize.ToString)
            SetKey(modSettings.enumKey.Gis_NumPoints, .GisNumPoints.ToString)
            SetKey(modSettings.enumKey.Gis_RecalcWeights, .GisRecalcWeights.ToString)
            SetKey(modSettings.enumKey.Gis_ClippingLayerName, .GisClippingLayerFilename)

            SetKey(modSettings.enumKey.Rpt_Heading1, .ReportHeading1)
            SetKey(modSettings.enumKey.Rpt_Heading2, .ReportHeading2)
            SetKey(modSettings.enumKey.Rpt_Scaling, CInt(.ReportScaling).ToString)
            SetKey(modSettings.enumKey.Rpt_Language, CInt(.ReportLanguage).ToString)
            SetKey(modSettings.enumKey.CriteriaRegGroup, .CriteriaRegGroup)
            SetKey(modSettings.enumKey.AllowedUsers, .AllowedUsers)
            SetKey(modSettings.enumKey.AutoBackup, .IncludeInBackup.ToString)
            SetKey(modSettings.enumKey.AutoBDL, .AutoBDL.ToString)
            SetKey(modSettings.enumKey.UnitSource, .UnitSource.ToString)
            Save()
        End With
    End Sub

    ''' <summary>
    ''' Replaces the table's contents with the dictionary: all rows are deleted and then one row is
    ''' inserted per key, inside one transaction. Any failure rolls back, keeping the previous rows,
    ''' and rethrows. An empty dictionary leaves the table empty.
    ''' </summary>
    Public Sub Save()
        If SettingsIsView = False Then
            With _Project
                Dim tn As Common.DbTransaction = .DB.BeginTransaction
                Try
                    .DB.ExecuteNonQuery(tn, "DELETE FROM {0}", .FullTableName(clsProject.enumTableTypes.Settings))
                    For Each Section As KeyValuePair(Of String, Dictionary(Of String, String)) In _Settings
                        For Each Setting As KeyValuePair(Of String, String) In Section.Value
                            ' Every row is written with section 'Project', the only section the
                            ' constructor loads. Key and value are cut to 255 characters, the
                            ' width of the template's columns, and single quotes are doubled for
                            ' the SQL literal, so it's becomes it''s.
                            .DB.ExecuteNonQuery(tn, "INSERT INTO {0} (SectionName, KeyName, Setting) VALUES ('Project','{1}', '{2}')", _
                                                .FullTableName(clsProject.enumTableTypes.Settings), _
                                                Left(Setting.Key, 255).Replace("'", "''"), _
                                                Left(Setting.Value, 255).Replace("'", "''"))
                        Next
                    Next
                    .DB.EndTransaction(tn, clsDB.enumEndTransaction.Commit)
                Catch ex As Exception
                    .DB.EndTransaction(tn, clsDB.enumEndTransaction.Rollback)
                    ' Throw without an argument rethrows the original exception with its stack
                    ' trace after the rollback.
                    Throw
                End Try
            End With
        End If
    End Sub

End Class

''' <summary>
''' A WRDB project: its entry in the project list, its database and the settings kept in that
''' database.
''' </summary>
Public Class clsProject
    Public Enum enumDesktopGraphicOption
        Centered
    End Enum

    Public Enum enumDesktopColorTheme
        None
    End Enum

    Public Enum enumGisOutputOption
        Points
    End Enum

    Public Enum enumUnitSource
        PCode
    End Enum

    ''' <summary>
    ''' The member names double as the table names through TableName, so renaming a member renames
    ''' the table the code looks for.
    ''' </summary>
    Public Enum enumTableTypes
        Settings
        Working
    End Enum

    Public Enum enumQueryOption
        ''' <summary>
        ''' Explicit numbers matter because QueryOption is saved and reloaded as its integer value.
        ''' </summary>
        Table = 0
        View = 1
        Subselect = 2
    End Enum

    Public Enum enumDisplayRecordCount
        Always = 1
    End Enum

    Public Enum enumReportScaling
        Normal = 3
    End Enum

    Public Enum enumReportLanguage
        English = 0
    End Enum

    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Password As String = ""
    Public Property AllowedUsers As String = ""
    Public Property DB As clsDB
    Public Property TitlebarText As String = ""
    Public Property DesktopGraphicFile As String = ""
    Public Property DesktopGraphicOption As enumDesktopGraphicOption
    Public Property DesktopColorTheme As enumDesktopColorTheme
    Public Property WorkingDir As String = ""
    Public Property MasterDir As String = ""
    Public Property SupportDir As String = ""
    Public Property SupportDirProject As String = ""
    Public Property SQLDir As String = ""
    Public Property RptDir As String = ""
    Public Property MasterTableName As String = ""
    Public Property DisplayRecordCount As enumDisplayRecordCount = enumDisplayRecordCount.Always
    Public Property QueryOption As enumQueryOption = enumQueryOption.View
    Public Property ExtendedFieldSize As Boolean
    Public Property AdvancedMenusVisible As Boolean
    Public Property IsReadOnly As Boolean
    Public Property DisplaySeconds As Boolean
    Public Property WQXVisible As Boolean
    Public Property SelectAvailable As Boolean
    Public Property GisQuickList As Boolean
    Public Property GisQuickTable As Boolean
    Public Property GisDirectory As String = ""
    Public Property GisBasemapStations As String = ""
    Public Property GisBasemapOutput As String = ""
    Public Property GisOutputOption As enumGisOutputOption
    Public Property GisClippingLayerFilename As String = ""
    Public Property GisOutputGridSize As Integer
    Public Property GisNumPoints As Integer
    Public Property GisRecalcWeights As Boolean
    Public Property ReportHeading1 As String = ""
    Public Property ReportHeading2 As String = ""
    Public Property ReportScaling As enumReportScaling = enumReportScaling.Normal
    Public Property ReportLanguage As enumReportLanguage
    Public Property CriteriaRegGroup As String = ""
    Public Property IncludeInBackup As Boolean
    Public Property AutoBDL As Boolean
    Public Property UnitSource As enumUnitSource

    ''' <summary>
    ''' Prefix that stands for the current user's My Documents folder in stored paths.
    ''' </summary>
    Private Const MyDocsMarker As String = "%MyDocuments%"

    ''' <summary>
    ''' One mapping for both directions: a path under the user's My Documents folder gets the
    ''' marker in place of that folder, and a path that begins with the marker gets the folder
    ''' back. Any other text is returned unchanged.
    ''' </summary>
    Public Shared Function ReplaceMyDocs(Path As String) As String
        Dim MyDocs As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        ' Both comparisons ignore case. The marker test comes first, so a stored value is expanded
        ' and never wrapped in the marker again. An empty My Documents path skips the second test,
        ' and otherwise every path would match it.
        If Path.StartsWith(MyDocsMarker, StringComparison.OrdinalIgnoreCase) Then Return MyDocs & Path.Substring(MyDocsMarker.Length)
        If MyDocs <> "" AndAlso Path.StartsWith(MyDocs, StringComparison.OrdinalIgnoreCase) Then Return MyDocsMarker & Path.Substring(MyDocs.Length)
        Return Path
    End Function

    ''' <summary>
    ''' Returns the enum member's name, for example "Settings", without any owner or database
    ''' qualification; FullTableName adds that through DB.
    ''' </summary>
    Public Function TableName(TableType As enumTableTypes) As String
        Return TableType.ToString
    End Function

    Public Function FullTableName(TableType As enumTableTypes) As String
        Return DB.FullTableName(TableName(TableType))
    End Function

    Public Function FullTableName(TableName As String) As String
        Return DB.FullTableName(TableName)
    End Function

    ''' <summary>An empty TableName stands for the table type's own name.</summary>
    Public Function TableExists(TableType As enumTableTypes, TableName As String) As Boolean
        ' TableExists is given the bare table name, while CreateTable passes the fully qualified
        ' name to DB.
        Return DB.TableExists(If(TableName = "", Me.TableName(TableType), TableName))
    End Function

    ''' <summary>An empty TableName stands for the table type's own name.</summary>
    Public Sub CreateTable(TableType As enumTableTypes, TableName As String)
        DB.CreateTable(FullTableName(If(TableName = "", Me.TableName(TableType), TableName)), GetTableTemplate(TableType))
    End Sub

    ''' <summary>With IgnoreErrors, a table that cannot be dropped, such as a missing one, is no error.</summary>
    Public Sub DeleteTable(TableName As String, IgnoreErrors As Boolean)
        Try
            ' The full name is put in brackets by DB.AddBrackets before the DROP. The statement
            ' runs with no transaction.
            DB.ExecuteNonQuery(Nothing, "DROP TABLE " & DB.AddBrackets(FullTableName(TableName)))
        Catch ex As DbSqlException When IgnoreErrors
        End Try
    End Sub

    ''' <summary>True when the user can create and drop a table in the project database.</summary>
    Public Function HasTablePermissions() As Boolean
        Try
            ' Creates a Settings-shaped test table and drops it without ignoring errors, so a
            ' failure in either step, of any exception type, returns False.
            CreateTable(enumTableTypes.Settings, "WRDB_PermissionTest")
            DeleteTable("WRDB_PermissionTest", False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The template of the table type whose table this is; any other table holds data.</summary>
    Public Function GetTableTemplate(TableName As String) As DataTable
        ' Full names are compared without regard to case, so any spelling of the Settings table
        ' gets the settings layout; every other name gets the data layout.
        If String.Equals(FullTableName(TableName), FullTableName(enumTableTypes.Settings), StringComparison.OrdinalIgnoreCase) Then Return GetTableTemplate(enumTableTypes.Settings)
        Return GetTableTemplate(enumTableTypes.Working)
    End Function

    Public Function GetTableTemplate(TableType As enumTableTypes) As DataTable
        ' The DataTable is named after the table type, not after the table it may be used to
        ' create.
        Dim dt As New DataTable(TableName(TableType))
        With dt.Columns
            If TableType = enumTableTypes.Settings Then
                ' Three 255-wide text columns, matching the 255-character cut in Save; the table
                ' has no primary key, so the database itself can hold duplicate keys.
                .Add(NewColumn("SectionName", "Section", GetType(String), 255))
                .Add(NewColumn("KeyName", "Key", GetType(String), 255))
                .Add(NewColumn("Setting", "Setting", GetType(String), 255))
            Else
                ' The columns stand in the order that clsDataTable.InsertRecordFast fills them.
                .Add(NewColumn("RecID", "Record ID", GetType(Integer)))
                .Add(NewColumn("Station_ID", "Station ID", GetType(String), 25))
                .Add(NewColumn("Date_Time", "Date/Time", GetType(Date)))
                .Add(NewColumn("PCode", "PCode", GetType(String), 10))
                .Add(NewColumn("LEW_Pct", "LEW %", GetType(Single)))
                .Add(NewColumn("Depth_M", "Depth (m)", GetType(Single)))
                .Add(NewColumn("Agency", "Agency", GetType(String), 5))
                .Add(NewColumn("CCode", "CCode", GetType(String), 3))
                .Add(NewColumn("LCode", "LCode", GetType(String), 3))
                .Add(NewColumn("SCode", "SCode", GetType(String), 3))
                .Add(NewColumn("QCode", "QCode", GetType(String), 1))
                .Add(NewColumn("RCode", "RCode", GetType(String), 1))
                .Add(NewColumn("Result", "Result", GetType(Single)))
                .Add(NewColumn("Validated", "Validated", GetType(Boolean)))
                .Add(NewColumn("Create_Update", "Created/Updated", GetType(Date)))
                .Add(NewColumn("Owner", "Owner", GetType(String), 3))
                .Add(NewColumn("Track_ID", "Track ID", GetType(Integer)))
                ' RecID is the primary key of the in-memory template, so a DataTable built from it
                ' rejects two rows with the same RecID.
                dt.PrimaryKey = {.Item("RecID")}
            End If
        End With
        Return dt
    End Function
End Class
