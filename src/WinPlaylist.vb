''' <summary>
''' Reads Windows Media playlist text: a &lt;title&gt; line holds the album name and each &lt;media
''' src=...&gt; line is one track.
''' </summary>
Public Class WinPlaylist
    'Note: The routines contained in this class are not foolproof
    'may need to be modified to take advantage of new windows playlist features such as auto-rating and
    'play-counters.  Its not a high priority right now so it shouldn't hinder the functioning of the software
    'for now.
    'In a nutshell, the windows playlist is comprised of a header describing the album name (you could call
    'this a collection or album or play-list name.. in essence its a play-list).  The remaining part of the
    'play-list is made up of relative or absolute media file paths.

    Public Function GetAlbumInfo(ByVal MediaPlaylist As String) As Album
        'Essentially get information about 1 album in the media library
        'Get the playlist header and name
        Dim bufferString As String
        Dim split() As String
        bufferString = GetPlayListText(MediaPlaylist)
        ' Passing vbCrLf where a Char is expected uses only its first character. Lines are
        ' therefore split on CR, and each piece after the first keeps a leading LF, which Trim
        ' removes here.
        split = bufferString.Split(vbCrLf)
        Dim playlistAlbum As New Album(m_BassStartupPath)
        Dim currentelem As Integer = -1
        Dim currentTrack As Integer = 0
        For currentelem = split.GetLowerBound(0) To split.GetUpperBound(0)
            If split(currentelem).Trim > "" Then
                ' The last <title> line wins. The tags must be on the same line as the name.
                If split(currentelem).Trim.StartsWith("<title>", StringComparison.OrdinalIgnoreCase) Then
                    split(currentelem) = System.Text.RegularExpressions.Regex.Replace(split(currentelem), "<title>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    split(currentelem) = System.Text.RegularExpressions.Regex.Replace(split(currentelem), "</title>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    playlistAlbum.Name = split(currentelem).Trim
                ElseIf split(currentelem).Trim.StartsWith("<media src") Then
                    currentTrack += 1
                End If
            End If
        Next
        playlistAlbum.AlbumTracks = currentTrack
        Return playlistAlbum
    End Function
    Public Function GetTrackInfo(ByVal CurrentAlbum As Album, ByVal bUseID3Info As Boolean) As TrackCollection
        Dim bufferString As String
        Dim split() As String
        bufferString = GetPlayListText(CurrentAlbum.PlayListLocation)
        split = bufferString.Split(vbCrLf)
        Dim currentelem As Integer = -1, currentTrack As Integer = 0
        Dim filepath As String
        Dim mediaFolder As String
        Dim finfo As IO.FileInfo
        Dim temptrack As Track
        Dim artistname As String
        Dim trackCollection As New TrackCollection
        Dim isUnknown As Boolean
        Dim mediaFileName As String
        Dim dirBase As String
        Dim mediaDirectory As IO.DirectoryInfo
        ' Relative media paths are resolved from the folder part of AlbumKey. An AlbumKey without
        ' "\" throws here.
        dirBase = CurrentAlbum.AlbumKey.Substring(0, CurrentAlbum.AlbumKey.LastIndexOf("\"))
        For currentelem = split.GetLowerBound(0) To split.GetUpperBound(0)
            ' Removes the LF left behind by splitting on CR only.
            split(currentelem) = split(currentelem).Replace(vbLf, "")
            If split(currentelem).Trim > "" Then
                If split(currentelem).Trim.StartsWith("<media src") Then
                    split(currentelem) = split(currentelem).Replace("<media src=", "")
                    'in media library there is a mix of speech text generated files as well as mp3 files and
                    'both of them can be considered as tracks for the album. in order to avoid "prompts" to
                    'appear in album and track info, some additional logic needs to be added here to remove
                    'any references to tts files
                    If split(currentelem).LastIndexOf("tid=") > -1 Then
                        split(currentelem) = split(currentelem).Substring(0, split(currentelem).LastIndexOf("tid="))
                    Else
                        split(currentelem) = split(currentelem).Substring(0, split(currentelem).LastIndexOf("/"))
                    End If
                    split(currentelem) = split(currentelem).Replace("""", "").Trim
                    
                    ' Both parts need a "\", so a bare file name is taken from the playlist's own
                    ' folder. For example, "..\Music\a.mp3" gives "\a.mp3" and "..\Music".
                    If split(currentelem).IndexOf("\") = -1 Then split(currentelem) = ".\" & split(currentelem)
                    mediaFileName = split(currentelem).Substring(split(currentelem).LastIndexOf("\"))
                    mediaFolder = split(currentelem).Substring(0, split(currentelem).LastIndexOf("\")).Trim
                    ' DirectoryInfo resolves "..", so with dirBase D:\Lib\Lists the path becomes
                    ' D:\Lib\Music\a.mp3. An absolute folder such as E:\Music is taken as it is.
                    mediaDirectory = New IO.DirectoryInfo(IO.Path.Combine(dirBase, mediaFolder))
                    filepath = mediaDirectory.FullName & mediaFileName
                    finfo = New IO.FileInfo(filepath)
                    temptrack = New Track(m_BassStartupPath, CurrentAlbum.AlbumKey)
                    isUnknown = False
                    artistname = ""
                    temptrack.FileName = finfo.Name
                    temptrack.TrackDMSLocation = filepath
                    If IO.File.Exists(filepath) And bUseID3Info Then
                        Try
                            ' A tag-read failure does not drop the track; it is still added below.
                            temptrack.ReadTags(False)
                        Catch ex As Exception
                            isUnknown = True
                        End Try
                    ElseIf IO.File.Exists(filepath) Then
                        temptrack.TrackTitle = temptrack.FileName
                        temptrack.TrackArtist = "<Unknown>"
                    ElseIf Not IO.File.Exists(filepath) Then
                        ' Missing files are still listed under a placeholder title, so the list
                        ' length matches GetAlbumInfo's count.
                        temptrack.TrackTitle = "<Track: " & temptrack.FileName & " is missing!>"
                        temptrack.TrackArtist = ""
                    End If
                    If isUnknown Then temptrack.TrackTitle = temptrack.FileName : temptrack.TrackArtist = "<Unknown>"
                    trackCollection.Add(temptrack, temptrack.TrackTitle)
                End If
            End If
        Next
        Return trackCollection
    End Function
    ''' <summary>
    ''' Reads the whole file at once. An open or read error reaches the caller, because neither
    ''' public function catches it.
    ''' </summary>
    Private Function GetPlayListText(ByVal SourceFile As String) As String
        'This should simply open the windows playlist file and return its text containing all
        'play list items (including the album name).

        Dim tr As IO.TextReader
        tr = IO.File.OpenText(SourceFile)
        Dim filetext As String
        filetext = tr.ReadToEnd
        tr.Close()
        Return filetext
    End Function
    Private m_BassStartupPath As String = ""
    ''' <summary>
    ''' This path is handed to every Album and Track the class creates.
    ''' </summary>
    Public Sub New(ByVal BassStartupPath As String)
        m_BassStartupPath = BassStartupPath
    End Sub
End Class
