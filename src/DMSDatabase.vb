' Builds the binary track and browse databases for a DMS folder from a list of playlists, and
' makes spoken announcement files for track titles and group names. BuildDMSDatabases stores the
' paths, progress controls and speech settings in fields, then WriteTrackIndexes runs the rest in
' order. It reads each playlist's tracks and calls WriteTracksDB, which writes tracks.db, fills
' the album, artist and genre groupings and writes their index files. It then writes tracks.idx
' from the offsets WriteTracksDB returns, and WriteTracksDat finally maps every track into those
' groupings. Group numbers are 1-based positions in each SortedList's value order, and the writers
' and the lookup all count them the same way.
Imports System.IO
Public Class DMSDatabase
    ''' <summary>
    ''' Picks the folder under the profile path that the index writers use: the profile root for
    ''' playlists, or the Albums, Artists or Genres subfolder for the groupings. RootAlbums also
    ''' changes file naming and numbering in WriteIDXFiles.
    ''' </summary>
    Private Enum BrowseType
        BrowseMode_RootAlbums = 0
        BrowseMode_Albums = 1
        BrowseMode_Artist = 2
        BrowseMode_Genre = 3
    End Enum
    Public Enum PhatNoiseDatabaseType
        Database_Core = 0
        Database_Alpha = 1
        Database_NumTracks = 2
        Database_TracksIDX = 3
    End Enum
#Region " Class Members"
#Region " Tool Tip "
    '* PUBLIC MEMBERS
    '**
    '* Used to create/access databases

    Public Enum PhatNoiseFileMode
        FileMode_Album = 0
        FileMode_Artist = 1
        FileMode_Genre = 2
    End Enum
#End Region
    '* PRIVATE MEMBERS
    Private m_DatabaseType As PhatNoiseDatabaseType
    Private m_Name As String = ""
    Private m_Directory As String = ""
    Private m_FileMode As PhatNoiseFileMode
    ''' <summary>
    ''' Playlists being written. WriteTracksDB numbers their tracks, and the groupings are built
    ''' from copies of those tracks.
    ''' </summary>
    Private m_Playlists As AlbumCollection
    ''' <summary>
    ''' Groupings keyed by name. They are rebuilt empty on each BuildDMSDatabases call and filled
    ''' either while tracks.db is written or by PhatSort.
    ''' </summary>
    Private m_Albums As Albums
    Private m_Artists As Artists
    Private m_Genres As Genres
    Private m_ApplicationPath As String = ""
    ''' <summary>
    ''' Root for num_tracks.db, alpha.db and the .idx files. It ends in a backslash once
    ''' BuildDMSDatabases has set it.
    ''' </summary>
    Private m_ProfilePath As String = ""
    ''' <summary>
    ''' Root for the tracks.* files and the TTS announcement folder, with a trailing backslash.
    ''' </summary>
    Private m_DMSPath As String = ""
    ''' <summary>
    ''' Any progress control may be Nothing. Every update outside the two PhatSort handlers checks
    ''' for that first.
    ''' </summary>
    Private m_OverAllProgressLabel As System.Windows.Forms.Label = Nothing
    Private m_CurrentProgressLabel As System.Windows.Forms.Label = Nothing
    Private m_OverAllProgressBar As System.Windows.Forms.ProgressBar = Nothing
    Private m_CurrentProgressBar As System.Windows.Forms.ProgressBar = Nothing
    Private m_TinyProgressBar As System.Windows.Forms.ProgressBar = Nothing
    Private m_TTSVoice As String = ""
    Private m_TTSRate As Integer = 0
    Private m_TTSFormat As Integer = 0
    ''' <summary>
    ''' Declared WithEvents so the handlers at the end of the class receive PhatSort's progress
    ''' events.
    ''' </summary>
    Private WithEvents m_PhatSort As PhatSort
    Private m_PhatSortOptions As PhatSortOptions

#End Region


