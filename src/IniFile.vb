''' <summary>
''' Reads and writes one INI file by Windows rules: a missing file, section or key gives the
''' default, names ignore case, and writing creates the file and section and sets only that key,
''' or removes it when the value is Nothing.
''' </summary>
Public Class IniFile
    Private m_Path As String = ""
    Private m_Parser As New IniParser.FileIniDataParser

    Public Sub New(ByVal Path As String)
        m_Path = Path
        m_Parser.Parser.Configuration.CaseInsensitive = True
        m_Parser.Parser.Configuration.AssigmentSpacer = ""
    End Sub

    Private Function ReadData() As IniParser.Model.IniData
        If IO.File.Exists(m_Path) Then Return m_Parser.ReadFile(m_Path, System.Text.Encoding.GetEncoding(1252))
        Return m_Parser.Parser.Parse("")
    End Function

    Public Function GetString(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim Data As IniParser.Model.IniData = ReadData()
        If Data.Sections.ContainsSection(Section) Then
            If Data(Section).ContainsKey(Key) Then Return Data(Section)(Key)
        End If
        Return DefaultValue
    End Function

    Public Sub WriteString(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        Dim Data As IniParser.Model.IniData = ReadData()
        If Value Is Nothing Then Data(Section).RemoveKey(Key) Else Data(Section)(Key) = Value
        m_Parser.WriteFile(m_Path, Data, System.Text.Encoding.GetEncoding(1252))
    End Sub

    ''' <summary>
    ''' A value that is not a whole number gives the default.
    ''' </summary>
    Public Function GetInteger(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Integer) As Integer
        Dim Value As Integer
        If Integer.TryParse(GetString(Section, Key, ""), Value) Then Return Value
        Return DefaultValue
    End Function

    Public Sub WriteInteger(ByVal Section As String, ByVal Key As String, ByVal Value As Integer)
        WriteString(Section, Key, CStr(Value))
    End Sub
End Class
