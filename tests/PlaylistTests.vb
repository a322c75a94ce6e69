''' <summary>
''' Windows Media playlists, playlist order, the sorted group lists and the album report.
''' </summary>
Public Class PlaylistTests
    ''' <summary>
    ''' Scratch library, deleted and rebuilt by the constructor, which xUnit runs for each test, so
    ''' every test starts with empty Lists and Music folders.
    ''' </summary>
    Private Const Library As String = "/tmp/dms-library"

    Public Sub New()
        If IO.Directory.Exists(Library) Then IO.Directory.Delete(Library, True)
        IO.Directory.CreateDirectory(Library & "/Lists")
        IO.Directory.CreateDirectory(Library & "/Music")
    End Sub

    ''' <summary>
    ''' A short silent WAV file with title, artist and album tags.
    ''' </summary>
    Private Sub WriteTaggedWave(ByVal FileName As String)
        Dim Header As New IO.MemoryStream
        Dim Writer As New IO.BinaryWriter(Header)
        ' The RIFF size is 36 for the header bytes after it plus 800 data bytes.
        Writer.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : Writer.Write(36 + 800) : Writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        ' The fmt chunk is 16 bytes: PCM format 1, one channel, 8000 samples a second, 8000 bytes
        ' a second, block align 1, 8 bits per sample.
        Writer.Write(16) : Writer.Write(CShort(1)) : Writer.Write(CShort(1)) : Writer.Write(8000) : Writer.Write(8000) : Writer.Write(CShort(1)) : Writer.Write(CShort(8))
        ' 800 one-byte samples make 0.1 s at 8000 Hz.
        Writer.Write(Text.Encoding.ASCII.GetBytes("data")) : Writer.Write(800) : Writer.Write(New Byte(799) {})
        IO.File.WriteAllBytes(FileName, Header.ToArray())
        ' TagLib tags the file just written, so that file must already be a valid WAV.
        Using Tagged As TagLib.File = TagLib.File.Create(FileName)
            Tagged.Tag.Title = "Tagged Title"
            Tagged.Tag.Performers = {"Tag Band"}
            Tagged.Tag.Album = "Tag Album"
            Tagged.Save()
        End Using
    End Sub

    Private Function ReadWinPlaylist(ByVal UseTags As Boolean) As List(Of Track)
        ' The four entries are a relative path, a missing file, a bare name and an absolute path
        ' with backslashes.
        IO.File.WriteAllText(Library & "/Lists/mix.wpl", "<?wpl version=""1.0""?>" & vbCrLf & "<smil><head>" & vbCrLf & "<title>Road Mix</title>" & vbCrLf & "</head><body><seq>" & vbCrLf & "<media src=""..\Music\a.wav""/>" & vbCrLf & "<media src=""..\Music\gone.mp3""/>" & vbCrLf & "<media src=""here.mp3""/>" & vbCrLf & "<media src=""" & Library & "\Music\a.wav""/>" & vbCrLf & "</seq></body></smil>" & vbCrLf)
        WriteTaggedWave(Library & "/Music/a.wav")
        IO.File.WriteAllText(Library & "/Lists/here.mp3", "here")
        Dim Reader As New WinPlaylist("")
        Dim Mix As Album = Reader.GetAlbumInfo(Library & "/Lists/mix.wpl")
        Assert.Equal("Road Mix", Mix.Name)
        ' AlbumTracks counts every media entry, the missing one included.
        Assert.Equal(4, Mix.AlbumTracks)
        ' Key and location are both set to the backslashed path before the tracks are read.
        Mix.AlbumKey = Library & "\Lists\mix.wpl"
        Mix.PlayListLocation = Mix.AlbumKey
        Return Reader.GetTrackInfo(Mix, UseTags).Cast(Of Track)().ToList()
    End Function

    <Fact>
    Public Sub WinPlaylistGivesAlbumAndTracks()
        Dim Tracks As List(Of Track) = ReadWinPlaylist(False)
        Assert.Equal(4, Tracks.Count)
        ' The ..\ is resolved against the Lists folder, leaving Library & /Music\a.wav with the
        ' src's backslash kept.
        Assert.Equal(Library & "/Music\a.wav", Tracks(0).TrackDMSLocation)
        Assert.Equal("a.wav", Tracks(0).TrackTitle)
        ' Without tags, the title is the file name and the artist is <Unknown>.
        Assert.Equal("<Unknown>", Tracks(0).TrackArtist)
        ' A missing file still yields a track, whose placeholder title names it.
        Assert.Equal("<Track: gone.mp3 is missing!>", Tracks(1).TrackTitle)
        ' A bare file name is found in the playlist's folder, and an absolute path as it is.
        Assert.Equal("here.mp3", Tracks(2).TrackTitle)
        ' The absolute entry names the same a.wav as the first.
        Assert.Equal("a.wav", Tracks(3).TrackTitle)
    End Sub

    <Fact>
    Public Sub WinPlaylistReadsTagsWhenAsked()
        ' With UseTags, the first track's tags replace its file-name title and <Unknown> artist.
        Dim Tagged As Track = ReadWinPlaylist(True)(0)
        Assert.Equal("Tagged Title", Tagged.TrackTitle)
        Assert.Equal("Tag Band", Tagged.TrackArtist)
        Assert.Equal("Tag Album", Tagged.TrackAlbumName)
    End Sub

    ''' <summary>
    ''' Builds playlists keyed by name, with AlbumPosition counting from 1 in the given order.
    ''' </summary>
    Private Function NewAlbums(ByVal ParamArray Names() As String) As AlbumCollection
        Dim Albums As New AlbumCollection
        Dim Position As Integer = 0
        For Each Name As String In Names
            Dim Playlist As New Album("")
            Position += 1
            Playlist.Name = Name
            Playlist.AlbumKey = Name
            Playlist.AlbumPosition = Position
            Albums.Add(Playlist, Name)
        Next
        Return Albums
    End Function

    Private Function Order(ByVal Albums As AlbumCollection) As String
        Dim Text As String = ""
        For Each Playlist As Album In Albums
            ' Backslashes become slashes, since Path.GetFileName on Unix splits only at /, so the
            ' bare P file names come back.
            Text &= Playlist.Name & "=" & IO.Path.GetFileName(Playlist.Album_PBXLocation.Replace("\", "/")) & "," & IO.Path.GetFileName(Playlist.PlayListLocation.Replace("\", "/")) & " "
        Next
        Return Text.Trim
    End Function

    <Fact>
    Public Sub InsertAtRenumbersEveryPlaylist()
        Dim Albums As AlbumCollection = NewAlbums("A", "B", "C")
        Dim Inserted As New Album("")
        Inserted.Name = "D"
        Inserted.AlbumKey = "D"
        ' Index 1 counts from 0, so D goes after A, and every playlist's .pbx and .m3u are
        ' renumbered P0 to P3 by its new place.
        Assert.True(Albums.InsertAt(1, Inserted, Library & "\Lists\"))
        Assert.Equal("A=P0.pbx,P0.m3u D=P1.pbx,P1.m3u B=P2.pbx,P2.m3u C=P3.pbx,P3.m3u", Order(Albums))
        ' The new files lie in the folder passed in.
        Assert.StartsWith(Library & "/Lists", Inserted.Album_PBXLocation.Replace("\", "/"))
        Dim Empty As New AlbumCollection
        ' An index past the end of an empty collection still adds D, as P0.
        Assert.True(Empty.InsertAt(3, Inserted, Library & "\Lists\"))
        Assert.Equal("D=P0.pbx,P0.m3u", Order(Empty))
    End Sub

    <Fact>
    Public Sub RemoveAtDMSRenumbersAndDeletesTheKeptPlaylistsOldFiles()
        For N As Integer = 0 To 3
            For Each Extension As String In {".pbx", ".sig", ".idx", ".m3u"}
                ' Four sets of files, P0 to P3, each with .pbx, .sig, .idx and .m3u.
                IO.File.WriteAllText(Library & "/Lists/P" & N & Extension, "")
            Next
        Next
        Dim Albums As AlbumCollection = NewAlbums("A", "B", "C", "D")
        ' Removing B moves C to P1 and D to P2.
        Assert.True(Albums.RemoveAtDMS(1, Library & "\Lists\"))
        Assert.Equal("A=P0.pbx,P0.m3u C=P1.pbx,P1.m3u D=P2.pbx,P2.m3u", Order(Albums))
        ' Afterwards only the four P1 files remain on disk; P0, P2 and P3 are gone.
        Assert.Equal({Library & "/Lists/P1.idx", Library & "/Lists/P1.m3u", Library & "/Lists/P1.pbx", Library & "/Lists/P1.sig"}, IO.Directory.GetFiles(Library & "/Lists").OrderBy(Function(Name) Name))
        Albums = NewAlbums("A", "B")
        ' An index beyond the end removes nothing and renames nothing, yet still returns True.
        Assert.True(Albums.RemoveAtDMS(9, Library & "\Lists\"))
        Assert.Equal("A=P0.pbx,P0.m3u B=P1.pbx,P1.m3u", Order(Albums))
    End Sub

    <Fact>
    Public Sub AlbumCollectionLooksUpByKeyIndexAndPosition()
        Dim Albums As AlbumCollection = NewAlbums("A", "B", "C")
        ' GetAlbumByPosition matches AlbumPosition from 1 and gives Nothing for a position no
        ' playlist has.
        Assert.Equal("B", Albums.GetAlbumByPosition(2).Name)
        Assert.Null(Albums.GetAlbumByPosition(7))
        Assert.Equal("C", Albums("C").Name)
        ' An Integer index counts from 0 and gives Nothing when out of range.
        Assert.Equal("A", Albums(0).Name)
        Assert.Null(Albums(5))
        ' Remove takes either a key or a 0-based index.
        Albums.Remove("B")
        Assert.False(Albums.Contains("B"))
        Albums.Remove(0)
        Assert.Equal({"C"}, Albums.Cast(Of Album)().Select(Function(Playlist) Playlist.Name))
    End Sub

    <Fact>
    Public Sub AlbumsAndArtistsSortByNameAndKeepTheFirst()
        For Each Groups As Object In {New Albums, New Artists}
            For Each Name As String In {"Zed", "Abba", "Abba"}
                Dim Group As New Album("")
                Group.Name = Name
                ' Artist records how many groups existed when the group was added: Zed 0, the
                ' first Abba 1.
                Group.Artist = "added " & Groups.Count
                Groups.Add(Group)
            Next
            ' Both collections are SortedLists keyed by name. The second Abba is not added, so the
            ' first keeps its place.
            Assert.Equal({"Abba", "Zed"}, CType(Groups, SortedList).Keys.Cast(Of String)())
            Assert.Equal("added 1", Groups("Abba").Artist)
        Next
    End Sub

    <Fact>
    Public Sub AlbumReportReachesItsSectionsAndParameters()
        ' CreateReport is cast to AlbumContent to reach its named sections and parameters.
        Dim Report As AlbumContent = CType(New CachedAlbumContent().CreateReport(), AlbumContent)
        Assert.Equal({"Section1", "Section2", "Section3", "Section4", "Section5", "PageHeaderSection1", "PageHeaderSection2", "GroupHeaderSection1", "GroupFooterSection1"}, {Report.Section1.Name, Report.Section2.Name, Report.Section3.Name, Report.Section4.Name, Report.Section5.Name, Report.PageHeaderSection1.Name, Report.PageHeaderSection2.Name, Report.GroupHeaderSection1.Name, Report.GroupFooterSection1.Name})
        Assert.Equal({"AlbumName", "AlbumArtist", "TrackCount"}, {Report.Parameter_AlbumName.Name, Report.Parameter_AlbumArtist.Name, Report.Parameter_TrackCount.Name})
    End Sub
End Class
