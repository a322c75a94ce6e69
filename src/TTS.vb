''' <summary>
''' Wraps a SAPI SpVoice so text can be spoken with a named voice and rate, either to the default
''' audio output or into a wave file in one of 36 formats. The constructor fills two parallel
''' arrays, display strings and SAPI format types, that share one index. GetFormats puts the strings
''' into a list control, so a selected index can be passed straight to GenerateSpeech as
''' DefaultAudioFormat. Each GenerateSpeech call stores its voice in the WithEvents field, and the
''' voice's start and end stream events are raised again as StreamStarted and StreamStopped.
''' </summary>
Public Class TTS
    ''' <summary>
    ''' Each GenerateSpeech call replaces this field, and VB moves the Handles wiring to the new
    ''' object, so events from an earlier voice are no longer relayed.
    ''' </summary>
    Private WithEvents TTSVoice As SpeechLib.SpVoice

    Public Event StreamStarted(ByVal StreamPosition As Object)
    Public Event StreamStopped(ByVal StreamPosition As Object)

    ''' <summary>
    ''' Sizes both format arrays with upper bound 35; a new format means raising this and filling
    ''' both arrays at the same index.
    ''' </summary>
    Public Const OutputFormats As Integer = 36         'CONSTANT: Current number of supported output formats, reflects the number of Enum members

    Public Sub GetFormats(ByVal ObjectToPopulate As Object)
        Dim intCount As Integer
        ' Any other control type is ignored; the items calls are late bound on Object.
        If TypeOf ObjectToPopulate Is ComboBox Or TypeOf ObjectToPopulate Is ListBox Then
            ' Clearing first keeps repeated calls from doubling the list, and keeps list position
            ' i matched to m_SupportedFormats(i).
            ObjectToPopulate.items.clear()
            For intCount = m_OutputFormats.GetLowerBound(0) To m_OutputFormats.GetUpperBound(0)
                'Each Format in m_OutputFormats
                ObjectToPopulate.items.add(m_OutputFormats(intCount))
            Next

        End If
    End Sub
    ''' <summary>
    ''' DefaultAudioFormat is an index into m_SupportedFormats, and 30 is "44kHz 16 Bit Mono". Any
    ''' value outside 0 to 35 other than -1 throws before the Try blocks. With no FileName the text
    ''' is spoken to the default output, and False is returned if Speak fails.
    ''' </summary>
    Public Function GenerateSpeech(ByVal SpeechVoice As String, _
                                    ByVal SpeechText As String, _
                                    ByVal SpeechRate As Integer, _
                                    Optional ByVal FileName As String = "", _
                                    Optional ByVal DefaultAudioFormat As Integer = 30) As Boolean
        Dim oVoice As New SpeechLib.SpVoice
        TTSVoice = oVoice
        Dim voices As SpeechLib.ISpeechObjectTokens = oVoice.GetVoices("", "")
        For Each token As SpeechLib.ISpeechObjectToken In voices
            ' Whole descriptions are compared, ignoring case, with no partial match; if none
            ' matches, the voice keeps its default.
            If token.GetDescription(0).ToUpper = SpeechVoice.ToUpper Then
                oVoice.Voice = token
                Exit For
            End If
        Next
        Dim fileMode As SpeechLib.SpeechStreamFileMode = SpeechLib.SpeechStreamFileMode.SSFMCreateForWrite
        Dim WaveStream As New SpeechLib.SpFileStream
        Dim oAudioFormat As New SpeechLib.SpAudioFormat
        ' SVSFIsXML makes Speak read SpeechText as markup, so tags in it steer the speech rather
        ' than being spoken.
        Dim SFlags As SpeechLib.SpeechVoiceSpeakFlags = SpeechLib.SpeechVoiceSpeakFlags.SVSFIsXML
        ' A list's SelectedIndex is -1 when nothing is selected, and that case falls back to index
        ' 30 here.
        If DefaultAudioFormat = -1 Then
            DefaultAudioFormat = 30
        End If
        ' The format is set even when no file is given, though that branch never uses the stream.
        oAudioFormat.Type = m_SupportedFormats(DefaultAudioFormat)
        WaveStream.Format = oAudioFormat
        ' VB string comparison treats Nothing as empty, so both Nothing and empty take the speaker
        ' branch.
        If FileName > "" Then
            ' This runs outside the Try, so an exception here reaches the caller instead of
            ' returning False.
            EnsureFilePathExists(FileName)
            Try
                ' SSFMCreateForWrite creates the file or overwrites an existing one.
                WaveStream.Open(FileName, fileMode)
                ' The output stream is attached after Open and before Speak, so all audio goes
                ' into the file.
                oVoice.AudioOutputStream = WaveStream
                oVoice.Rate = SpeechRate

                oVoice.Speak(SpeechText, SFlags)
                ' Blocking until speech is done means the Close below cannot cut off the end of
                ' the file.
                oVoice.WaitUntilDone(System.Threading.Timeout.Infinite)


                WaveStream.Close()
                Return True
            Catch errorData As Exception
                ' Any failure opening the file or speaking closes the stream and returns False with
                ' no detail.
                WaveStream.Close()
                Return False
            End Try
        Else
            oVoice.Rate = SpeechRate
            Try
                ' True here only means Speak did not throw; nothing waits on the voice in this
                ' branch.
                oVoice.Speak(SpeechText, SFlags)
            Catch e As Exception
                Return False
            End Try

            Return True
        End If
    End Function
    ''' <summary>
    ''' StreamNumber is dropped; listeners get only the position.
    ''' </summary>
    Private Sub TTSVoice_EndStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object) Handles TTSVoice.EndStream
        RaiseEvent StreamStopped(StreamPosition)
    End Sub

    Private Sub TTSVoice_StartStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object) Handles TTSVoice.StartStream
        RaiseEvent StreamStarted(StreamPosition)
    End Sub

    ''' <summary>
    ''' Filled by InitialiseOutputFormats and read by GetFormats.
    ''' </summary>
    Private m_OutputFormats(OutputFormats - 1) As String           'This holds the string versions of each output format
    ''' <summary>
    ''' Read by GenerateSpeech with the same index the list shows.
    ''' </summary>
    Private m_SupportedFormats(OutputFormats - 1) As SpeechLib.SpeechAudioFormatType          'This holds the SAPI enum member for each format

    ''' <summary>
    ''' The arrays must be filled here, before GetFormats or GenerateSpeech run, or they would hold
    ''' only default values.
    ''' </summary>
    Public Sub New()
        InitialiseOutputFormats()
    End Sub

    Private Sub InitialiseOutputFormats()
        'Set array values

        m_OutputFormats(0) = "8kHz 8 Bit Mono"
        ' Each sample rate takes four slots in the order 8 Bit Mono, 8 Bit Stereo, 16 Bit Mono, 16
        ' Bit Stereo, so index = 4 × rate group + slot; for example 30 = 4 × 7 + 2, the eighth
        ' rate (44kHz) at 16 Bit Mono.
        m_OutputFormats(1) = "8kHz 8 Bit Stereo"
        m_OutputFormats(2) = "8kHz 16 Bit Mono"
        m_OutputFormats(3) = "8kHz 16 Bit Stereo"

        m_OutputFormats(4) = "11kHz 8 Bit Mono"
        m_OutputFormats(5) = "11kHz 8 Bit Stereo"
        m_OutputFormats(6) = "11kHz 16 Bit Mono"
        m_OutputFormats(7) = "11kHz 16 Bit Stereo"

        m_OutputFormats(8) = "12kHz 8 Bit Mono"
        m_OutputFormats(9) = "12kHz 8 Bit Stereo"
        m_OutputFormats(10) = "12kHz 16 Bit Mono"
        m_OutputFormats(11) = "12kHz 16 Bit Stereo"

        m_OutputFormats(12) = "16kHz 8 Bit Mono"
        m_OutputFormats(13) = "16kHz 8 Bit Stereo"
        m_OutputFormats(14) = "16kHz 16 Bit Mono"
        m_OutputFormats(15) = "16kHz 16 Bit Stereo"

        m_OutputFormats(16) = "22kHz 8 Bit Mono"
        m_OutputFormats(17) = "22kHz 8 Bit Stereo"
        m_OutputFormats(18) = "22kHz 16 Bit Mono"
        m_OutputFormats(19) = "22kHz 16 Bit Stereo"

        m_OutputFormats(20) = "24kHz 8 Bit Mono"
        m_OutputFormats(21) = "24kHz 8 Bit Stereo"
        m_OutputFormats(22) = "24kHz 16 Bit Mono"
        m_OutputFormats(23) = "24kHz 16 Bit Stereo"

        m_OutputFormats(24) = "32kHz 8 Bit Mono"
        m_OutputFormats(25) = "32kHz 8 Bit Stereo"
        m_OutputFormats(26) = "32kHz 16 Bit Mono"
        m_OutputFormats(27) = "32kHz 16 Bit Stereo"

        m_OutputFormats(28) = "44kHz 8 Bit Mono"
        m_OutputFormats(29) = "44kHz 8 Bit Stereo"
        m_OutputFormats(30) = "44kHz 16 Bit Mono"
        m_OutputFormats(31) = "44kHz 16 Bit Stereo"

        m_OutputFormats(32) = "48kHz 8 Bit Mono"
        m_OutputFormats(33) = "48kHz 8 Bit Stereo"
        m_OutputFormats(34) = "48kHz 16 Bit Mono"
        m_OutputFormats(35) = "48kHz 16 Bit Stereo"

        'Now set the corresponding SAPI formats enumeration members
        m_SupportedFormats(0) = SpeechLib.SpeechAudioFormatType.SAFT8kHz8BitMono
        ' This order must match the strings above exactly, or a file would be written in a
        ' different format from the one chosen in the list.
        m_SupportedFormats(1) = SpeechLib.SpeechAudioFormatType.SAFT8kHz8BitStereo
        m_SupportedFormats(2) = SpeechLib.SpeechAudioFormatType.SAFT8kHz16BitMono
        m_SupportedFormats(3) = SpeechLib.SpeechAudioFormatType.SAFT8kHz16BitStereo

        m_SupportedFormats(4) = SpeechLib.SpeechAudioFormatType.SAFT11kHz8BitMono
        m_SupportedFormats(5) = SpeechLib.SpeechAudioFormatType.SAFT11kHz8BitStereo
        m_SupportedFormats(6) = SpeechLib.SpeechAudioFormatType.SAFT11kHz16BitMono
        m_SupportedFormats(7) = SpeechLib.SpeechAudioFormatType.SAFT11kHz16BitStereo

        m_SupportedFormats(8) = SpeechLib.SpeechAudioFormatType.SAFT12kHz8BitMono
        m_SupportedFormats(9) = SpeechLib.SpeechAudioFormatType.SAFT12kHz8BitStereo
        m_SupportedFormats(10) = SpeechLib.SpeechAudioFormatType.SAFT12kHz16BitMono
        m_SupportedFormats(11) = SpeechLib.SpeechAudioFormatType.SAFT12kHz16BitStereo

        m_SupportedFormats(12) = SpeechLib.SpeechAudioFormatType.SAFT16kHz8BitMono
        m_SupportedFormats(13) = SpeechLib.SpeechAudioFormatType.SAFT16kHz8BitStereo
        m_SupportedFormats(14) = SpeechLib.SpeechAudioFormatType.SAFT16kHz16BitMono
        m_SupportedFormats(15) = SpeechLib.SpeechAudioFormatType.SAFT16kHz16BitStereo

        m_SupportedFormats(16) = SpeechLib.SpeechAudioFormatType.SAFT22kHz8BitMono
        m_SupportedFormats(17) = SpeechLib.SpeechAudioFormatType.SAFT22kHz8BitStereo
        m_SupportedFormats(18) = SpeechLib.SpeechAudioFormatType.SAFT22kHz16BitMono
        m_SupportedFormats(19) = SpeechLib.SpeechAudioFormatType.SAFT22kHz16BitStereo

        m_SupportedFormats(20) = SpeechLib.SpeechAudioFormatType.SAFT24kHz8BitMono
        m_SupportedFormats(21) = SpeechLib.SpeechAudioFormatType.SAFT24kHz8BitStereo
        m_SupportedFormats(22) = SpeechLib.SpeechAudioFormatType.SAFT24kHz16BitMono
        m_SupportedFormats(23) = SpeechLib.SpeechAudioFormatType.SAFT24kHz16BitStereo

        m_SupportedFormats(24) = SpeechLib.SpeechAudioFormatType.SAFT32kHz8BitMono
        m_SupportedFormats(25) = SpeechLib.SpeechAudioFormatType.SAFT32kHz8BitStereo
        m_SupportedFormats(26) = SpeechLib.SpeechAudioFormatType.SAFT32kHz16BitMono
        m_SupportedFormats(27) = SpeechLib.SpeechAudioFormatType.SAFT32kHz16BitStereo

        m_SupportedFormats(28) = SpeechLib.SpeechAudioFormatType.SAFT44kHz8BitMono
        m_SupportedFormats(29) = SpeechLib.SpeechAudioFormatType.SAFT44kHz8BitStereo
        m_SupportedFormats(30) = SpeechLib.SpeechAudioFormatType.SAFT44kHz16BitMono
        m_SupportedFormats(31) = SpeechLib.SpeechAudioFormatType.SAFT44kHz16BitStereo

        ' The 48kHz group fills indices 32 to 35, which ends at OutputFormats - 1.
        m_SupportedFormats(32) = SpeechLib.SpeechAudioFormatType.SAFT48kHz8BitMono
        m_SupportedFormats(33) = SpeechLib.SpeechAudioFormatType.SAFT48kHz8BitStereo
        m_SupportedFormats(34) = SpeechLib.SpeechAudioFormatType.SAFT48kHz16BitMono
        m_SupportedFormats(35) = SpeechLib.SpeechAudioFormatType.SAFT48kHz16BitStereo

    End Sub

End Class
