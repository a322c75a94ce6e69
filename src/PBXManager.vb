''' <summary>
''' Reads a profile's compiled playlists (.pbx) through the .m3u of the same number beside each.
''' </summary>
Public Class PBXManager
    Private m_BassStartupPath As String = ""

    Public Sub New(ByVal BassStartupPath As String)
        m_BassStartupPath = BassStartupPath
    End Sub

    ''' <summary>
    ''' Returns Nothing when the .pbx is not there. Otherwise the album's tracks are read from the
    ''' .m3u beside it; its name stays empty, since no field is taken from the .pbx.
    ''' </summary>
    Public Function GetAlbumInfo(ByVal ProfilePBXPath As String, ByVal PBXName As String, ByVal DMSDrive As System.IO.DriveInfo, ByVal UseTagInfo As Boolean) As Album
        Dim PBXFile As String = ProfilePBXPath & "\" & PBXName
        If Not IO.File.Exists(PBXFile) Then Return Nothing
        Dim PBXAlbum As New Album(m_BassStartupPath)
        PBXAlbum.PlayListLocation = IO.Path.ChangeExtension(PBXFile, ".m3u")
        PBXAlbum.ReadTracks("", UseTagInfo)
        Return PBXAlbum
    End Function
End Class
