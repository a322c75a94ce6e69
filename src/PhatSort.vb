''' <summary>
''' Regroups the tracks of a set of albums into three keyed playlist sets, one each for the album,
''' artist and genre views, and can then reorder the tracks inside each group by a second tag. Sort
''' walks every track of every input album and works out its album, artist, genre and year keys,
''' with fallbacks. It then calls AddItemToPlayList once per view, filing a copy of the track under
''' the key named by that view's link setting. Once all tracks are placed, SubSort runs for each
''' view whose sort setting is not None and rebuilds each group's track list in key order. Both
''' events report progress, first while grouping and then while sorting. The three result lists are
''' instance fields, so a second Sort on the same object adds to the groups built by the first.
''' </summary>
Public Class PhatSort
    Private PhatSortKeywords As New SortedList

    ''' <summary>
    ''' Hold the groups for each view, keyed by the link-tag string. AddItemToPlayList uses each as
    ''' a SortedList whose values are Album objects holding cloned tracks.
    ''' </summary>
    Private VIOTAlbums As New Albums
    Private VIOTArtists As New Artists
    Private VIOTGenres As New Genres

    ''' <summary>
    ''' These defaults group each view by its own tag and sort the artist and genre views by album,
    ''' with no album-view sort. The constructor overwrites all six.
    ''' </summary>
    Private AlbumLink As TagProperty = TagProperty.Album
    Private AlbumSubSort As TagProperty = TagProperty.None
    Private ArtistLink As TagProperty = TagProperty.Artist
    Private ArtistSubSort As TagProperty = TagProperty.Album
    Private GenreLink As TagProperty = TagProperty.Genre
    Private GenreSubSort As TagProperty = TagProperty.Album

    ''' <summary>
    ''' Passed to every Album created for a new group.
    ''' </summary>
    Private PassedApplicationPath As String = ""

    ''' <summary>
    ''' The first two numbers give the album or group index and count, and the last two give the
    ''' track index and track count within it.
    ''' </summary>
    Public Event BuildingVIOTPlaylists(ByVal PlayListPosition As Integer, ByVal PlayListMax As Integer, ByVal TrackPosition As Integer, ByVal TrackCount As Integer)
    Public Event ApplyingSortOrder(ByVal CurrentVIOTMode As VIOTModeType, ByVal PlayListPosition As Integer, ByVal PlayListMax As Integer, ByVal TrackPosition As Integer, ByVal TrackCount As Integer)

    ''' <summary>
    ''' None turns off a view's sub-sort. A link set to None or Trackname matches no case in Sort's
    ''' Select, so that view receives no tracks.
    ''' </summary>
    Public Enum TagProperty
        None
        Artist
        Album
        Genre
        Year
        Trackname
    End Enum

    ''' <summary>
    ''' Sort loops over these values from Album to Genre, so the declared order decides which views
    ''' are filled.
    ''' </summary>
    Public Enum VIOTModeType
        Album
        Artist
        Genre
    End Enum

    Public Sub New(ByVal ApplicationPath As String, ByVal AlbumLinkType As TagProperty, ByVal AlbumSortBy As TagProperty, ByVal ArtistLinkType As TagProperty, ByVal ArtistSortBy As TagProperty, ByVal GenreLinkType As TagProperty, ByVal GenreSortBy As TagProperty)
        AlbumLink = AlbumLinkType
        AlbumSubSort = AlbumSortBy
        ArtistLink = ArtistLinkType
        ArtistSubSort = ArtistSortBy
        GenreLink = GenreLinkType
        GenreSubSort = GenreSortBy

        PassedApplicationPath = ApplicationPath
    End Sub

    ''' <summary>
    ''' The three ByRef arguments receive the internal lists themselves rather than copies, so later
    ''' changes made through them affect this instance's fields.
    ''' </summary>
    Public Sub Sort(ByVal OriginalPlaylists As AlbumCollection, ByRef ReturnedAlbums As SortedList, ByRef ReturnedArtists As SortedList, ByRef ReturnedGenres As SortedList)
        RaiseEvent BuildingVIOTPlaylists(0, OriginalPlaylists.Count, 0, 0)

        'We run the smaller playlist collection track by track
        Dim AlbumIndex As Integer = 0
        For Each CurrentAlbum As Album In OriginalPlaylists
            RaiseEvent BuildingVIOTPlaylists(AlbumIndex, OriginalPlaylists.Count, 0, CurrentAlbum.Tracks.Count)
            Dim TrackIndex As Integer = 0
            For Each CurrentTrack As Track In CurrentAlbum.Tracks
                'Determine the strings to use as keys
                Dim AlbumKey As String = "" : Dim ArtistKey As String = ""
                Dim GenreKey As String = "" : Dim YearKey As String = ""
                Dim TrackKey As String = ""

                'If blank, we just use the Album/Artist/Year tags
                AlbumKey = CurrentTrack.TrackAlbumName : If AlbumKey = "" Then AlbumKey = CurrentAlbum.Name
                ArtistKey = CurrentTrack.TrackArtist : If ArtistKey = "" Then ArtistKey = CurrentAlbum.Artist
                GenreKey = CurrentAlbum.AlbumGenre : If GenreKey = "" Then GenreKey = ("Unidentified Genre")
                YearKey = CurrentAlbum.AlbumYear

                TrackKey = CurrentTrack.TrackTitle

                'Add the track to each Playlist type
                For VIOTMode As VIOTModeType = VIOTModeType.Album To VIOTModeType.Genre
                    Dim VIOTTagType As TagProperty = TagProperty.None
                    ' Each view groups by the tag its link setting names.
                    If VIOTMode = VIOTModeType.Album Then
                        VIOTTagType = AlbumLink
                    ElseIf VIOTMode = VIOTModeType.Artist Then
                        VIOTTagType = ArtistLink
                    ElseIf VIOTMode = VIOTModeType.Genre Then
                        VIOTTagType = GenreLink
                    End If

                    'Add the tags to each playlist type
                    Select Case VIOTTagType
                        Case TagProperty.Album
                            AddItemToPlayList(VIOTMode, CurrentTrack, AlbumKey)
                        Case TagProperty.Artist
                            AddItemToPlayList(VIOTMode, CurrentTrack, ArtistKey)
                        Case TagProperty.Genre
                            AddItemToPlayList(VIOTMode, CurrentTrack, GenreKey)
                        Case TagProperty.Year
                            AddItemToPlayList(VIOTMode, CurrentTrack, YearKey)
                    End Select
                Next

                TrackIndex += 1
                ' Raised after each track, so TrackIndex runs from 1 up to the album's track
                ' count.
                RaiseEvent BuildingVIOTPlaylists(AlbumIndex, OriginalPlaylists.Count, TrackIndex, CurrentAlbum.Tracks.Count)
            Next
            AlbumIndex += 1
        Next


        'Process Subsort order of keys depending on user's choice
        'Sort so that all similar albums/artists/genres are 
        'grouped together and within each group sorted again by
        'either: Artist,Album,Genre,Year, order at the current time
        RaiseEvent ApplyingSortOrder(VIOTModeType.Album, 0, 0, 0, 0)
        ' The views are sorted one after another in the same album, artist, genre order used for
        ' grouping.
        If AlbumSubSort <> TagProperty.None Then SubSort(VIOTAlbums, AlbumSubSort, VIOTModeType.Album)

        RaiseEvent ApplyingSortOrder(VIOTModeType.Artist, 0, 0, 0, 0)
        If ArtistSubSort <> TagProperty.None Then SubSort(VIOTArtists, ArtistSubSort, VIOTModeType.Artist)

        RaiseEvent ApplyingSortOrder(VIOTModeType.Genre, 0, 0, 0, 0)
        If GenreSubSort <> TagProperty.None Then SubSort(VIOTGenres, GenreSubSort, VIOTModeType.Genre)

        'Return the sorted albums in the VIOT
        ReturnedAlbums = VIOTAlbums : ReturnedArtists = VIOTArtists : ReturnedGenres = VIOTGenres
    End Sub

    ''' <summary>
    ''' Finds or creates the group for SearchKey in the chosen view, then appends a clone of the
    ''' track. The first track under a new key creates an Album whose Name is the key. The clone
    ''' takes that group's AlbumKey, and its TrackPosition is the group's count plus one. A group's
    ''' first three tracks are therefore numbered 1, 2 and 3 in arrival order.
    ''' </summary>
    Private Sub AddItemToPlayList(ByVal PlayListType As VIOTModeType, ByVal PlayListItem As Track, ByVal SearchKey As String)
        'Which playlist will we add to? 
        Dim Playlists As SortedList = Nothing
        If PlayListType = VIOTModeType.Album Then
            Playlists = VIOTAlbums
        ElseIf PlayListType = VIOTModeType.Artist Then
            Playlists = VIOTArtists
        Else
            Playlists = VIOTGenres
        End If

        Dim ModifiedPlaylist As Album = Nothing

        'Is it the first track?
        If Playlists.Contains(SearchKey) = False Then
            'Create a playlist
            ModifiedPlaylist = New Album(PassedApplicationPath)
            ModifiedPlaylist.Name = SearchKey
            Playlists.Add(SearchKey, ModifiedPlaylist)
        Else
            'Appending a track
            ModifiedPlaylist = DirectCast(Playlists(SearchKey), Album)
        End If

        'Add the track
        'copy from the playlist item to the playlist
        Dim PhatTrack As Track = PlayListItem.Clone(ModifiedPlaylist.AlbumKey)
        PhatTrack.TrackPosition = ModifiedPlaylist.Tracks.Count + 1
        ModifiedPlaylist.Tracks.Add(PhatTrack)
    End Sub

    ''' <summary>
    ''' Orders each group's tracks by a composite key of tag, a backslash and the title, relying on
    ''' SortedList to keep keys in order. Every track is cloned into a temporary list, the group's
    ''' Tracks are cleared, and the clones are re-added with positions 1 to n. For Genre and Year,
    ''' and for the artist fallback, the key reads the group's own Album properties rather than the
    ''' source album's. Groups built by AddItemToPlayList have only Name set in the code shown.
    ''' </summary>
    Private Sub SubSort(ByRef BasePlaylists As SortedList, ByVal SubSortType As TagProperty, ByVal VIOTMode As VIOTModeType)
        'for each playlist, sort within playlist based on SortType
        Dim TrackKey As String = ""
        Dim PlaylistIndex As Integer = 0
        RaiseEvent ApplyingSortOrder(VIOTMode, 0, BasePlaylists.Count, 0, 0)
        For Each CurrentPlaylist As Album In BasePlaylists.Values
            RaiseEvent ApplyingSortOrder(VIOTMode, PlaylistIndex, BasePlaylists.Count, 0, CurrentPlaylist.Tracks.Count)
            Dim TempSort As New SortedList
            Dim TrackIndex As Integer = 0
            For Each CurrentTrack As Track In CurrentPlaylist.Tracks
                'TrackKey depends on sort order
                TrackKey = ""
                ' With an Album sub-sort, a track "Intro" tagged album "Live" gets the key
                ' "Live\Intro". If its album tag is blank, the group name replaces "Live".
                If SubSortType = TagProperty.Album Then
                    If CurrentTrack.TrackAlbumName > "" Then
                        TrackKey = CurrentTrack.TrackAlbumName & "\" & CurrentTrack.TrackTitle
                    Else
                        TrackKey = CurrentPlaylist.Name & "\" & CurrentTrack.TrackTitle
                    End If
                ElseIf SubSortType = TagProperty.Artist Then
                    If CurrentTrack.TrackArtist > "" Then
                        TrackKey = CurrentTrack.TrackArtist & "\" & CurrentTrack.TrackTitle
                    Else
                        TrackKey = CurrentPlaylist.Artist & "\" & CurrentTrack.TrackTitle
                    End If
                ElseIf SubSortType = TagProperty.Genre Then
                    TrackKey = CurrentPlaylist.AlbumGenre & "\" & CurrentTrack.TrackTitle
                ElseIf SubSortType = TagProperty.Year Then
                    TrackKey = CurrentPlaylist.AlbumYear & "\" & CurrentTrack.TrackTitle
                ElseIf SubSortType = TagProperty.Trackname Then
                    TrackKey = CurrentTrack.TrackTitle
                End If

                ' A repeated key gets the current entry count appended, so a second "Intro" in a
                ' list that already holds three entries becomes "Intro3". If that suffixed key
                ' also exists, the count is appended again until the key is new.
                While TempSort.Contains(TrackKey)
                    TrackKey = TrackKey & CStr(TempSort.Count)
                End While

                ' Cloning with the group's AlbumKey ties the rebuilt tracks to this group. The old
                ' objects are discarded when Tracks is cleared.
                Dim SubTrack As Track = CurrentTrack.Clone(CurrentPlaylist.AlbumKey)
                TempSort.Add(TrackKey, SubTrack)
                TrackIndex += 1
                RaiseEvent ApplyingSortOrder(VIOTMode, PlaylistIndex, BasePlaylists.Count, TrackIndex, CurrentPlaylist.Tracks.Count)
            Next
            'Rebuild playlist with sorted track order
            CurrentPlaylist.Tracks.Clear()
            For Each PlaylistItem As Track In TempSort.Values
                ' Positions are reassigned in sorted key order, so they always run 1 to n with no
                ' gaps after the rebuild.
                PlaylistItem.TrackPosition = CurrentPlaylist.Tracks.Count + 1
                CurrentPlaylist.Tracks.Add(PlaylistItem, PlaylistItem.TrackKey)
            Next
            PlaylistIndex += 1
        Next
    End Sub
