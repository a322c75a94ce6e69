''' <summary>
''' TTS through the SpeechLib stand-in, and the phonetic dictionary.
''' </summary>
Public Class SpeechTests
    Private Const Folder As String = "/tmp/dms-speech"

    Public Sub New()
        If IO.Directory.Exists(Folder) Then IO.Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Sample rate, bits per sample and channels from a WAV header.
    ''' </summary>
    Private Function WaveFormat(ByVal FileName As String) As Integer()
        ' The offsets follow the canonical 44-byte RIFF/WAVE header: channels at 22 (Int16),
        ' sample rate at 24 (Int32) and bits per sample at 34 (Int16).
        Dim Header() As Byte = IO.File.ReadAllBytes(FileName)
        ' The values are returned as rate, bits, channels so the tests can compare them against
        ' arrays such as {8000, 8, 1}.
        Return {BitConverter.ToInt32(Header, 24), BitConverter.ToInt16(Header, 34), BitConverter.ToInt16(Header, 22)}
    End Function

    <Fact>
    Public Sub GetFormatsFillsListsOnly()
        Dim Box As New Windows.Forms.ComboBox
        Dim Other As New ArrayList
        Call New TTS().GetFormats(Box)
        ' Only a ComboBox receives the format names; an ArrayList passed the same way stays empty.
        Call New TTS().GetFormats(Other)
        Assert.Equal(36, Box.Items.Count)
        Assert.Equal("8kHz 8 Bit Mono", Box.Items(0))
        ' The list index is the format index that GenerateSpeech takes, so index 0 is 8000/8/1 and
        ' index 35 is 48000/16/2, as the next test checks.
        Assert.Equal("44kHz 16 Bit Mono", Box.Items(30))
        Assert.Equal("48kHz 16 Bit Stereo", Box.Items(35))
        Assert.Empty(Other)
    End Sub

    <Fact>
    Public Sub GenerateSpeechWritesTheChosenFormat()
        Dim Speech As New TTS
        ' The path uses backslashes and a missing subfolder, yet the file is read back with
        ' forward slashes, so the assertion expects TTS to convert the separators and create the
        ' directory.
        Assert.True(Speech.GenerateSpeech("", "eight bit", 0, Folder & "\new\low.wav", 0))
        Assert.Equal({8000, 8, 1}, WaveFormat(Folder & "/new/low.wav"))
        Assert.True(Speech.GenerateSpeech("", "stereo", 5, Folder & "\high.wav", 35))
        Assert.Equal({48000, 16, 2}, WaveFormat(Folder & "/high.wav"))
        ' A 44-byte header alone would pass the format check, so the size proves that audio
        ' samples were written.
        Assert.True(New IO.FileInfo(Folder & "/high.wav").Length > 10000)
    End Sub

    <Fact>
    Public Sub GenerateSpeechFallsBackToTheDefaultFormatAndVoice()
        ' An unknown voice name and format index -1 both fall back, and the default format is
        ' 44100 Hz, 16 bit, mono.
        Assert.True(New TTS().GenerateSpeech("No Such Voice", "default", 0, Folder & "\default.wav", -1))
        Assert.Equal({44100, 16, 1}, WaveFormat(Folder & "/default.wav"))
    End Sub

    <Fact>
    Public Sub GenerateSpeechRejectsUnknownFormatsAndSpeaksAloudWithoutAFile()
        ' Index 36 is one past the last of the 36 formats.
        Assert.Throws(Of IndexOutOfRangeException)(Function() New TTS().GenerateSpeech("", "text", 0, Folder & "\bad.wav", 36))
        ' With no file name, the text is spoken instead of written, so the folder must still be
        ' absent afterwards.
        Assert.True(New TTS().GenerateSpeech("", "aloud", 0))
        Assert.False(IO.Directory.Exists(Folder))
    End Sub

    <Fact>
    Public Sub GenerateSpeechRaisesStreamEvents()
        Dim Events As New List(Of String)
        Dim Speech As New TTS
        AddHandler Speech.StreamStarted, Sub(Position) Events.Add("Started")
        AddHandler Speech.StreamStopped, Sub(Position) Events.Add("Stopped")
        Speech.GenerateSpeech("", "events", 0, Folder & "\events.wav")
        ' Each event fires exactly once, Started before Stopped.
        Assert.Equal({"Started", "Stopped"}, Events)
    End Sub

    <Fact>
    Public Sub LoadDictionaryReadsUpToTheFirstGap()
        IO.Directory.CreateDirectory(Folder)
        ' Entry 2 has only a keyword, and entry 3 is missing, so loading stops there and entry 4
        ' is never read.
        IO.File.WriteAllText(Folder & "/dictionary.ini", "[Dictionary]" & vbCrLf & "Dictionary_Keyword_1=ACDC" & vbCrLf & "Dictionary_Phonetic_1=A C D C" & vbCrLf & "Dictionary_Keyword_2=Vol" & vbCrLf & "Dictionary_Keyword_4=Late" & vbCrLf & "Dictionary_Phonetic_4=Lait" & vbCrLf)
        Dim Dictionary As New PhoneticDictionary
        Assert.True(Dictionary.LoadDictionary(Folder & "/dictionary.ini"))
        Assert.Equal(2, Dictionary.Dictionary.Count)
        ' The lookup ignores case: "acdc" finds the entry stored as "ACDC".
        Assert.Equal("A C D C", Dictionary.GetKeywordPhonetic("acdc"))
        ' A keyword with no phonetic, or no entry at all, comes back unchanged.
        Assert.Equal("Vol", Dictionary.GetKeywordPhonetic("Vol"))
        Assert.Equal("Late", Dictionary.GetKeywordPhonetic("Late"))
        Assert.False(New PhoneticDictionary().LoadDictionary(Folder & "/missing.ini"))
    End Sub

    <Fact>
    Public Sub SaveDictionaryNumbersEntriesFromOne()
        Dim Dictionary As New PhoneticDictionary
        Dictionary.DictionaryPath = Folder & "\saved.ini"
        For Each Pair As String() In {({"Zep", "Zepp"}), ({"Gnr", "Guns and roses"})}
            Dim Item As New PhoneticItem
            Item.Keyword = Pair(0)
            Item.Phonetic = Pair(1)
            ' Dictionary is a keyed, one-based collection, and it is saved in insertion order, so
            ' "Gnr" becomes entry 2.
            Dictionary.Dictionary.Add(Item, Item.Keyword)
        Next
        IO.Directory.CreateDirectory(Folder)
        Assert.True(Dictionary.SaveDictionary())
        Dim Ini As New IniFile(Folder & "/saved.ini")
        Assert.Equal("Gnr", Ini.GetString("Dictionary", "Dictionary_Keyword_2", ""))
        Assert.Equal("Guns and roses", Ini.GetString("Dictionary", "Dictionary_Phonetic_2", ""))
        Dim Loaded As New PhoneticDictionary
        Assert.True(Loaded.LoadDictionary(Folder & "/saved.ini"))
        Assert.Equal("Zepp", Loaded.GetKeywordPhonetic("Zep"))
        ' Saving fewer entries removes the old higher-numbered ones.
        Loaded.Dictionary.Remove("Gnr")
        Loaded.SaveDictionary()
        ' The same IniFile object sees the rewritten file; key 2 is gone, so the default is
        ' returned.
        Assert.Equal("none", Ini.GetString("Dictionary", "Dictionary_Keyword_2", "none"))
        Assert.True(Loaded.LoadDictionary(Folder & "/saved.ini"))
        ' Reloading into the same object gives one entry, so LoadDictionary replaces the old
        ' contents rather than adding to them.
        Assert.Equal(1, Loaded.Dictionary.Count)
    End Sub

    <Fact>
    Public Sub GetPhoneticsRewritesDotsAndKeywords()
        Dim Dictionary As New PhoneticDictionary
        Dim Item As New PhoneticItem
        Item.Keyword = "ACDC"
        Item.Phonetic = "A C D C"
        Dictionary.Dictionary.Add(Item, Item.Keyword)
        ' "acdc" is replaced, "Vol." loses its dot, and "3.5" becomes "3 dot 5"; the text is
        ' lowercased here, where a keyword matched.
        Assert.Equal("best of a c d c vol 2 v3 dot 5", Dictionary.GetPhonetics("Best of acdc Vol. 2 v3.5"))
        ' No keyword matched here, and the case is kept.
        Assert.Equal("Mr Big", Dictionary.GetPhonetics("Mr. Big"))
        Dim Copy As PhoneticDictionary = Dictionary.Clone()
        ' Changing the copy's item leaves the original's item untouched, so Clone copies the items
        ' themselves.
        CType(Copy.Dictionary(1), PhoneticItem).Phonetic = "changed"
        Assert.Equal("A C D C", Dictionary.GetKeywordPhonetic("ACDC"))
        Assert.Equal("changed", Copy.GetKeywordPhonetic("ACDC"))
    End Sub
End Class
