''' <summary>
''' Defines the keys that name stored settings and the sections those settings can belong to, and
''' turns a section into its text name. Holds no state; SectionName is the only code, and it maps a
''' section to its name.
''' </summary>
Public Module modSettings

    ''' <summary>
    ''' No member has an explicit value, so each takes the next integer from 0: LastProjectName is 0
    ''' and LastQueryProject is 1. Inserting or reordering a member changes the number of every
    ''' member after it, while the names stay the same.
    ''' </summary>
    Enum enumKey
        LastProjectName
        LastQueryProject
        LastQueryTable
        LastQueryTime
        LastQuerySQL
        LastQueryRecords
        LastQueryOption
        LastEditTime

        UserName
        LoginName
        ExpertMode
        ShowStartup
        ShowNewProject
        ShowGettingStarted
        CheckUpdates
        UpdateLocation
        PromptJournal
        PrintMarginsLeft
        PrintMarginsRight
        PrintMarginsTop
        PrintMarginsBottom
        GridFontName
        GridFontSize
        Gis_DownloadPrompt

        IsRegistered
        DatabaseType
        DataSource
        DatabaseName
        DbUserName
        DbPassword
        Password
        Description
        TitleBarText
        DesktopGraphic
        DesktopGraphicOption
        DesktopColorTheme

        MasterTable
        Path_Master
        Path_Support
        Path_SupportProj
        Path_Working
        Path_Archive
        Path_BulkInsert
        Path_SQL
        Path_Rpt
        Path_RScript
        Path_RBinary
        Path_RStudio
        RDataFrameFormat
        RunWithRStudio

        Select_Available
        ExportPath
        ExportFormat

        Rpt_Heading1
        Rpt_Heading2
        Rpt_Scaling
        Rpt_Language
        Rpt_OutputTo
        Rpt_Comments
        Rpt_DateTimeRCode
        Rpt_DateTimeDate
        Rpt_DateTimeHighlight
        Rpt_Compatibility

        CriteriaRegGroup
        AllowedUsers
        ShowTablesOnly
        Timeout
        DisplayRecordCount
        QueryOption
        ExtendedFieldSize
        AdvancedMenus
        IsReadOnly
        WQXVisible
        AutoBackup
        AutoBDL
        DisplaySeconds
        UnitSource

        Gis_QuickList
        Gis_QuickTable
        Gis_Directory
        Gis_BasemapStations
        Gis_BasemapOutput
        Gis_ClippingLayerName
        Gis_OutputOption
        Gis_OutputGridSize
        Gis_NumPoints
        Gis_RecalcWeights

        SQL_ServerURL
        SQL_UserName
        SQL_Password
        SQL_ReportPath
        SQL_ReportDir
        SQL_Timeout
        SQL_Reports
        SQL_NumReports
        SQL_Report_
    End Enum

    ''' <summary>
    ''' The same implicit numbering applies here, so Application is 0 and Workspace is 3.
    ''' </summary>
    Friend Enum enumSection
        Application
        Project
        ExternalConnection
        Workspace
    End Enum

    ''' <summary>
    ''' Uses Select Case to map a section to its name. Project gives an empty string, not a name. An
    ''' integer outside 0 to 3, such as 7 converted to enumSection, matches no case and returns
    ''' "Unknown".
    ''' </summary>
    Friend Function SectionName(ByVal SectionType As enumSection) As String
        Select Case SectionType
            Case modSettings.enumSection.Application : Return "Settings"
            Case modSettings.enumSection.Project : Return ""
            Case modSettings.enumSection.ExternalConnection : Return "ExternalConnections"
            Case modSettings.enumSection.Workspace : Return "Workspace_Info"
            Case Else : Return "Unknown"
        End Select
    End Function

End Module