End Class

''' <summary>
''' Stores the same six link and sort settings that PhatSort's constructor takes, with identical
''' defaults, plus an Enabled flag that starts False.
''' </summary>
Public Class PhatSortOptions
    Private AlbumLink As PhatSort.TagProperty = PhatSort.TagProperty.Album
    Private AlbumSubSort As PhatSort.TagProperty = PhatSort.TagProperty.None
    Private ArtistLink As PhatSort.TagProperty = PhatSort.TagProperty.Artist
    Private ArtistSubSort As PhatSort.TagProperty = PhatSort.TagProperty.Album
    Private GenreLink As PhatSort.TagProperty = PhatSort.TagProperty.Genre
    Private GenreSubSort As PhatSort.TagProperty = PhatSort.TagProperty.Album
    Private PhatSortEnabled As Boolean = False

    Public Property AlbumLinkType() As PhatSort.TagProperty
        Get
            Return AlbumLink
        End Get
        Set(ByVal Value As PhatSort.TagProperty)
            AlbumLink = Value
        End Set
    End Property

    Public Property AlbumSortBy() As PhatSort.TagProperty
        Get
            Return AlbumSubSort
        End Get
        Set(ByVal Value As PhatSort.TagProperty)
            AlbumSubSort = Value
        End Set
    End Property

    Public Property ArtistLinkType() As PhatSort.TagProperty
        Get
            Return ArtistLink
        End Get
        Set(ByVal Value As PhatSort.TagProperty)
            ArtistLink = Value
        End Set
    End Property

    Public Property ArtistSortBy() As PhatSort.TagProperty
        Get
            Return ArtistSubSort
        End Get
        Set(ByVal Value As PhatSort.TagProperty)
            ArtistSubSort = Value
        End Set
    End Property

    Public Property GenreLinkType() As PhatSort.TagProperty
        Get
            Return GenreLink
        End Get
        Set(ByVal Value As PhatSort.TagProperty)
            GenreLink = Value
        End Set
    End Property

    Public Property GenreSortBy() As PhatSort.TagProperty
        Get
            Return GenreSubSort
        End Get
        Set(ByVal Value As PhatSort.TagProperty)
            GenreSubSort = Value
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return PhatSortEnabled
        End Get
        Set(ByVal Value As Boolean)
            PhatSortEnabled = Value
        End Set
    End Property
