' Stand-in for the outside WRDB.IniFile library: clsIniFile reads and writes an ini file by
' handing on to the ini-parser-netstandard package.
Imports IniParser
Imports IniParser.Model

Namespace IniFile
    Public Class clsIniFile
        Private ReadOnly FileName As String
        Private ReadOnly Parser As New FileIniDataParser
        Private ReadOnly Data As IniData

        ''' <summary>A missing file reads as empty; Save creates it.</summary>
        Public Sub New(FileName As String, CreateIfMissing As Boolean)
            Me.FileName = FileName
            Data = If(IO.File.Exists(FileName), Parser.ReadFile(FileName, Text.Encoding.UTF8), New IniData)
        End Sub

        Public Function GetKeyText(Section As String, Key As String, Optional DefaultText As String = "") As String
            Dim Keys As KeyDataCollection = Data.Sections(Section)
            If Keys Is Nothing OrElse Not Keys.ContainsKey(Key) Then Return DefaultText
            Return Keys(Key)
        End Function

        ''' <summary>Mode "alwayscreate" adds a missing section or key; otherwise only an existing key changes.</summary>
        Public Sub SetKeyText(Section As String, Key As String, Value As String, Mode As String)
            If Mode = "alwayscreate" Then Data.Sections.AddSection(Section)
            Dim Keys As KeyDataCollection = Data.Sections(Section)
            If Keys IsNot Nothing AndAlso (Mode = "alwayscreate" OrElse Keys.ContainsKey(Key)) Then Keys(Key) = Value
        End Sub

        Public Function GetSectionNames() As String()
            Return Data.Sections.Select(Function(s) s.SectionName).ToArray
        End Function

        ''' <summary>Returns a copy, so callers may delete keys while they loop over it.</summary>
        Public Function GetKeyNames(Section As String) As String()
            Dim Keys As KeyDataCollection = Data.Sections(Section)
            If Keys Is Nothing Then Return New String() {}
            Return Keys.Select(Function(k) k.KeyName).ToArray
        End Function

        Public Sub DeleteKey(Key As String, Section As String)
            If Data.Sections.ContainsSection(Section) Then Data.Sections(Section).RemoveKey(Key)
        End Sub

        Public Function DeleteSection(Section As String) As Boolean
            Return Data.Sections.RemoveSection(Section)
        End Function

        Public Function RenameSection(OldName As String, NewName As String) As Boolean
            If Not Data.Sections.ContainsSection(OldName) OrElse Not Data.Sections.AddSection(NewName) Then Return False
            Data.Sections(NewName).Merge(Data.Sections(OldName))
            Return Data.Sections.RemoveSection(OldName)
        End Function

        ''' <summary>An empty FileName saves to the file this object was opened from.</summary>
        Public Sub Save(FileName As String)
            Parser.WriteFile(If(FileName = "", Me.FileName, FileName), Data, New Text.UTF8Encoding(False))
        End Sub
    End Class
End Namespace