#Region " Properties "

    '* The physical location where our databases reside
    Public Property DatabasePath() As String
        Get
            Return Me.m_Directory
        End Get
        Set(ByVal Value As String)
            Me.m_Directory = Value
            ' Adds a trailing separator so callers can append file names directly; C:\DMS becomes
            ' C:\DMS\.
            If m_Directory.EndsWith("\") = False Then m_Directory &= "\"
        End Set
    End Property
#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns True only when no exception reached WriteTrackIndexes while tracks.idx, tracks.db,
    ''' tracks.dat and the index files were written, and False otherwise. The ByRef controls are
    ''' only read and stored. This must run before the private writers, because they all rely on the
    ''' fields set here.
    ''' </summary>
    Public Function BuildDMSDatabases(ByVal DMSPath As String, ByVal ProfilePath As String, ByVal Playlists As AlbumCollection, ByVal ApplicationPath As String, ByRef OverAllProgressLabel As System.Windows.Forms.Label, ByRef OverAllProgressBar As System.Windows.Forms.ProgressBar, ByRef CurrentProgressLabel As System.Windows.Forms.Label, ByRef CurrentProgressBar As System.Windows.Forms.ProgressBar, ByRef TinyProgress As System.Windows.Forms.ProgressBar, ByVal TTSVoice As String, ByVal TTSRate As Integer, ByVal TTSFormat As Integer, ByVal UserPhatSortOptions As PhatSortOptions) As Boolean
        'This is where we build the track indexes and databases!
        Me.m_OverAllProgressBar = OverAllProgressBar
        Me.m_OverAllProgressLabel = OverAllProgressLabel
        Me.m_CurrentProgressBar = CurrentProgressBar
        Me.m_CurrentProgressLabel = CurrentProgressLabel
        Me.m_TinyProgressBar = TinyProgress
        ' DMSPath itself is normalised and then passed on, so WriteTrackIndexes and the writers
        ' below can append file names to it.
        If DMSPath.EndsWith("\") = False Then DMSPath &= "\"
        Me.m_DMSPath = DMSPath
        Me.m_PhatSortOptions = UserPhatSortOptions
        Me.m_TTSVoice = TTSVoice
        Me.m_TTSRate = TTSRate
        Me.m_TTSFormat = TTSFormat

        If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Maximum = 1
        If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Value = 0
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = 1
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
        If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Maximum = 1
        If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Value = 0
        Me.m_ProfilePath = ProfilePath
        If m_ProfilePath.EndsWith("\") = False Then m_ProfilePath &= "\"

        ' Fresh groupings on each call, so a second build does not add to the tracks of the first.
        Me.m_Artists = New Artists
        Me.m_Genres = New Genres
        Me.m_Albums = New Albums
        Me.m_ApplicationPath = ApplicationPath
        Me.m_Playlists = Playlists

        Return WriteTrackIndexes(DMSPath)
    End Function

    ''' <summary>
    ''' Writes tracks.idx: a 4-byte track count, then one 4-byte offset into tracks.db per track.
    ''' The count goes first, but the offsets only exist after WriteTracksDB has run, so that call
    ''' and all its index writing happen while tracks.idx is still open. Any exception, including
    ''' one rethrown by WriteTracksDB or WriteTracksDat, closes the file and becomes a False result.
    ''' </summary>
    Private Function WriteTrackIndexes(ByVal DMSPath As String) As Boolean
        If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Maximum = 8
        If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Value = 0
        If m_OverAllProgressLabel IsNot Nothing Then m_OverAllProgressLabel.Text = "Preparing DMS data, and writing data files..."
        If m_OverAllProgressLabel IsNot Nothing Then m_OverAllProgressLabel.Refresh()
        ' The extra step keeps Value below Maximum after one increment per playlist; with 3
        ' playlists the bar ends at 3 of 4.
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = m_Playlists.Count + 1
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Preparing DMS track positions..."
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
        Dim osw As FileStream = Nothing
        Try
            Dim bs As BinaryWriter
            osw = New FileStream(DMSPath & "tracks.idx", FileMode.Create)
            bs = New BinaryWriter(osw)
            Dim tPos As Integer = 0
            For Each PList As Album In m_Playlists
                ' Loads the tracks. When the first read yields none, a second read with the flag
                ' set is tried before the playlist is counted.
                PList.ReadTracks("")
                If PList.Tracks.Count = 0 Then PList.ReadTracks("", True)
                ' The header count adds up AlbumTracks for each playlist rather than counting
                ' Tracks entries. The same total later sizes the progress bar in WriteTracksDat.
                tPos += PList.AlbumTracks
                If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
            Next
            bs.Write(GetBytes(tPos))
            ' Entry k is the byte position in tracks.db of the record for the track with UniqueID
            ' k+1. With no tracks at all, the array still holds its initial single zero, so
            ' tracks.idx gets one offset.
            Dim Positions() As Integer = WriteTracksDB(DMSPath)
            Dim PosData As Integer
            For Each PosData In Positions
                bs.Write(System.BitConverter.GetBytes(PosData))
            Next

            ' Close errors are ignored so that tracks.dat is still written.
            Try
                bs.Flush()
                bs.Close()
                osw.Close()
            Catch
            End Try
            WriteTracksDat(DMSPath, tPos)
            Return True
        Catch
            If osw IsNot Nothing Then osw.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes tracks.dat with one 32-byte record for each track of each playlist, in playlist
    ''' order. Each record holds eight 4-byte integers: the 1-based playlist number, the track's
    ''' position in its playlist, then group number and position for genre, artist and album in that
    ''' order. A group pair of -1 means the track is in no group of that kind. Announcements for all
    ''' three groupings are made after the file is closed.
    ''' </summary>
    Private Sub WriteTracksDat(ByVal DMSPath As String, ByVal TotalTrackCount As Integer)
        If m_OverAllProgressLabel IsNot Nothing Then m_OverAllProgressLabel.Text = "Finalising DMS databases..."
        If m_OverAllProgressLabel IsNot Nothing Then m_OverAllProgressLabel.Refresh()
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = TotalTrackCount
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Writing DMS track positions..."
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
        Dim osw As FileStream = Nothing
        Try
            osw = New FileStream(DMSPath & "tracks.dat", FileMode.Create)
            Dim bs As BinaryWriter = New BinaryWriter(osw)
            Dim PlaylistNumber As Integer = 0
            For Each pList As Album In m_Playlists
                ' Counts every playlist in the collection, from 1 for the first.
                PlaylistNumber += 1
                For Each TrackItem As Track In pList.Tracks
                    Dim GroupID As Integer = 0
                    Dim GroupPosition As Integer = 0
                    Dim bPlaylistID As Byte() = GetBytes(PlaylistNumber)
                    Dim bPlaylistPosition As Byte() = GetBytes(TrackItem.TrackPosition)
                    bs.Write(bPlaylistID)
                    bs.Write(bPlaylistPosition)
                    ' GetTrackInMode resets both outputs to -1 before each search, so a miss in
                    ' one grouping never carries over the values from the previous one.
                    GetTrackInMode(TrackItem.UniqueID, m_Genres, GroupID, GroupPosition)
                    bs.Write(GetBytes(GroupID))
                    bs.Write(GetBytes(GroupPosition))
                    GetTrackInMode(TrackItem.UniqueID, m_Artists, GroupID, GroupPosition)
                    bs.Write(GetBytes(GroupID))
                    bs.Write(GetBytes(GroupPosition))
                    GetTrackInMode(TrackItem.UniqueID, m_Albums, GroupID, GroupPosition)
                    bs.Write(GetBytes(GroupID))
                    bs.Write(GetBytes(GroupPosition))
                    ' Value steps once per listed track against a Maximum of TotalTrackCount.
                    ' Going past Maximum throws, and the outer Catch then skips the announcement
                    ' files and passes the failure on.
                    If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
                Next
            Next
            ' Close errors are ignored so the announcement files are still made.
            Try
                osw.Flush()
                osw.Close()
                bs.Close()
            Catch
            End Try
            WriteAnnouncementFiles(BrowseType.BrowseMode_Albums, m_Albums)
            WriteAnnouncementFiles(BrowseType.BrowseMode_Artist, m_Artists)
            WriteAnnouncementFiles(BrowseType.BrowseMode_Genre, m_Genres)
        Catch
            If osw IsNot Nothing Then osw.Close()
            ' Rethrown so WriteTrackIndexes closes tracks.idx and returns False.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Finds the group holding the track with the given UniqueID. GroupID is the group's 1-based
    ''' number, counted in value order just as WriteTracksDB numbers the .idx files, and
    ''' GroupPosition is the track's position in that group. The first match wins. Example: an ID
    ''' found third in the second group gives GroupID 2 and the copy's TrackPosition, which is 3
    ''' when the Build*Data methods made it. The search is linear over every grouped track.
    ''' </summary>
    Private Sub GetTrackInMode(ByVal TrackID As Integer, ByVal GroupCollection As SortedList, ByRef GroupID As Integer, ByRef GroupPosition As Integer)
        Dim ID As Integer = 0
        GroupID = -1
        GroupPosition = -1
        For Each AlbumItem As Album In GroupCollection.Values
            ID += 1
            For Each TrackItem As Track In AlbumItem.Tracks
                If TrackItem.UniqueID = TrackID Then
                    GroupID = ID
                    GroupPosition = TrackItem.TrackPosition
                    Exit Sub
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears old index files, then writes tracks.db with one text record per track and gives each
    ''' track a 1-based UniqueID across all playlists. It also builds the album, artist and genre
    ''' groupings and writes their .idx, num_tracks.db and alpha.db files. It returns the byte
    ''' offset of each record for tracks.idx. On an exception tracks.db is closed and the error
    ''' rethrown.
    ''' </summary>
    Private Function WriteTracksDB(ByVal DMSPath As String) As Integer()
        Dim TotalTrackCount As Integer = 0
        ' Starts with one zero so an empty run still returns an array; the first track resizes it.
        Dim TrackOffsets As Integer() = New Integer() {0}
        Dim PlaylistCount As Integer = 0
        Dim TrackCount As Integer = 0
        Dim osw As FileStream = Nothing
        If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Value += 1
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = 5
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Clearing SSA/VIOT index files..."
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
        ' Old index files for all four modes go first, because WriteIDXFiles appends to every file
        ' after the first one in each mode.
        ClearIDXData(BrowseType.BrowseMode_RootAlbums)
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
        ClearIDXData(BrowseType.BrowseMode_Albums)
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
        ClearIDXData(BrowseType.BrowseMode_Artist)
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
        ClearIDXData(BrowseType.BrowseMode_Genre)
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
        Try
            If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Value += 1
            If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = m_Playlists.Count + 1
            If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Writing playlist indexes && preparing SSA/VIOT files..."
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()

            osw = New FileStream(DMSPath & "tracks.db", FileMode.Create)
            Dim bs As BinaryWriter = New BinaryWriter(osw)
            For Each PList As Album In m_Playlists
                ' Nothing entries are skipped and not counted, so PlaylistCount, and with it the
                ' P*.idx numbering, covers only real playlists.
                If (Not (PList Is Nothing)) Then
                    PlaylistCount += 1
                    If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Maximum = PList.Tracks.Count + 1
                    If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Value = 0
                    If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Parent.Refresh()
                    For Each TrackItem As Track In PList.Tracks
                        TotalTrackCount += 1
                        ' IDs run on across playlists: two playlists of 3 and 2 tracks get IDs 1
                        ' to 5. These are the IDs the .idx files store and the ones GetTrackInMode
                        ' matches.
                        TrackItem.UniqueID = TotalTrackCount
                        ' Grouping happens here only when PhatSort is absent or disabled; when it
                        ' is enabled, PhatSort builds the groupings after the loop. These calls
                        ' follow the ID assignment, so each group copy is made from a track that
                        ' already has its UniqueID.
                        If m_PhatSortOptions Is Nothing Then
                            BuildArtistData(TrackItem)
                            BuildGenreData(TrackItem, PList.AlbumGenre)
                            BuildAlbumData(TrackItem)
                        Else
                            If m_PhatSortOptions.Enabled = False Then
                                BuildArtistData(TrackItem)
                                BuildGenreData(TrackItem, PList.AlbumGenre)
                                BuildAlbumData(TrackItem)
                            End If
                        End If
                        ' Grows the array by one per track, so after n tracks it has n entries.
                        ReDim Preserve TrackOffsets(TotalTrackCount - 1)
                        ' The stream length before this record is written is where the record
                        ' starts. CInt keeps the offset within Integer range.
                        TrackOffsets((TotalTrackCount - 1)) = CInt(osw.Length)
                        Dim Out As String = TrackItem.TrackDMSLocation
                        ' Drops the first three characters, a drive prefix such as E:\, and turns
                        ' the rest into a forward-slash path under /dos/data/. For example,
                        ' E:\Music\a.mp3 becomes /dos/data/Music/a.mp3. The location needs at
                        ' least three characters.
                        Out = "/dos/data/" & Out.Substring(3).Replace("\", "/")
                        ' A record has nine tab-separated fields ending in CRLF: device path,
                        ' title, artist, playlist name, playlist genre, UniqueID, relative
                        ' location, position in playlist and art location. The byte-array overload
                        ' of Write adds no length prefix, so the text bytes are written as they
                        ' are.
                        bs.Write(GetBytes(Out & vbTab))
                        bs.Write(GetBytes(TrackItem.TrackTitle & vbTab))
                        bs.Write(GetBytes(TrackItem.TrackArtist & vbTab))
                        bs.Write(GetBytes(PList.Name & vbTab))
                        bs.Write(GetBytes(PList.AlbumGenre & vbTab))
                        bs.Write(GetBytes(CStr(TotalTrackCount) & vbTab))
                        bs.Write(GetBytes(TrackItem.RelativeLocation & vbTab))
                        bs.Write(GetBytes(CStr(TrackItem.TrackPosition) & vbTab))
                        bs.Write(GetBytes(PList.ArtLocation & vbCrLf))
                        ' There is one recording per sanitised title, and an existing file is
                        ' kept. Titles that match after sanitising, or that match a group name,
                        ' share one file.
                        Dim AnnouncementFileName As String = m_DMSPath & "TTS\" & ReplaceInvalidFileNameCharacters(TrackItem.TrackTitle) & ".wav"
                        If Not System.IO.File.Exists(AnnouncementFileName) Then
                            Dim opd As PhoneticDictionary = New PhoneticDictionary
                            Dim PhoneticName As String = opd.GetPhonetics(TrackItem.TrackTitle)
                            Dim tts As TTS = New TTS
                            tts.GenerateSpeech(m_TTSVoice, PhoneticName, m_TTSRate, AnnouncementFileName, m_TTSFormat)
                        End If
                        If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Value += 1
                        If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Parent.Refresh()
                    Next
                    ' Writes this playlist's UniqueIDs to P{n-1}.idx, so the first real playlist
                    ' goes to P0.idx.
                    WriteIDXFiles(BrowseType.BrowseMode_RootAlbums, PList, PlaylistCount)
                    If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
                    If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Parent.Refresh()
                End If
            Next

            ' PhatSort Here
            If m_PhatSortOptions IsNot Nothing Then
                If m_PhatSortOptions.Enabled = True Then
                    m_PhatSort = New PhatSort(m_ApplicationPath, m_PhatSortOptions.AlbumLinkType, m_PhatSortOptions.AlbumSortBy, m_PhatSortOptions.ArtistLinkType, m_PhatSortOptions.ArtistSortBy, m_PhatSortOptions.GenreLinkType, m_PhatSortOptions.GenreSortBy)
                    m_PhatSort.Sort(m_Playlists, m_Albums, m_Artists, m_Genres)
                End If
            End If

            If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Maximum = 1
            If m_TinyProgressBar IsNot Nothing Then m_TinyProgressBar.Value = 0
            Try
                bs.Flush()
                bs.Close()
                osw.Close()
            Catch
            End Try

            ' We've now built the Album database along with the Artist, genre and album
            ' collections...

            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Writing Playlist SSA files ..."
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()

            ' Root num_tracks.db: one track count per playlist, with no leading count of
            ' playlists.
            WriteNumTracks(BrowseType.BrowseMode_RootAlbums, m_Playlists)

            If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Value += 1
            If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = m_Albums.Count + 1
            If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Writing Album indexes ..."
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
            ' Group numbers count from 1 in value order, matching GetTrackInMode and
            ' WriteTracksDat.
            Dim AlbumID As Integer = 0
            For Each AlbumItem As Album In m_Albums.Values
                AlbumID += 1
                WriteIDXFiles(BrowseType.BrowseMode_Albums, AlbumItem, AlbumID)
                If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
                If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Parent.Refresh()
            Next
            WriteNumTracks(BrowseType.BrowseMode_Albums, m_Albums)
            WriteAlphaDB(BrowseType.BrowseMode_Albums, m_Albums)

            ' ************************************

            If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Value += 1
            If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = m_Artists.Count + 1
            If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Writing Artist indexes ..."
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
            Dim ArtistID As Integer = 0
            For Each AlbumItem As Album In m_Artists.Values
                ArtistID += 1
                WriteIDXFiles(BrowseType.BrowseMode_Artist, AlbumItem, ArtistID)
                If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
                If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Parent.Refresh()
            Next
            WriteNumTracks(BrowseType.BrowseMode_Artist, m_Artists)
            WriteAlphaDB(BrowseType.BrowseMode_Artist, m_Artists)

            ' ************************************

            If m_OverAllProgressBar IsNot Nothing Then m_OverAllProgressBar.Value += 1
            If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = m_Genres.Count + 1
            If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Writing Genre indexes ..."
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
            Dim GenreID As Integer = 0
            For Each AlbumItem As Album In m_Genres.Values
                GenreID += 1
                WriteIDXFiles(BrowseType.BrowseMode_Genre, AlbumItem, GenreID)
                If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
                If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Parent.Refresh()
            Next
            WriteNumTracks(BrowseType.BrowseMode_Genre, m_Genres)
            WriteAlphaDB(BrowseType.BrowseMode_Genre, m_Genres)

            ' ***********************************
        Catch
            ' On failure tracks.db is closed and the failure is passed on. The remaining index files
            ' are not written.
            If osw IsNot Nothing Then
                osw.Close()
                osw = Nothing
            End If
            Throw
        End Try
        Return TrackOffsets
    End Function

    ''' <summary>
    ''' Writes num_tracks.db for one mode. For a grouping, the file starts with the number of
    ''' groups, then each group's track count in value order; groups of 3 and 5 tracks give 2, 3, 5.
    ''' For the playlists only the counts are written. The collection is typed Object and
    ''' late-bound, so both collection kinds fit. Errors are swallowed.
    ''' </summary>
    Private Sub WriteNumTracks(ByVal BrowsingType As BrowseType, ByVal SourceAlbumCollection As Object)
        Dim PListPath As String = m_ProfilePath
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            PListPath &= "Albums\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            PListPath &= "Artists\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            PListPath &= "Genres\"
        ElseIf BrowsingType = BrowseType.BrowseMode_RootAlbums Then
            'Do Nothing...
        End If
        EnsureFilePathExists(PListPath)
        Dim fname As String = "num_tracks.db"
        Dim osw As FileStream = Nothing
        Try
            osw = New FileStream(PListPath & fname, FileMode.Create)
            Dim bs As BinaryWriter = New BinaryWriter(osw)
            ' Let's get the number of names
            Dim AlbumList As ICollection = Nothing
            If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then
                ' Values is resolved at run time, so any grouping passed here must expose it.
                AlbumList = SourceAlbumCollection.Values
                bs.Write(GetBytes(AlbumList.Count))
            Else
                AlbumList = SourceAlbumCollection
            End If
            For Each AlbumItem As Album In AlbumList
                bs.Write(GetBytes(AlbumItem.Tracks.Count))
            Next
            Try
                bs.Flush()
                bs.Close()
                osw.Close()
            Catch
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes alpha.db: 26 four-byte entries for the letters A to Z. Each entry is the 0-based
    ''' index of the first group whose trimmed, upper-cased name starts with that letter, or -1 if
    ''' none does. Names starting with anything else never appear. Example: groups Abba, Beck, Doors
    ''' give 0, 1, -1, 2, then -1 for E to Z. Errors are swallowed.
    ''' </summary>
    Private Sub WriteAlphaDB(ByVal BrowsingType As BrowseType, ByVal SourceAlbumCollection As Object)
        Dim PListPath As String = m_ProfilePath
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            PListPath &= "Albums\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            PListPath &= "Artists\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            PListPath &= "Genres\"
        ElseIf BrowsingType = BrowseType.BrowseMode_RootAlbums Then
            'Do Nothing...
        End If
        EnsureFilePathExists(PListPath)
        Dim fname As String = "alpha.db"
        Dim osw As FileStream = Nothing
        Try
            osw = New FileStream(PListPath & fname, FileMode.Create)
            Dim bs As BinaryWriter = New BinaryWriter(osw)
            Dim IndexList As SortedList = Nothing
            Dim SimpleList As Collection = Nothing
            Dim LastIndex As Integer = 0
            If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then
                IndexList = CType(SourceAlbumCollection, SortedList)
                ' For a SortedList the last valid index is Count - 1.
                LastIndex = SourceAlbumCollection.count - 1
            Else
                SimpleList = CType(SourceAlbumCollection, Collection)
                LastIndex = SourceAlbumCollection.count
            End If
            Dim LastLetterIndex As Integer = 0
            ' Character codes 65 to 90 are A to Z, so exactly 26 entries are written.
            For LetterCode As Integer = 65 To 90
                Dim found As Boolean = False
                If BrowsingType = BrowseType.BrowseMode_RootAlbums Then LastLetterIndex = 0
                ' For the groupings, each letter's scan resumes where the previous letter was
                ' found. The written indexes therefore never decrease, and the scan assumes the
                ' groups are in name order.
                For Z As Integer = LastLetterIndex To LastIndex
                    Dim CurrentAlbum As Album = Nothing
                    If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then
                        CurrentAlbum = IndexList.GetByIndex(Z)
                    Else
                        CurrentAlbum = SimpleList.Item(Z)
                    End If
                    If CurrentAlbum IsNot Nothing Then
                        ' ToUpper uses the current culture's casing rules.
                        If CurrentAlbum.Name.ToUpper.Trim.StartsWith(Chr(LetterCode)) = True Then
                            bs.Write(GetBytes(Z))
                            found = True
                            If BrowsingType <> BrowseType.BrowseMode_RootAlbums Then LastLetterIndex = Z
                            Exit For
                        End If
                    End If
                Next
                If found = False Then
                    bs.Write(GetBytes(-1))
                End If
            Next
            Try
                bs.Flush()
                bs.Close()
                osw.Close()
            Catch
            End Try
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the UTF-8 bytes of the text with no length prefix or terminator; the callers add the
    ''' tab and CRLF separators. On a big-endian host the byte array is reversed, just as the
    ''' Integer overload does.
    ''' </summary>
    Private Function GetBytes(ByVal SourceText As String) As Byte()
        Dim byt() As Byte = System.Text.Encoding.UTF8.GetBytes(SourceText)
        If System.BitConverter.IsLittleEndian = False Then
            System.Array.Reverse(byt)
        End If
        Return byt
    End Function

    ''' <summary>
    ''' Gives the four bytes of the Integer in little-endian order on any host: BitConverter follows
    ''' the host order, so big-endian hosts get them reversed. For example, 1 becomes 01 00 00 00.
    ''' </summary>
    Private Function GetBytes(ByVal SourceInteger As Integer) As Byte()
        Dim byt() As Byte = System.BitConverter.GetBytes(SourceInteger)
        If System.BitConverter.IsLittleEndian = False Then
            System.Array.Reverse(byt)
        End If
        Return byt
    End Function

    ''' <summary>
    ''' Adds a copy of the track to the album group named by its TrackAlbumName, creating the group
    ''' the first time that name is seen. The copy's position is the group's size plus one, so
    ''' positions in a group run 1, 2, 3 in the order tracks are met.
    ''' </summary>
    Private Sub BuildAlbumData(ByVal TrackItem As Track)
        Dim GroupAlbum As Album = Nothing
        Dim GroupTrack As Track = Nothing
        If (m_Albums.Contains(TrackItem.TrackAlbumName) = False) Then
            GroupAlbum = New Album(m_ApplicationPath)
            GroupAlbum.Name = TrackItem.TrackAlbumName
            m_Albums.Add(GroupAlbum)
        Else
            GroupAlbum = m_Albums.Item(TrackItem.TrackAlbumName)
        End If
        GroupTrack = TrackItem.Clone(GroupAlbum.AlbumKey)
        GroupTrack.TrackPosition = GroupAlbum.Tracks.Count + 1
        GroupAlbum.Tracks.Add(GroupTrack)
    End Sub

    ''' <summary>
    ''' Writes one group's track UniqueIDs as 4-byte integers to its .idx file. Playlists go to
    ''' P{count-1}.idx in the profile root, and groupings go to {count}.idx in their subfolder. The
    ''' first file of each mode is created fresh; later ones open with Append, which also creates
    ''' the file if it is missing. Errors close the file and are swallowed.
    ''' </summary>
    Private Sub WriteIDXFiles(ByVal BrowsingType As BrowseType, ByVal PlayList As Album, ByVal PlaylistCount As Integer)
        Dim PListPath As String = m_ProfilePath
        Dim PlayListID As Integer = PlaylistCount
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            PListPath &= "Albums\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            PListPath &= "Artists\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            PListPath &= "Genres\"
        ElseIf BrowsingType = BrowseType.BrowseMode_RootAlbums Then
            PlayListID -= 1
        End If
        EnsureFilePathExists(PListPath)
        Dim fname As String = IIf(BrowsingType = BrowseType.BrowseMode_RootAlbums, "P", "") & PlayListID & ".idx"
        Dim osw As FileStream = Nothing
        Try
            ' And binds tighter than Or, so this reads as (root and ID 0) or (grouping and ID 1):
            ' the first file of each mode.
            If BrowsingType = BrowseType.BrowseMode_RootAlbums And PlayListID = 0 Or BrowsingType <> BrowseType.BrowseMode_RootAlbums And PlayListID = 1 Then
                osw = New FileStream(PListPath & fname, FileMode.Create)
            Else
                osw = New FileStream(PListPath & fname, FileMode.Append)
            End If
            Dim bs As BinaryWriter = New BinaryWriter(osw)
            For Each TrackItem As Track In PlayList.Tracks
                bs.Write(GetBytes(TrackItem.UniqueID))
            Next
            Try
                bs.Flush()
                bs.Close()
                osw.Close()
            Catch
            End Try
        Catch
            If osw IsNot Nothing Then osw.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes num_tracks.db, alpha.db and every .idx file in the mode's folder; for RootAlbums
    ''' that folder is the profile root. File.Delete does not fail on a missing file, and any .idx
    ''' file that cannot be deleted is skipped so the others still go.
    ''' </summary>
    Private Sub ClearIDXData(ByVal BrowsingType As BrowseType)
        Dim PListPath As String = m_ProfilePath
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            PListPath &= "Albums\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            PListPath &= "Artists\"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            PListPath &= "Genres\"
        ElseIf BrowsingType = BrowseType.BrowseMode_RootAlbums Then
            'Do Nothing...
        End If
        EnsureFilePathExists(PListPath)
        Try
            IO.File.Delete(PListPath & "num_tracks.db")
            IO.File.Delete(PListPath & "alpha.db")
            Dim fname() As String = IO.Directory.GetFiles(PListPath, "*.idx")
            For Each s As String In fname
                Try
                    IO.File.Delete(s)
                Catch
                End Try
            Next
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Groups by TrackArtist the same way BuildAlbumData groups by album name: a new group on first
    ''' sight, and a copy placed at the group's size plus one.
    ''' </summary>
    Private Sub BuildArtistData(ByVal TrackItem As Track)
        Dim GroupAlbum As Album = Nothing
        If (m_Artists.Contains(TrackItem.TrackArtist) = False) Then
            GroupAlbum = New Album(m_ApplicationPath)
            GroupAlbum.Name = TrackItem.TrackArtist
            m_Artists.Add(GroupAlbum)
        Else
            GroupAlbum = m_Artists.Item(TrackItem.TrackArtist)
        End If
        Dim GroupTrack As Track = TrackItem.Clone(GroupAlbum.AlbumKey)
        GroupTrack.TrackPosition = GroupAlbum.Tracks.Count + 1
        GroupAlbum.Tracks.Add(GroupTrack)
    End Sub

    ''' <summary>
    ''' Groups by the playlist's genre, not a per-track value, so every track of a playlist lands in
    ''' the same genre group. An empty genre goes under Unclassified. The copy is cloned with the
    ''' genre name, while the other groupings pass the group's AlbumKey.
    ''' </summary>
    Private Sub BuildGenreData(ByVal TrackItem As Track, ByVal GenreName As String)
        Dim GroupAlbum As Album = Nothing
        If GenreName = "" Then GenreName = "Unclassified"

        If (m_Genres.Contains(GenreName) = False) Then
            GroupAlbum = New Album(m_ApplicationPath)
            GroupAlbum.Name = GenreName
            m_Genres.Add(GroupAlbum)
        Else
            GroupAlbum = m_Genres.Item(GenreName)
        End If
        Dim GroupTrack As Track = TrackItem.Clone(GenreName)
        GroupTrack.TrackPosition = GroupAlbum.Tracks.Count + 1
        GroupAlbum.Tracks.Add(GroupTrack)
    End Sub


#End Region

    Public Property DatabaseType() As PhatNoiseDatabaseType
        Get
            Return Me.m_DatabaseType
        End Get
        Set(ByVal Value As PhatNoiseDatabaseType)
            Me.m_DatabaseType = Value
        End Set
    End Property

    Public Property DatabaseFileMode() As PhatNoiseFileMode
        Get
            Return Me.m_FileMode
        End Get
        Set(ByVal Value As PhatNoiseFileMode)
            Me.m_FileMode = Value
        End Set
    End Property


    ''' <summary>
    ''' Makes a speech file in the TTS folder for each group name, in value order, after passing the
    ''' name through the phonetic dictionary. Existing files are kept. The progress bar steps only
    ''' for files actually made, so it can stop short of its maximum.
    ''' </summary>
    Private Sub WriteAnnouncementFiles(ByVal BrowsingType As BrowseType, ByVal SourceCollection As SortedList)
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Maximum = SourceCollection.Count + 1
        If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value = 0
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text = "Generating SSA/VIOT announcements for: "
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
        If BrowsingType = BrowseType.BrowseMode_Albums Then
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text &= " Albums"
        ElseIf BrowsingType = BrowseType.BrowseMode_Artist Then
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text &= " Artist"
        ElseIf BrowsingType = BrowseType.BrowseMode_Genre Then
            If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Text &= " Genre"
        End If
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
        If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()


        For Each AlbumItem As Album In SourceCollection.Values
            ' Names that differ only in removed characters map to the same file, and only the
            ' first of them is spoken.
            Dim AnnouncementFileName As String = m_DMSPath & "TTS\" & ReplaceInvalidFileNameCharacters(AlbumItem.Name) & ".wav"
            If Not System.IO.File.Exists(AnnouncementFileName) Then
                Dim opd As PhoneticDictionary = New PhoneticDictionary
                Dim PhoneticName As String = opd.GetPhonetics(AlbumItem.Name)
                Dim tts As TTS = New TTS
                tts.GenerateSpeech(m_TTSVoice, PhoneticName, m_TTSRate, AnnouncementFileName, m_TTSFormat)
                If m_CurrentProgressBar IsNot Nothing Then m_CurrentProgressBar.Value += 1
                If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Refresh()
                If m_CurrentProgressLabel IsNot Nothing Then m_CurrentProgressLabel.Parent.Refresh()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Deletes the nine characters \ / : * ? " &lt; &gt; | rather than replacing them, so AC/DC:
    ''' Live? becomes ACDC Live. Being Friend Shared, other code in the assembly can build the same
    ''' announcement file names.
    ''' </summary>
    Friend Shared Function ReplaceInvalidFileNameCharacters(ByVal SourceName As String) As String
        Dim Output As String = ""
        Output = SourceName.Replace("\", "")
        Output = Output.Replace("/", "")
        Output = Output.Replace(":", "")
        Output = Output.Replace("*", "")
        Output = Output.Replace("?", "")
        Output = Output.Replace("""", "")
        Output = Output.Replace("<", "")
        Output = Output.Replace(">", "")
        Output = Output.Replace("|", "")
        Return Output
    End Function

    ''' <summary>
    ''' These handlers use the progress controls without Nothing checks. Enabling PhatSort with any
    ''' of them left as Nothing throws during Sort, which ends the build and makes it return False.
    ''' </summary>
    Private Sub m_PhatSort_ApplyingSortOrder(ByVal CurrentVIOTMode As PhatSort.VIOTModeType, ByVal PlayListPosition As Integer, ByVal PlayListMax As Integer, ByVal TrackPosition As Integer, ByVal TrackCount As Integer) Handles m_PhatSort.ApplyingSortOrder
        m_OverAllProgressLabel.Text = "Preparing SSA/VIOT Modes via PhatSort..."
        m_OverAllProgressLabel.Refresh()
        ' Maximum is one past PlayListMax, so Value can reach PlayListMax without going over.
        m_CurrentProgressBar.Maximum = PlayListMax + 1
        m_CurrentProgressBar.Value = PlayListPosition
        ' The event's position is shown as 1-based by adding one for the label only.
        m_CurrentProgressLabel.Text = CurrentVIOTMode.ToString & ": Playlist " & (PlayListPosition + 1) & " of " & PlayListMax
        m_CurrentProgressLabel.Refresh()
        ' The tiny bar shows progress through the current playlist's tracks, again with one spare
        ' step.
        m_TinyProgressBar.Maximum = TrackCount + 1
        m_TinyProgressBar.Value = TrackPosition
    End Sub

    Private Sub m_PhatSort_BuildingVIOTPlaylists(ByVal PlayListPosition As Integer, ByVal PlayListMax As Integer, ByVal TrackPosition As Integer, ByVal TrackCount As Integer) Handles m_PhatSort.BuildingVIOTPlaylists
        m_OverAllProgressLabel.Text = "Preparing SSA/VIOT Modes via PhatSort..."
        m_OverAllProgressLabel.Refresh()
        ' Sized the same way as in ApplyingSortOrder. This event has no mode, so the label shows
        ' only the playlist counter.
        m_CurrentProgressBar.Maximum = PlayListMax + 1
        m_CurrentProgressBar.Value = PlayListPosition
        m_CurrentProgressLabel.Text = "Playlist " & (PlayListPosition + 1) & " of " & PlayListMax
        m_CurrentProgressLabel.Refresh()
        m_TinyProgressBar.Maximum = TrackCount + 1
        m_TinyProgressBar.Value = TrackPosition
    End Sub
End Class