End Class

''' <summary>
''' One dictionary entry: a keyword and the text that replaces it.
''' </summary>
Public Class PhoneticItem
    Private m_Keyword As String = ""
    Private m_Phonetic As String = ""

    Public Property Keyword() As String
        Get
            Return m_Keyword
        End Get
        Set(ByVal Value As String)
            m_Keyword = Value
        End Set
    End Property

    Public Property Phonetic() As String
        Get
            Return m_Phonetic
        End Get
        Set(ByVal Value As String)
            m_Phonetic = Value
        End Set
    End Property
End Class

''' <summary>
''' Maps keywords to replacement spellings. Entries are kept in a VB Collection keyed by keyword, so
''' lookups by key ignore case and a duplicate key cannot be added. Entries are read from and
''' written to an INI section as numbered keyword and phonetic pairs.
''' </summary>
Public Class PhoneticDictionary
    Private m_Dictionary As New Collection
    Private m_DictionaryPath As String = ""

    ''' <summary>
    ''' Replaces any current entries, then reads Dictionary_Keyword_1, _2 and so on until the first
    ''' missing or empty keyword. A gap in the numbering therefore ends the load. A missing phonetic
    ''' defaults to the keyword itself. A keyword that repeats one already loaded makes
    ''' Collection.Add throw, since keys must be unique. Returns True only when at least one entry
    ''' was loaded.
    ''' </summary>
    Public Function LoadDictionary(ByVal DictionaryPath As String) As Boolean
        Dim DictionaryIni As New IniFile(DictionaryPath)

        ' The non-empty seed value lets the While loop run its first pass.
        Dim CurrentKeyword As String = "<Dummy>" : Dim CurrentPhonetic As String = ""
        Dim KeywordIndex As Integer = 0
        m_Dictionary = New Collection : m_DictionaryPath = DictionaryPath
        While CurrentKeyword <> ""
            KeywordIndex += 1
            CurrentKeyword = DictionaryIni.GetString("Dictionary", "Dictionary_Keyword_" & KeywordIndex, "")
            If CurrentKeyword > "" Then
                CurrentPhonetic = DictionaryIni.GetString("Dictionary", "Dictionary_Phonetic_" & KeywordIndex, CurrentKeyword)
                If CurrentPhonetic > "" Then
                    Dim NewPair As New PhoneticItem
                    With NewPair : .Keyword = CurrentKeyword : .Phonetic = CurrentPhonetic : End With
                    m_Dictionary.Add(NewPair, CurrentKeyword)
                End If
            End If
        End While

        Return m_Dictionary.Count > 0
    End Function

    ''' <summary>
    ''' Writes the entries numbered from 1 in collection order to the path last loaded or assigned.
    ''' </summary>
    Public Function SaveDictionary() As Boolean
        Dim KeywordIndex As Integer = 0
        Dim DictionaryIni As New IniFile(m_DictionaryPath)
        For Each Phoneme As PhoneticItem In m_Dictionary
            KeywordIndex += 1
            DictionaryIni.WriteString("Dictionary", "Dictionary_Keyword_" & KeywordIndex, Phoneme.Keyword)
            DictionaryIni.WriteString("Dictionary", "Dictionary_Phonetic_" & KeywordIndex, Phoneme.Phonetic)
        Next
        ' Entries left from a longer dictionary are removed, or they would load again.
        While DictionaryIni.GetString("Dictionary", "Dictionary_Keyword_" & KeywordIndex + 1, "") > ""
            KeywordIndex += 1
            DictionaryIni.WriteString("Dictionary", "Dictionary_Keyword_" & KeywordIndex, Nothing)
            DictionaryIni.WriteString("Dictionary", "Dictionary_Phonetic_" & KeywordIndex, Nothing)
        End While

        ' Returns True whenever the loop finishes, with no result from the INI writes checked.
        Return True
    End Function

    Public Function GetPhonetics(ByVal SourcePhrase As String) As String
        Dim FixedPhonetic As String = SourcePhrase

        ' ". " becomes a space first so that sentence breaks and abbreviations are not spoken as
        ' "dot". "Vol. 2" becomes "Vol 2", while "3.5" becomes "3 dot 5".
        FixedPhonetic = FixedPhonetic.Replace(". ", " ")
        FixedPhonetic = FixedPhonetic.Replace(".", " dot ")

        ' Matching ignores case, and once any keyword matches, the whole phrase is lowercased.
        ' With a "dj" to "dee jay" entry, "DJ Mix" becomes "dee jay mix". Entries are applied in
        ' collection order, so a later keyword can match text inserted by an earlier one.
        For Each Phoneme As PhoneticItem In m_Dictionary
            If FixedPhonetic.ToLower.IndexOf(Phoneme.Keyword.ToLower) > -1 Then
                FixedPhonetic = FixedPhonetic.ToLower.Replace(Phoneme.Keyword.ToLower, Phoneme.Phonetic.ToLower)
            End If
        Next

        Return FixedPhonetic
    End Function

    ''' <summary>
    ''' A Collection lookup by a key that is not present throws, so the Catch is the normal path for
    ''' unknown keywords, and they come back unchanged.
    ''' </summary>
    Public Function GetKeywordPhonetic(ByVal Keyword As String) As String
        Try
            Dim Phoneme As PhoneticItem = DirectCast(m_Dictionary(Keyword), PhoneticItem)
            If Not Phoneme Is Nothing Then
                Return Phoneme.Phonetic
            Else
                Return Keyword
            End If
        Catch ex As Exception
            Return Keyword
        End Try
    End Function

    ''' <summary>
    ''' Returns the live collection, so changes made by the caller alter this dictionary directly.
    ''' Any replacement collection must hold only PhoneticItem objects, because every For Each here
    ''' casts to that type.
    ''' </summary>
    Public Property Dictionary() As Collection
        Get
            Return m_Dictionary
        End Get
        Set(ByVal Value As Collection)
            m_Dictionary = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds new PhoneticItem objects and a new collection with the same path. Editing the copy
    ''' does not change this dictionary.
    ''' </summary>
    Public Function Clone() As PhoneticDictionary
        Dim NewDictionary As New PhoneticDictionary
        NewDictionary.DictionaryPath = m_DictionaryPath
        For Each Phoneme As PhoneticItem In m_Dictionary
            Dim NewItem As New PhoneticItem

            NewItem.Keyword = Phoneme.Keyword
            NewItem.Phonetic = Phoneme.Phonetic

            NewDictionary.Dictionary.Add(NewItem, NewItem.Keyword)
        Next

        Return NewDictionary
    End Function

    Public Property DictionaryPath() As String
        Get
            Return m_DictionaryPath
        End Get
        Set(ByVal Value As String)
            m_DictionaryPath = Value
        End Set
    End Property
End Class
