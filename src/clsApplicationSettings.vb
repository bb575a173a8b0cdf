' Keeps application settings in the per-user VB settings store under REGAPP and locates the
' workspace folder that holds WRDB6.ini. Key accessors turn enum members into key names, so
' renaming an enum member orphans its stored value. AppDataPath decides the folder, and
' WorkspaceName and IsAppDataPathValid both go through it, so reading either may write the stored
' path or create a folder.
Imports WRDB.IniFile

Public Class clsApplicationSettings

    ''' <summary>
    ''' In-memory override set by SetTempAppDataPath; it lasts only for this process and is never
    ''' persisted.
    ''' </summary>
    Private Shared _AppDataPath As String = Nothing
    Private Shared _UserName As String = ""
    Private _LoginName As String = ""

    Public Shared Sub SetKey(ByVal Key As modSettings.enumKey, ByVal KeyText As String)
        SaveSetting(REGAPP, "Settings", Key.ToString(), KeyText)
    End Sub

    Public Shared Function GetKey(ByVal Key As modSettings.enumKey, ByVal DefaultKeyText As String) As String
        Return GetSetting(REGAPP, "Settings", Key.ToString(), DefaultKeyText)
    End Function

    Public Shared Sub SetKey(ByVal Section As String, ByVal Key As modSettings.enumKey, ByVal KeyText As String)
        SaveSetting(REGAPP, Section, Key.ToString(), KeyText)
    End Sub

    Public Shared Function GetKey(ByVal Section As String, ByVal Key As modSettings.enumKey, ByVal DefaultKeyText As String) As String
        Return GetSetting(REGAPP, Section, Key.ToString(), DefaultKeyText)
    End Function

    ''' <summary>
    ''' Only false when a stored path names a missing folder, because the getter can otherwise
    ''' create a folder or throw.
    ''' </summary>
    Public Shared Function IsAppDataPathValid() As Boolean
        Return (AppDataPath <> "")
    End Function

    Public Shared Property AppDataPath() As String
        Get
            ' While the override is set, values written through the setter are stored but not
            ' returned.
            If Not String.IsNullOrEmpty(_AppDataPath) Then Return _AppDataPath 'Temporary workspace
            Dim MyPath As String = GetSetting(REGAPP, "General", "AppDataPath", "")
            If Not String.IsNullOrEmpty(MyPath.Trim) Then
                If My.Computer.FileSystem.DirectoryExists(MyPath) Then
                    Return MyPath
                Else
                    Return ""
                End If
            End If
            ' An ini beside the executable marks a portable install, and that folder is
            ' remembered.
            If My.Computer.FileSystem.FileExists(IO.Path.Combine(My.Application.Info.DirectoryPath, "WRDB6.ini")) Then
                SaveSetting(REGAPP, "General", "AppDataPath", My.Application.Info.DirectoryPath)
                Return My.Application.Info.DirectoryPath
            End If
            'As last resort:  The WRDB folder in the user's My Documents folder
            If Not String.IsNullOrEmpty(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments, Environment.SpecialFolderOption.DoNotVerify)) Then
                MyPath = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "WRDB")
                If Not My.Computer.FileSystem.DirectoryExists(MyPath) Then My.Computer.FileSystem.CreateDirectory(MyPath)
                SaveSetting(REGAPP, "General", "AppDataPath", MyPath)
                Return MyPath
            End If
            Throw New IO.DirectoryNotFoundException("Could not find 'My Documents' folder.")
        End Get
        Set(ByVal value As String)
            SaveSetting(REGAPP, "General", "AppDataPath", value)
        End Set
    End Property

    Public Shared Sub SetTempAppDataPath(ByVal Path As String)
        _AppDataPath = Path
    End Sub
    Public Shared Property UserName() As String
        Get
            ' An empty result is not cached, so an unset name is re-read on every call.
            If _UserName = "" Then
                ' Only three uppercase letters are kept, e.g. "jsmith" becomes "JSM".
                _UserName = Left(GetKey(modSettings.enumKey.UserName, ""), 3).ToUpper
            End If
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = Left(value.ToUpper, 3)
            SetKey(modSettings.enumKey.UserName, _UserName)
            ' Records which Windows account set the initials.
            LoginName = Environment.UserName
        End Set
    End Property
    Public Shared Property LoginName() As String
        Get
            Return GetKey(modSettings.enumKey.LoginName, "")
        End Get
        Set(ByVal value As String)
            SetKey(modSettings.enumKey.LoginName, value)
        End Set

    End Property
    Public Shared Sub ResetEditTime()
        ' The invariant culture keeps the stored text the same whatever the user's regional
        ' settings.
        SetKey(modSettings.enumKey.LastEditTime, Now.ToString(Globalization.CultureInfo.InvariantCulture.DateTimeFormat))
    End Sub
    Public Shared Property WorkspaceName() As String
        Get
            ' Avoids building an ini path from an empty folder.
            If AppDataPath = "" Then Return "Undefined Project Workspace"
            Dim Ini As clsIniFile = New clsIniFile(IO.Path.Combine(AppDataPath, "WRDB6.ini"), True)
            Return Ini.GetKeyText(modSettings.SectionName(modSettings.enumSection.Workspace), "Name", "WRDB Project Workspace")
        End Get
        Set(ByVal value As String)
            ' Unlike the getter, this does not check for an empty AppDataPath first.
            Dim Ini As clsIniFile = New clsIniFile(IO.Path.Combine(AppDataPath, "WRDB6.ini"), True)
            Ini.SetKeyText(modSettings.SectionName(modSettings.enumSection.Workspace), "Name", value, "alwayscreate")
            Ini.Save("")
        End Set
    End Property

End Class
