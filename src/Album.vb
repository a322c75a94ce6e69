''' <summary>
''' One playlist (or a grouping of tracks by album, artist or genre) and its tracks.
''' </summary>
Public Class Album
    ''' <summary>
    ''' Handed to every Track and WinPlaylist that ReadTracks creates.
    ''' </summary>
    Private m_BassStartupPath As String = ""
    Private m_Name As String = ""
    Private m_Artist As String = ""
    Private m_AlbumGenre As String = ""
    Private m_AlbumYear As String = ""
    Private m_ArtLocation As String = ""
    ''' <summary>
    ''' Given to each Track read from an .m3u.
    ''' </summary>
    Private m_AlbumKey As String = ""
    Private m_Album_PBXLocation As String = ""
    Private m_PlayListLocation As String = ""
    Private m_Pattern As String = ""
    Private m_AlbumPosition As Integer = 0
    ''' <summary>
    ''' Overwritten by ReadTracks with the number of tracks it read.
    ''' </summary>
    Private m_AlbumTracks As Integer = 0
    ''' <summary>
    ''' ReadTracks replaces this with a new collection, so a TrackCollection obtained from Tracks
    ''' earlier stops reflecting the album.
    ''' </summary>
    Private m_Tracks As New TrackCollection

    Public Sub New(ByVal BassStartupPath As String)
        m_BassStartupPath = BassStartupPath
    End Sub

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Artist() As String
        Get
            Return m_Artist
        End Get
        Set(ByVal Value As String)
            m_Artist = Value
        End Set
    End Property

    Public Property AlbumGenre() As String
        Get
            Return m_AlbumGenre
        End Get
        Set(ByVal Value As String)
            m_AlbumGenre = Value
        End Set
    End Property

    Public Property AlbumYear() As String
        Get
            Return m_AlbumYear
        End Get
        Set(ByVal Value As String)
            m_AlbumYear = Value
        End Set
    End Property

    Public Property ArtLocation() As String
        Get
            Return m_ArtLocation
        End Get
        Set(ByVal Value As String)
            m_ArtLocation = Value
        End Set
    End Property

    Public Property AlbumKey() As String
        Get
            Return m_AlbumKey
        End Get
        Set(ByVal Value As String)
            m_AlbumKey = Value
        End Set
    End Property

    Public Property Album_PBXLocation() As String
        Get
            Return m_Album_PBXLocation
        End Get
        Set(ByVal Value As String)
            m_Album_PBXLocation = Value
        End Set
    End Property

    Public Property PlayListLocation() As String
        Get
            Return m_PlayListLocation
        End Get
        Set(ByVal Value As String)
            m_PlayListLocation = Value
        End Set
    End Property

    Public Property Pattern() As String
        Get
            Return m_Pattern
        End Get
        Set(ByVal Value As String)
            m_Pattern = Value
        End Set
    End Property

    Public Property AlbumPosition() As Integer
        Get
            Return m_AlbumPosition
        End Get
        Set(ByVal Value As Integer)
            m_AlbumPosition = Value
        End Set
    End Property

    Public Property AlbumTracks() As Integer
        Get
            Return m_AlbumTracks
        End Get
        Set(ByVal Value As Integer)
            m_AlbumTracks = Value
        End Set
    End Property

    Public ReadOnly Property Tracks() As TrackCollection
        Get
            Return m_Tracks
        End Get
    End Property

    ''' <summary>
    ''' Reads the playlist at PlayListLocation into a fresh Tracks and sets AlbumTracks to their
    ''' count. A .wpl goes through WinPlaylist; an .m3u gives a track a line, "#" lines skipped,
    ''' with /dos/data/ standing for the root of the drive the playlist is on (its first three
    ''' characters). UseTagInfo has the tags read where the file exists; a track whose tags can't
    ''' be read is kept under its file name.
    ''' </summary>
    Public Sub ReadTracks(ByVal Pattern As String, Optional ByVal UseTagInfo As Boolean = True)
        ' The extension test ignores case; any other extension, not only .m3u, is read as one path
        ' per line.
        If m_PlayListLocation.ToLower.EndsWith(".wpl") Then
            m_Tracks = New WinPlaylist(m_BassStartupPath).GetTrackInfo(Me, UseTagInfo)
        Else
            m_Tracks = New TrackCollection
            ' Needs a path of at least three characters: "E:\Lists\1.m3u" gives "E:\", while a
            ' shorter path throws ArgumentOutOfRangeException.
            Dim DriveRoot As String = m_PlayListLocation.Substring(0, 3)
            ' The whole file is read at once in the system's default encoding and each line is
            ' trimmed, so leading or trailing spaces in a path are lost.
            For Each Line As String In IO.File.ReadAllLines(m_PlayListLocation, System.Text.Encoding.Default)
                Line = Line.Trim
                ' Blank lines and comment lines such as "#EXTM3U" or "#EXTINF:..." give no track.
                If Line <> "" And Not Line.StartsWith("#") Then
                    Dim NewTrack As New Track(m_BassStartupPath, m_AlbumKey)
                    NewTrack.RelativeLocation = Line
                    ' The prefix test is case-sensitive; "/dos/data/" is 10 characters, so for a
                    ' playlist on E: the line "/dos/data/Media_Rock/01.mp3" becomes
                    ' "E:\Media_Rock\01.mp3".
                    If Line.StartsWith("/dos/data/") Then
                        NewTrack.TrackDMSLocation = DriveRoot & Line.Substring(10).Replace("/", "\")
                    Else
                        ' Any other line keeps its form with slashes turned to backslashes; a
                        ' relative path is then checked by File.Exists against the process's
                        ' current directory.
                        NewTrack.TrackDMSLocation = Line.Replace("/", "\")
                    End If
                    ' Everything after the last backslash; with no backslash LastIndexOf gives -1
                    ' and the whole location becomes the file name.
                    NewTrack.FileName = NewTrack.TrackDMSLocation.Substring(NewTrack.TrackDMSLocation.LastIndexOf("\") + 1)
                    If Not IO.File.Exists(NewTrack.TrackDMSLocation) Then
                        ' A missing file is still added, under this placeholder title, with the
                        ' artist left empty.
                        NewTrack.TrackTitle = "<Track: " & NewTrack.FileName & " is missing!>"
                    ElseIf UseTagInfo Then
                        Try
                            NewTrack.ReadTags(False)
                        Catch
                            NewTrack.TrackTitle = NewTrack.FileName
                            NewTrack.TrackArtist = "<Unknown>"
                        End Try
                    Else
                        NewTrack.TrackTitle = NewTrack.FileName
                        NewTrack.TrackArtist = "<Unknown>"
                    End If
                    ' Keyed by title; TrackCollection allows equal keys, so two tracks with the
                    ' same title are both kept.
                    m_Tracks.Add(NewTrack, NewTrack.TrackTitle)
                End If
            Next
        End If
        ' Runs after both branches: positions are numbered 1 to n in collection order, so three
        ' tracks get 1, 2 and 3 and AlbumTracks becomes 3.
        m_AlbumTracks = 0
        For Each PlaylistTrack As Track In m_Tracks
            m_AlbumTracks += 1
            PlaylistTrack.TrackPosition = m_AlbumTracks
        Next
    End Sub
End Class
