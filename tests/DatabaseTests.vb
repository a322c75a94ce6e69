''' <summary>
''' Building the cartridge databases from an opened DMS, plainly and through PhatSort.
''' </summary>
Public Class DatabaseTests
    Inherits LaidOutCartridge

    ''' <summary>
    ''' Folder of the Rock profile on the cartridge, holding the playlist indexes and the Albums,
    ''' Artists and Genres group folders.
    ''' </summary>
    Private Const ProfileFolder As String = Cartridge.Root & "Profiles/Rock/"

    <Fact>
    Public Sub BuildWritesTracksIndexesAndAnnouncements()
        Dim Cart As DMS = Cartridge.Open(New RecordingForm)
        ' With no controls and no PhatSort options, the build runs without progress display and
        ' without PhatSort.
        Cart.ActiveProfile.UpdateProfileDatabases(Nothing, Nothing, Nothing, Nothing, Nothing, "", 0, 0, Nothing)
        ' tracks.db has one line per track, each ended by vbCrLf, in track ID order: a, b, c.
        Dim Lines() As String = IO.File.ReadAllText(Cartridge.Root & "tracks.db").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, Lines.Length)
        ' An untagged track gets its file name as title, <Unknown> as artist, its playlist's name
        ' in the album field and an empty genre field.
        Assert.Equal("/dos/data/Media_Rock/List0/b.mp3" & vbTab & "b.mp3" & vbTab & "<Unknown>" & vbTab & "Playlist0" & vbTab & vbTab & "2" & vbTab & "/dos/data/Media_Rock/List0/b.mp3" & vbTab & "2" & vbTab, Lines(1))
        ' tracks.idx starts with the track count, then gives the byte offset of each line: 0, then
        ' each earlier line's length plus 2 for its vbCrLf, summed.
        Assert.Equal({3, 0, Lines(0).Length + 2, Lines(0).Length + Lines(1).Length + 4}, Cartridge.ReadInt32s(Cartridge.Root & "tracks.idx"))
        ' Each P<n>.idx lists the IDs of its playlist's tracks. IDs run from 1 across the
        ' playlists in order.
        Assert.Equal({1, 2}, Cartridge.ReadInt32s(ProfileFolder & "P0.idx"))
        Assert.Equal({3}, Cartridge.ReadInt32s(ProfileFolder & "P1.idx"))
        ' The profile's num_tracks.db has one count per playlist, 2 and 1, with no leading total.
        Assert.Equal({2, 1}, Cartridge.ReadInt32s(ProfileFolder & "num_tracks.db"))
        For Each Group As String In {"Albums", "Artists", "Genres"}
            ' A group num_tracks.db starts with the number of groups, then each group's track
            ' count. Here one group holds all 3 tracks, since no track is tagged.
            Assert.Equal({1, 3}, Cartridge.ReadInt32s(ProfileFolder & Group & "/num_tracks.db"))
            ' alpha.db has one entry per letter, A to Z.
            Assert.Equal(26, Cartridge.ReadInt32s(ProfileFolder & Group & "/alpha.db").Length)
        Next
        ' An empty genre is grouped as "Unclassified", which is the only genre starting with U.
        Dim Alpha() As Integer = Cartridge.ReadInt32s(ProfileFolder & "Genres/alpha.db")
        ' The entry is the group's 0-based place. Letters with no group hold -1, which here is 25
        ' of them.
        Assert.Equal(0, Alpha(Asc("U") - Asc("A")))
        Assert.Equal(25, Alpha.Count(Function(Index) Index = -1))
        ' A WAV header takes 44 bytes, so a longer file holds spoken audio.
        Assert.True(New IO.FileInfo(Cartridge.Root & "TTS/Unclassified.wav").Length > 44)
        ' A track's announcement speaks its title, so it is as long as "c.mp3" spoken alone.
        Call New TTS().GenerateSpeech("", New PhoneticDictionary().GetPhonetics("c.mp3"), 0, Cartridge.Drive & "title.wav", 0)
        Assert.Equal(New IO.FileInfo(Cartridge.Root & "title.wav").Length, New IO.FileInfo(Cartridge.Root & "TTS/c.mp3.wav").Length)
        ' Each build raises the modification counter in phatbox.ini; after the first build it is
        ' 1.
        Assert.Equal(1, New IniFile(Cartridge.Root & "phatbox.ini").GetInteger("Phatbox", "modification", 0))
        ' Three tracks, so tracks.dat must hold 24 values.
        AssertTracksDatMatchesIndexes(3)
    End Sub

    <Fact>
    Public Sub BuildReadsTagsAndKeepsATrackWhoseTagsCannotBeRead()
        Cartridge.Clear()
        Cartridge.WriteIni("[Profiles]", "active_profile=Rock")
        Cartridge.LayOut("Rock", {"so_what.wav", "blue.wav"}, {"take5.wav", "junk.wav"})
        ' junk.wav keeps its text content, which TagLib refuses as a WAV file.
        For Each Tag As String() In {({"List0/so_what.wav", "So What", "Miles Davis", "Kind of Blue"}), ({"List0/blue.wav", "Blue in Green", "Miles Davis", "Kind of Blue"}), ({"List1/take5.wav", "Take Five", "Dave Brubeck", "Time Out"})}
            Dim FileName As String = Cartridge.Root & "Media_Rock/" & Tag(0)
            ' sox writes 0.1 s of a 440 Hz sine at 8000 Hz mono, making a real WAV that TagLib can
            ' tag.
            Diagnostics.Process.Start("sox", "-n -r 8000 -c 1 " & FileName & " synth 0.1 sine 440").WaitForExit()
            Using TagFile As TagLib.File = TagLib.File.Create(FileName)
                TagFile.Tag.Title = Tag(1)
                TagFile.Tag.Performers = {Tag(2)}
                TagFile.Tag.Album = Tag(3)
                TagFile.Save()
            End Using
        Next
        Cartridge.Open(New RecordingForm).ActiveProfile.UpdateProfileDatabases(Nothing, Nothing, Nothing, Nothing, Nothing, "", 0, 0, Nothing)
        Dim Lines() As String = IO.File.ReadAllText(Cartridge.Root & "tracks.db").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Field 1 is the title and field 2 the artist. Tagged tracks give their tags, while
        ' junk.wav falls back to its file name and <Unknown>.
        Assert.Equal({"So What", "Blue in Green", "Take Five", "junk.wav"}, Lines.Select(Function(Line) Line.Split(vbTab)(1)))
        Assert.Equal({"Miles Davis", "Miles Davis", "Dave Brubeck", "<Unknown>"}, Lines.Select(Function(Line) Line.Split(vbTab)(2)))
        ' Groups sort by name: albums "", Kind of Blue, Time Out; artists <Unknown>, Dave Brubeck,
        ' Miles Davis.
        Assert.Equal({3, 1, 2, 1}, Cartridge.ReadInt32s(ProfileFolder & "Albums/num_tracks.db"))
        ' .idx files are named by the group's 1-based place, so Kind of Blue, the second album, is
        ' 2.idx, holding IDs 1 and 2.
        Assert.Equal({1, 2}, Cartridge.ReadInt32s(ProfileFolder & "Albums/2.idx"))
        ' alpha.db stores the 0-based place, so K gives 1 for Kind of Blue, while its index file
        ' is 2.idx.
        Assert.Equal(1, Cartridge.ReadInt32s(ProfileFolder & "Albums/alpha.db")(Asc("K") - Asc("A")))
        Assert.Equal({3, 1, 1, 2}, Cartridge.ReadInt32s(ProfileFolder & "Artists/num_tracks.db"))
        ' Miles Davis is the third artist, so its file is 3.idx, and its M entry in alpha.db is 2.
        Assert.Equal({1, 2}, Cartridge.ReadInt32s(ProfileFolder & "Artists/3.idx"))
        Assert.Equal(2, Cartridge.ReadInt32s(ProfileFolder & "Artists/alpha.db")(Asc("M") - Asc("A")))
        ' Album names get their own announcement files under TTS.
        Assert.True(New IO.FileInfo(Cartridge.Root & "TTS/Kind of Blue.wav").Length > 44)
        AssertTracksDatMatchesIndexes(4)
    End Sub

    <Fact>
    Public Sub BuildTakesADrivePathWithoutBackslashAndABarWithoutLabel()
        Dim Host As New Windows.Forms.Form, CurrentBar As New Windows.Forms.ProgressBar
        Host.Controls.Add(CurrentBar)
        ' The drive is passed as /E with no trailing backslash, and only CurrentBar is given,
        ' parented to a form. The build still returns True and writes the usual outputs.
        Assert.True(New DMSDatabase().BuildDMSDatabases("/E", Cartridge.Drive & "Profiles\Rock", Cartridge.Open(New RecordingForm).Albums, "", Nothing, Nothing, Nothing, CurrentBar, Nothing, "", 0, 0, Nothing))
        Assert.True(IO.File.Exists(Cartridge.Root & "TTS/Unclassified.wav"))
        Assert.Equal({3}, Cartridge.ReadInt32s(ProfileFolder & "P1.idx"))
    End Sub

    <Fact>
    Public Sub BuildReportsAFailure()
        Dim Options As New PhatSortOptions
        Options.Enabled = True
        ' PhatSort's progress handlers need every control, so this build fails in WriteTracksDB.
        Assert.False(New DMSDatabase().BuildDMSDatabases(Cartridge.Drive, Cartridge.Drive & "Profiles\Rock", Cartridge.Open(New RecordingForm).Albums, "", Nothing, Nothing, Nothing, Nothing, Nothing, "", 0, 0, Options))
        IO.Directory.CreateDirectory(Cartridge.Root & "tracks.dat")
        ' A folder named tracks.dat keeps the file from being written, and the build returns False
        ' rather than throwing.
        Assert.False(New DMSDatabase().BuildDMSDatabases(Cartridge.Drive, Cartridge.Drive & "Profiles\Rock", Cartridge.Open(New RecordingForm).Albums, "", Nothing, Nothing, Nothing, Nothing, Nothing, "", 0, 0, Nothing))
    End Sub

    <Fact>
    Public Sub SecondBuildRaisesTheCounterReplacesIndexesAndKeepsAnnouncements()
        Dim Cart As DMS = Cartridge.Open(New RecordingForm)
        Cart.ActiveProfile.UpdateProfileDatabases(Nothing, Nothing, Nothing, Nothing, Nothing, "", 0, 0, Nothing)
        IO.File.WriteAllText(Cartridge.Root & "TTS/Unclassified.wav", "kept")
        Cart.ActiveProfile.UpdateProfileDatabases(Nothing, Nothing, Nothing, Nothing, Nothing, "", 0, 0, Nothing)
        ' The second build raises the modification counter from 1 to 2.
        Assert.Equal(2, New IniFile(Cartridge.Root & "phatbox.ini").GetInteger("Phatbox", "modification", 0))
        ' Only the first .idx of each kind is created afresh; P1.idx is appended to once cleared.
        Assert.Equal({3}, Cartridge.ReadInt32s(ProfileFolder & "P1.idx"))
        ' The announcement written over before the second build still holds its text, so existing
        ' announcement files are not regenerated.
        Assert.Equal("kept", IO.File.ReadAllText(Cartridge.Root & "TTS/Unclassified.wav"))
    End Sub

    <Fact>
    Public Sub PhatSortBuildGroupsThroughPhatSort()
        Cartridge.Clear()
        Cartridge.WriteIni("[Profiles]", "active_profile=Rock")
        ' Playlist 0 lists b before a, so the IDs are b 1, a 2, c 3.
        Cartridge.LayOut("Rock", {"b.mp3", "a.mp3"}, {"c.mp3"})
        Dim Host As New Windows.Forms.Form
        Dim OverAllText As New Windows.Forms.Label, CurrentText As New Windows.Forms.Label
        Dim OverAllBar As New Windows.Forms.ProgressBar, CurrentBar As New Windows.Forms.ProgressBar, TaskBar As New Windows.Forms.ProgressBar
        Host.Controls.AddRange({OverAllText, CurrentText, OverAllBar, CurrentBar, TaskBar})
        Dim Options As New PhatSortOptions
        Options.Enabled = True
        ' All five controls are given and hosted on a form, as PhatSort's progress handlers need.
        Cartridge.Open(New RecordingForm).ActiveProfile.UpdateProfileDatabases(OverAllText, OverAllBar, CurrentText, CurrentBar, TaskBar, "", 0, 0, Options)
        ' PhatSort groups untagged tracks by their playlist's name, and an empty genre as
        ' "Unidentified Genre".
        Assert.Equal({2, 2, 1}, Cartridge.ReadInt32s(ProfileFolder & "Albums/num_tracks.db"))
        ' The second album group is Playlist1, holding only c, ID 3.
        Assert.Equal({3}, Cartridge.ReadInt32s(ProfileFolder & "Albums/2.idx"))
        ' One artist group holds all three tracks, ordered by title: a (ID 2), b (ID 1), c (ID 3).
        Assert.Equal({2, 1, 3}, Cartridge.ReadInt32s(ProfileFolder & "Artists/1.idx"))
        Assert.True(IO.File.Exists(Cartridge.Root & "TTS/Unidentified Genre.wav"))
        ' Only PhatSort's genre name gets an announcement, not the plain build's Unclassified.
        Assert.False(IO.File.Exists(Cartridge.Root & "TTS/Unclassified.wav"))
        AssertTracksDatMatchesIndexes(3)
    End Sub

    <Fact>
    Public Sub SubSortOrdersByAlbumThenTitleAndRenamesRepeatedKeys()
        Dim Mix As New Album("")
        Mix.Name = "Mix"
        ' Keys are album\title. The second "A\X" is renamed "A\X2" by the count, which is there
        ' already, so it becomes "A\X22"; the second "A\Intro" becomes "A\Intro5".
        For Each Tag As String() In {({"X2", "A"}), ({"X", "A"}), ({"X", "A"}), ({"Zed", "B"}), ({"Intro", "A"}), ({"Intro", "A"})}
            Dim Tagged As New Track("", "")
            Tagged.TrackTitle = Tag(0)
            Tagged.TrackAlbumName = Tag(1)
            Tagged.TrackArtist = "Band"
            Mix.Tracks.Add(Tagged)
        Next
        Dim Playlists As New AlbumCollection
        Playlists.Add(Mix, Mix.Name)
        Dim Albums As SortedList = Nothing, Artists As SortedList = Nothing, Genres As SortedList = Nothing
        Dim Sorter As New PhatSort("", PhatSort.TagProperty.Album, PhatSort.TagProperty.None, PhatSort.TagProperty.Artist, PhatSort.TagProperty.Album, PhatSort.TagProperty.Genre, PhatSort.TagProperty.None)
        Sorter.Sort(Playlists, Albums, Artists, Genres)
        Dim Band As Album = Artists("Band")
        ' The sorted keys run A\Intro, A\Intro5, A\X, A\X2, A\X22, B\Zed, which gives the titles
        ' in this order.
        Assert.Equal({"Intro", "Intro", "X", "X2", "X", "Zed"}, Band.Tracks.Cast(Of Track)().Select(Function(T) T.TrackTitle))
        ' Positions are renumbered 1 to 6 in sorted order.
        Assert.Equal({1, 2, 3, 4, 5, 6}, Band.Tracks.Cast(Of Track)().Select(Function(T) T.TrackPosition))
        ' The album view has one group per album name.
        Assert.Equal({"A", "B"}, Albums.Keys.Cast(Of String)())
        ' The artist and genre views follow their link settings: here by album and by artist.
        Sorter = New PhatSort("", PhatSort.TagProperty.Album, PhatSort.TagProperty.None, PhatSort.TagProperty.Album, PhatSort.TagProperty.None, PhatSort.TagProperty.Artist, PhatSort.TagProperty.None)
        Sorter.Sort(Playlists, Albums, Artists, Genres)
        Assert.Equal({"A", "B"}, Artists.Keys.Cast(Of String)())
        Assert.Equal({"Band"}, Genres.Keys.Cast(Of String)())
    End Sub

    ''' <summary>
    ''' Each tracks.dat record gives, for genre, artist and album, the group whose .idx file holds
    ''' the track's ID and the track's 1-based place in it.
    ''' </summary>
    Private Sub AssertTracksDatMatchesIndexes(ByVal TrackCount As Integer)
        Dim Records() As Integer = Cartridge.ReadInt32s(Cartridge.Root & "tracks.dat")
        ' Each record is 8 Int32 values: playlist number and place, then a group and place for
        ' genre, artist and album.
        Assert.Equal(TrackCount * 8, Records.Length)
        For TrackID As Integer = 1 To TrackCount
            Dim Record As Integer = (TrackID - 1) * 8
            ' The playlist number is stored from 1 while the P files count from 0, hence the - 1.
            ' IndexOf is 0-based, hence the + 1, and a missing ID gives 0.
            Assert.Equal(Array.IndexOf(Cartridge.ReadInt32s(ProfileFolder & "P" & (Records(Record) - 1) & ".idx"), TrackID) + 1, Records(Record + 1))
            Dim Group As Integer = 0
            ' Group steps through 2, 4 and 6, reaching the genre, artist and album pairs in turn.
            For Each Folder As String In {"Genres", "Artists", "Albums"}
                Group += 2
                ' Group numbers in tracks.dat match the 1-based .idx file names.
                Dim GroupIDs() As Integer = Cartridge.ReadInt32s(ProfileFolder & Folder & "/" & Records(Record + Group) & ".idx")
                Assert.Equal(Array.IndexOf(GroupIDs, TrackID) + 1, Records(Record + Group + 1))
            Next
        Next
    End Sub
End Class
