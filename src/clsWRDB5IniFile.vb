Imports WRDB.IniFile

''' <summary>
''' Reads the older settings file WRDB.ini: an [Application] section with the App* keys, one
''' section per project with the project keys, and possibly [ExternalConnections]. Keys stand
''' under their enumKey names.
''' </summary>
Public Class clsWRDB5IniFile
    ''' <summary>
    ''' Application names the literal section "Application", while Project names no section of its
    ''' own: GetKey reads Project keys from the section last given to SetProjectName.
    ''' </summary>
    Public Enum enumSection
        Application
        Project
    End Enum

    ''' <summary>
    ''' Keys are looked up by their member names through ToString, so renaming a member changes
    ''' which key in WRDB.ini is read.
    ''' </summary>
    Public Enum enumKey
        AppShowStartup
        AppShowNewProject
        AppShowGettingStarted
        AppCheckUpdates
        AppUpdateLocation
        AppExpertMode
        AppPromptJournal
        AppUserName
        AppPrintMarginsLeft
        AppPrintMarginsRight
        AppPrintMarginsTop
        AppPrintMarginsBottom
        AppGridFontName
        AppGridFontSize
        AppSQLServerURL
        AppSQLReportPath
        AppSQLUserName
        AppSQLPassword
        AppSQLTimeout
        AppSQLReports
        AppRptHeading1
        AppRptHeading2
        AppRptLanguage
        AppRptScaling

        Description
        DatabaseType
        DataSource
        DatabaseName
        DbUserName
        DbPassword
        Timeout
        AdvancedMenus
        TitleBarText
        DesktopGraphic
        DesktopGraphicOption
        DesktopColorTheme
        Path_Working
        Path_Master
        Path_Support
        Path_SupportProj
        MasterTable
        QueryOption
        IsReadOnly
        WQXVisible
        Path_SQL
        Path_Rpt
        Select_Available
        GisQuickList
        GisQuickTable
        GisDirectory
        GisBasemapStations
        GisBasemapOutput
    End Enum

    ''' <summary>
    ''' Evaluated once, when the object is built, from the AppDataPath of that moment; a later
    ''' change of workspace does not move an existing instance to the new file.
    ''' </summary>
    Public ReadOnly FileName As String = IO.Path.Combine(clsApplicationSettings.AppDataPath, "WRDB.ini")
    ''' <summary>
    ''' Field initializers run in order, so FileName is already set when this line opens the file.
    ''' </summary>
    Private ReadOnly Ini As New clsIniFile(FileName, True)
    ''' <summary>
    ''' Stays empty until SetProjectName is called, so Project reads before that look in a section
    ''' named by the empty string.
    ''' </summary>
    Private ProjectName As String = ""

    ''' <summary>Every section but Application.</summary>
    Public Function GetProjectNames() As List(Of String)
        ' Only the Application section is left out, so an [ExternalConnections] section, when
        ' present, is returned as if it were a project name.
        Return Ini.GetSectionNames.Where(Function(s) s <> enumSection.Application.ToString).ToList
    End Function

    ''' <summary>Names the section that later Project reads use.</summary>
    Public Sub SetProjectName(Name As String)
        ProjectName = Name
    End Sub

    Public Function GetKey(Section As enumSection, Key As enumKey, DefaultValue As String) As String
        ' Any enumSection other than Application reads from ProjectName.
        Return Ini.GetKeyText(If(Section = enumSection.Application, Section.ToString, ProjectName), Key.ToString, DefaultValue)
    End Function
End Class
