Imports Xunit

Public Class ApplicationSettingsTests
    <Fact>
    Public Sub SettingsUserAndEditTimeGoToTheRegistry()
        ' The two-argument forms use a default section and the three-argument forms a named one;
        ' an absent section gives back the default passed in.
        clsApplicationSettings.SetKey(enumKey.GridFontName, "Arial")
        Assert.Equal("Arial", clsApplicationSettings.GetKey(enumKey.GridFontName, ""))
        clsApplicationSettings.SetKey("Tests", enumKey.GridFontSize, "9")
        Assert.Equal("9", clsApplicationSettings.GetKey("Tests", enumKey.GridFontSize, ""))
        Assert.Equal("none", clsApplicationSettings.GetKey("NoSuchSection", enumKey.GridFontSize, "none"))

        ' The test expects the name to be upper-cased and cut to three characters ("abcd" reads
        ' back as "ABC"), both through the property and in the stored key.
        clsApplicationSettings.UserName = "abcd"
        Assert.Equal("ABC", clsApplicationSettings.UserName)
        Assert.Equal("ABC", clsApplicationSettings.GetKey(enumKey.UserName, ""))
        Assert.Equal(Environment.UserName, clsApplicationSettings.LoginName)

        clsApplicationSettings.ResetEditTime()
        ' The stored edit time must parse with the invariant culture, and the test expects it
        ' within the last minute.
        Dim stored As Date = Date.Parse(clsApplicationSettings.GetKey(enumKey.LastEditTime, ""), Globalization.CultureInfo.InvariantCulture)
        Assert.InRange((Now - stored).TotalSeconds, 0, 60)
    End Sub

    <Fact>
    Public Sub WorkspaceFolderAndName()
        Dim dir As String = NewWorkspace()
        Assert.Equal(dir, clsApplicationSettings.AppDataPath)
        clsApplicationSettings.WorkspaceName = "Lakes"
        Assert.Equal("Lakes", clsApplicationSettings.WorkspaceName)

        ' A saved workspace folder that no longer exists leaves no valid workspace.
        Dim saved As String = GetSetting("WRDB6", "General", "AppDataPath", "")
        Try
            clsApplicationSettings.SetTempAppDataPath("")
            clsApplicationSettings.AppDataPath = IO.Path.Combine(dir, "gone")
            Assert.False(clsApplicationSettings.IsAppDataPathValid)
            Assert.Equal("Undefined Project Workspace", clsApplicationSettings.WorkspaceName)
        Finally
            ' GetSetting and SaveSetting use the Visual Basic registry store, so this puts back
            ' the value that the assignment above may have changed, even when an assertion fails.
            SaveSetting("WRDB6", "General", "AppDataPath", saved)
        End Try
    End Sub
End Class
