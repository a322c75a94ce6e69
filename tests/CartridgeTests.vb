''' <summary>
''' Opening, switching, synching and updating a profile on the stand-in drive /E\.
''' </summary>
Public Class CartridgeTests
    Inherits LaidOutCartridge

    <Fact>
    Public Sub OpenLoadsTheActiveProfile()
        ' Only the number of .pbx files counts: this one makes P2.pbx be looked for, and skipped.
        IO.File.WriteAllText(Cartridge.Root & "Profiles/Rock/extra.pbx", "")
        Dim Cart As DMS = Cartridge.Open(New RecordingForm)
        Assert.Equal("Rock", Cart.ActiveProfileName)
        ' GetAlbumByPosition counts from 1, so position 1 is the playlist read from P0, and only
        ' the two playlists whose files exist are loaded.
        Assert.Equal(2, Cart.Albums.Count)
        Dim First As Album = Cart.Albums.GetAlbumByPosition(1)
        Assert.Equal("Playlist0", First.Name)
        Assert.Equal(2, First.AlbumTracks)
        ' The m3u entry /dos/data/Media_Rock/List0/b.mp3 comes back on the drive: the /dos/data/
        ' prefix gives way to /E\ and each slash becomes a backslash. Last picks b.mp3, the second
        ' track.
        Assert.Equal("/E\Media_Rock\List0\b.mp3", First.Tracks.Cast(Of Track)().Last().TrackDMSLocation)
        Assert.Equal("Playlist1", Cart.Albums.GetAlbumByPosition(2).Name)
        Dim Ini As New IniFile(Cartridge.Root & "Profiles/Profiles.ini")
        ' The ini held only [Profiles] and active_profile, so opening wrote these Rock keys:
        ' num_discs as 0 and the other three as empty strings. An absent key would return the
        ' default Nothing, which would not equal "".
        Assert.Equal("0", Ini.GetString("Rock", "num_discs", Nothing))
        For Each Key As String In {"Startup_sound", "pattern", "album_seek"}
            Assert.Equal("", Ini.GetString("Rock", Key, Nothing))
        Next
    End Sub

    <Fact>
    Public Sub OpenFallsBackToDefaultAndFailsOnAnUnknownDrive()
        ' The ini names no active profile, though Rock is still laid out by the base constructor,
        ' so opening picks the profile named Default.
        Cartridge.WriteIni("[Profiles]")
        Cartridge.LayOut("Default", {"d.mp3"})
        Assert.Equal("Default", Cartridge.Open(New RecordingForm).ActiveProfileName)
        ' /Q\ has nothing behind it, so the constructor throws a plain Exception whose message
        ' begins with Failed to locate. Assert.Throws accepts only that exact type, not a
        ' subclass.
        Dim Failure As Exception = Assert.Throws(Of Exception)(Function() New DMS("/Q\", "", New RecordingForm, Cartridge.MediaPath, "", False))
        Assert.StartsWith("Failed to locate", Failure.Message)
    End Sub

    <Fact>
    Public Sub SwitchProfileLoadsAnotherProfileAndKeepsTheOldOneOnFailure()
        Cartridge.LayOut("Jazz", {"j1.mp3", "j2.mp3", "j3.mp3"})
        Cartridge.LayOut("Bad", {"x.mp3"})
        Dim Cart As DMS = Cartridge.Open(New RecordingForm)
        Cart.SwitchProfile("Jazz", False)
        Assert.Equal("Jazz", Cart.ActiveProfileName)
        ' Albums(n) counts from 0, unlike GetAlbumByPosition, so this is Jazz's one playlist with
        ' its three tracks.
        Assert.Equal(3, Cart.Albums(0).AlbumTracks)
        Dim Ini As New IniFile(Cartridge.Root & "Profiles/Profiles.ini")
        ' num_discs for Bad is made a non-number. The failure message quotes the bad value, and
        ' the failed switch leaves Jazz active.
        Ini.WriteString("Bad", "num_discs", "two")
        Dim Failure As Exception = Assert.Throws(Of Exception)(Sub() Cart.SwitchProfile("Bad", False))
        Assert.Contains("two", Failure.Message)
        Assert.Equal("Jazz", Cart.ActiveProfileName)
    End Sub

    <Fact>
    Public Sub SynchFromDMSCopiesTracksPlaylistsAndPBXFiles()
        Dim Form As New RecordingForm
        Cartridge.Open(Form).Synch(DMS.SynchType.SynchType_From_DMS)
        Assert.Equal({"Initialised 2", "Changed Playlist0 1/2 a.mp3", "Copied 11/11", "Changed Playlist0 2/2 b.mp3", "Copied 11/11", "Changed Playlist1 1/1 c.mp3", "Copied 11/11", "Completed"}, Form.Calls)
        Assert.Equal("audio b.mp3", IO.File.ReadAllText(Cartridge.MediaFolder & "Playlist0/b.mp3"))
        Assert.Equal("audio c.mp3", IO.File.ReadAllText(Cartridge.MediaFolder & "Playlist1/c.mp3"))
        Dim LocalM3u As String = IO.File.ReadAllText(Cartridge.MediaFolder & "_Local_Playlists/P0.m3u")
        ' The local playlist points each track at its copy under MediaPath, written with
        ' backslashes, one line per track after the #EXTM3U header.
        Assert.Equal("#EXTM3U" & vbCrLf & Cartridge.MediaPath & "\Playlist0\a.mp3" & vbCrLf & Cartridge.MediaPath & "\Playlist0\b.mp3" & vbCrLf, LocalM3u)
        ' The drive's "/E\" has its slash turned too, which under MONO_IOMAP still names /E.
        Assert.Contains("\E\Media_Rock\List1\c.mp3", IO.File.ReadAllText(Cartridge.MediaFolder & "_DMS_Playlists/P1.m3u"))
        ' The .pbx file is copied byte for byte, keeping the text pbx 1 that LayOut wrote.
        Assert.Equal("pbx 1", IO.File.ReadAllText(Cartridge.MediaFolder & "_Local_Playlists/P1.pbx"))
    End Sub

    <Fact>
    Public Sub SynchFromDMSCopiesOnlyTheSelectedPlaylist()
        Dim Cart As DMS = Cartridge.Open(New RecordingForm)
        ' The copy folder drops the colon, and the local playlist points into it.
        Cart.Albums(1).Name = "Disc: 1"
        ' {1} is a 0-based index selecting the second playlist, so only its folder and local files
        ' are written.
        Cart.Synch(DMS.SynchType.SynchType_From_DMS, {1})
        Assert.True(IO.File.Exists(Cartridge.MediaFolder & "Disc 1/c.mp3"))
        Assert.Contains(Cartridge.MediaPath & "\Disc 1\c.mp3", IO.File.ReadAllText(Cartridge.MediaFolder & "_Local_Playlists/P1.m3u"))
        Assert.False(IO.Directory.Exists(Cartridge.MediaFolder & "Playlist0"))
        Assert.False(IO.File.Exists(Cartridge.MediaFolder & "_Local_Playlists/P0.pbx"))
    End Sub

    <Fact>
    Public Sub SynchFromDMSCopiesOnlyWhenTheCartridgeFileIsNewer()
        Dim Form As New RecordingForm
        Dim Cart As DMS = Cartridge.Open(Form)
        Cart.Synch(DMS.SynchType.SynchType_From_DMS)
        Dim Stamp As New Date(2026, 1, 1)
        ' a.mp3 gets the same time on both sides, so it is skipped. b.mp3 on the drive is made an
        ' hour newer than now, so it is copied again. c.mp3's copy was written after its drive
        ' file, so it is skipped too.
        IO.File.SetLastWriteTime(Cartridge.Root & "Media_Rock/List0/a.mp3", Stamp)
        IO.File.SetLastWriteTime(Cartridge.MediaFolder & "Playlist0/a.mp3", Stamp)
        IO.File.SetLastWriteTime(Cartridge.Root & "Media_Rock/List0/b.mp3", Date.Now.AddHours(1))
        Form.Calls.Clear()
        Cart.Synch(DMS.SynchType.SynchType_From_DMS)
        ' Changed still fires for every track; only the Copied lines of skipped tracks disappear.
        Assert.Equal({"Initialised 2", "Changed Playlist0 1/2 a.mp3", "Changed Playlist0 2/2 b.mp3", "Copied 11/11", "Changed Playlist1 1/1 c.mp3", "Completed"}, Form.Calls)
    End Sub

    <Fact>
    Public Sub SynchFromDMSSkipsMissingTracksAndReportsFailedCopies()
        ' With a.mp3 gone from the drive, its Changed line still appears, but neither Copied nor
        ' Error follows.
        IO.File.Delete(Cartridge.Root & "Media_Rock/List0/a.mp3")
        ' A folder standing where c.mp3 would be copied makes that copy fail. Error gives playlist
        ' 2 and track 1, both counting from 1, and no Completed follows.
        IO.Directory.CreateDirectory(Cartridge.MediaFolder & "Playlist1/c.mp3")
        Dim Form As New RecordingForm
        Cartridge.Open(Form).Synch(DMS.SynchType.SynchType_From_DMS)
        Assert.Equal({"Initialised 2", "Changed Playlist0 1/2 a.mp3", "Changed Playlist0 2/2 b.mp3", "Copied 11/11", "Changed Playlist1 1/1 c.mp3", "Error 2 1"}, Form.Calls)
    End Sub

    <Fact>
    Public Sub SynchPBXCopiesOnlyThePBXFiles()
        Cartridge.Open(New RecordingForm).Synch(DMS.SynchType.SynchType_PBX)
        ' Exactly the two .pbx files end up under MediaFolder, both in _Local_Playlists. Sorting
        ' keeps the comparison independent of the order GetFiles returns.
        Assert.Equal({Cartridge.MediaFolder & "_Local_Playlists/P0.pbx", Cartridge.MediaFolder & "_Local_Playlists/P1.pbx"}, IO.Directory.GetFiles(Cartridge.MediaFolder, "*", IO.SearchOption.AllDirectories).OrderBy(Function(Name) Name))
    End Sub

    <Fact>
    Public Sub SynchFromPCCopiesTheFormsPlaylistsToTheDrive()
        Dim Library As String = "/tmp/dms-pc"
        If IO.Directory.Exists(Library) Then IO.Directory.Delete(Library, True)
        IO.Directory.CreateDirectory(Library & "/Lists")
        IO.Directory.CreateDirectory(Library & "/Music/Band")
        IO.File.WriteAllText(Library & "/Music/Band/x.mp3", "pc x")
        ' The src is relative to the Lists folder and uses backslashes, so ..\Music\Band\x.mp3
        ' names the file written above.
        IO.File.WriteAllText(Library & "/Lists/mix.wpl", "<smil><head>" & vbCrLf & "<title>Mix</title>" & vbCrLf & "<media src=""..\Music\Band\x.mp3""/>" & vbCrLf & "</head></smil>" & vbCrLf)
        Dim Mix As Album = New WinPlaylist("").GetAlbumInfo(Library & "/Lists/mix.wpl")
        ' Key and location are set to the backslashed path before ReadTracks reads the entries.
        Mix.AlbumKey = Library & "\Lists\mix.wpl"
        Mix.PlayListLocation = Mix.AlbumKey
        Mix.ReadTracks("")
        Dim Form As New RecordingForm
        Form.Playlists = New Collection
        Form.Playlists.Add(Mix)
        Dim Cart As DMS = Cartridge.Open(Form)
        ' The form's SynchRequestPlaylist hands back its Playlists, so the PC-side playlists come
        ' from Form.Playlists.
        Cart.Synch(DMS.SynchType.SynchType_From_PC, , Library)
        ' The track lands under Media_Rock with its path below Library kept. pc x is 4 bytes,
        ' hence Copied 4/4.
        Assert.Equal("pc x", IO.File.ReadAllText(Cartridge.Root & "Media_Rock/Music/Band/x.mp3"))
        Assert.Equal({"Initialised 1", "Changed Mix 1/1 x.mp3", "Copied 4/4", "Completed"}, Form.Calls)
        Form.Playlists = Nothing
        ' With Playlists set to Nothing, the form hands back Nothing, and the synch throws instead
        ' of copying.
        Dim Failure As Exception = Assert.Throws(Of Exception)(Sub() Cart.Synch(DMS.SynchType.SynchType_From_PC, , Library))
        Assert.EndsWith("did not provide a media collection.", Failure.Message)
    End Sub

    <Fact>
    Public Sub IniFileFollowsWindowsRules()
        ' settings.ini does not exist yet, so the default comes back.
        Dim Ini As New IniFile(Cartridge.Root & "settings.ini")
        Assert.Equal("none", Ini.GetString("Section", "Key", "none"))
        IO.File.WriteAllText(Cartridge.Root & "settings.ini", "[Section]" & vbCrLf & "Key=old" & vbCrLf & "Other=kept" & vbCrLf & "Count=x" & vbCrLf)
        ' Section and key names match regardless of case, so this overwrites Key in [Section] and
        ' leaves Other in place.
        Ini.WriteString("SECTION", "key", "new")
        ' A section that is not yet in the file is added on write.
        Ini.WriteInteger("Added", "Count", 7)
        Assert.Equal("new", Ini.GetString("section", "KEY", ""))
        Assert.Equal("kept", Ini.GetString("Section", "Other", ""))
        Assert.Equal(7, Ini.GetInteger("Added", "Count", 0))
        ' Count=x in [Section] is not an integer, so the default 3 comes back.
        Assert.Equal(3, Ini.GetInteger("Section", "Count", 3))
        Assert.Equal("none", Ini.GetString("Section", "Missing", "none"))
    End Sub

    <Fact>
    Public Sub FileCopyReportsEachBlock()
        ' 150000 bytes copied in blocks of 65536 give two full blocks, reaching 65536 and 131072,
        ' then an 18928-byte remainder reaching 150000. Each block raises one progress event.
        IO.File.WriteAllBytes(Cartridge.Root & "big.bin", New Byte(149999) {})
        Dim Copier As New FileCopy
        Dim Progress As New List(Of String)
        AddHandler Copier.ProgressChanged, Sub(ByRef Sender As FileCopy) Progress.Add(Sender.BytesCopied & "/" & Sender.TotalBytes)
        Copier.SourceURL = Cartridge.Drive & "big.bin"
        Copier.DestPath = Cartridge.Drive & "copy.bin"
        Copier.DownloadFile("", "")
        Assert.Equal({"65536/150000", "131072/150000", "150000/150000"}, Progress)
        Assert.Equal(150000, New IO.FileInfo(Cartridge.Root & "copy.bin").Length)
    End Sub

    <Fact>
    Public Sub UpdateProfileWritesTheProfileKeys()
        Dim Cart As DMS = Cartridge.Open(New RecordingForm)
        ' UpdateProfile writes UpdateDiscs as num_discs in the active profile's section, and
        ' writes the product keys in [product].
        Cart.ActiveProfile.UpdateDiscs = 5
        Cart.ActiveProfile.UpdateProfile()
        Dim Ini As New IniFile(Cartridge.Root & "Profiles/Profiles.ini")
        Assert.Equal(5, Ini.GetInteger("Rock", "num_discs", 0))
        Assert.Equal("PhatHack Media Manager", Ini.GetString("product", "product_name", ""))
        Assert.Equal("4,0,0,7", Ini.GetString("product", "product_version", ""))
        ' A Profile built with an empty name counts as no active profile, so updating it throws.
        Dim Failure As Exception = Assert.Throws(Of Exception)(Sub() Call New Profile("").UpdateProfile())
        Assert.Equal("There is no profile active.", Failure.Message)
    End Sub
End Class
