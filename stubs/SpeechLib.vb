' Stand-in for the Windows speech API (SAPI's SpeechLib), with only the members TTS.vb uses. The
' speaking is handed to espeak-ng, whose voices these are, and sox turns its output into the
' rate, bits and channels of the stream's SpeechAudioFormatType.
Namespace SpeechLib

    Public Enum SpeechVoiceSpeakFlags
        SVSFDefault = 0
        SVSFlagsAsync = 1
        SVSFIsXML = 8
    End Enum

    Public Enum SpeechStreamFileMode
        SSFMOpenForRead = 0
        SSFMCreateForWrite = 3
    End Enum

    ''' <summary>
    ''' From SAFT8kHz8BitMono on, each rate has 8 bit mono, 8 bit stereo, 16 bit mono and 16 bit
    ''' stereo in turn, so the value alone gives rate, bits and channels.
    ''' </summary>
    Public Enum SpeechAudioFormatType
        SAFT8kHz8BitMono = 4
        SAFT8kHz8BitStereo
        SAFT8kHz16BitMono
        SAFT8kHz16BitStereo
        SAFT11kHz8BitMono
        SAFT11kHz8BitStereo
        SAFT11kHz16BitMono
        SAFT11kHz16BitStereo
        SAFT12kHz8BitMono
        SAFT12kHz8BitStereo
        SAFT12kHz16BitMono
        SAFT12kHz16BitStereo
        SAFT16kHz8BitMono
        SAFT16kHz8BitStereo
        SAFT16kHz16BitMono
        SAFT16kHz16BitStereo
        SAFT22kHz8BitMono
        SAFT22kHz8BitStereo
        SAFT22kHz16BitMono
        SAFT22kHz16BitStereo
        SAFT24kHz8BitMono
        SAFT24kHz8BitStereo
        SAFT24kHz16BitMono
        SAFT24kHz16BitStereo
        SAFT32kHz8BitMono
        SAFT32kHz8BitStereo
        SAFT32kHz16BitMono
        SAFT32kHz16BitStereo
        SAFT44kHz8BitMono
        SAFT44kHz8BitStereo
        SAFT44kHz16BitMono
        SAFT44kHz16BitStereo
        SAFT48kHz8BitMono
        SAFT48kHz8BitStereo
        SAFT48kHz16BitMono
        SAFT48kHz16BitStereo
    End Enum

    Public Interface ISpeechObjectToken
        Function GetDescription(ByVal Locale As Integer) As String
    End Interface

    Public Interface ISpeechObjectTokens
        Inherits IEnumerable
    End Interface

    ''' <summary>
    ''' One espeak-ng voice: its name is the description, its language the id given to -v.
    ''' </summary>
    Public Class SpObjectToken
        Implements ISpeechObjectToken
        Private m_Description As String = ""
        Private m_Id As String = ""

        Public Sub New(ByVal Description As String, ByVal Id As String)
            m_Description = Description
            m_Id = Id
        End Sub

        Public Function GetDescription(ByVal Locale As Integer) As String Implements ISpeechObjectToken.GetDescription
            Return m_Description
        End Function

        Public ReadOnly Property Id() As String
            Get
                Return m_Id
            End Get
        End Property
    End Class

    Public Class SpObjectTokens
        Inherits ArrayList
        Implements ISpeechObjectTokens
    End Class

    Public Class SpAudioFormat
        Private m_Type As SpeechAudioFormatType = SpeechAudioFormatType.SAFT22kHz16BitMono

        Public Property Type() As SpeechAudioFormatType
            Get
                Return m_Type
            End Get
            Set(ByVal Value As SpeechAudioFormatType)
                m_Type = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A file the voice writes its WAV into.
    ''' </summary>
    Public Class SpFileStream
        Private m_Format As New SpAudioFormat
        Private m_Stream As IO.FileStream

        Public Property Format() As SpAudioFormat
            Get
                Return m_Format
            End Get
            Set(ByVal Value As SpAudioFormat)
                m_Format = Value
            End Set
        End Property

        Public ReadOnly Property BaseStream() As IO.FileStream
            Get
                Return m_Stream
            End Get
        End Property

        Public Sub Open(ByVal FileName As String, Optional ByVal FileMode As SpeechStreamFileMode = SpeechStreamFileMode.SSFMOpenForRead)
            If FileMode = SpeechStreamFileMode.SSFMCreateForWrite Then
                m_Stream = New IO.FileStream(FileName, IO.FileMode.Create)
            Else
                m_Stream = New IO.FileStream(FileName, IO.FileMode.Open)
            End If
        End Sub

        Public Sub Close()
            If m_Stream IsNot Nothing Then m_Stream.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Speaks through espeak-ng: aloud, or into AudioOutputStream when one is set. Speaking is
    ''' done when Speak returns.
    ''' </summary>
    Public Class SpVoice
        Private m_Voice As ISpeechObjectToken = Nothing
        Private m_AudioOutputStream As SpFileStream = Nothing
        Private m_Rate As Integer = 0
        Private m_StreamNumber As Integer = 0

        Public Event StartStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object)
        Public Event EndStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object)

        Public Property Voice() As ISpeechObjectToken
            Get
                Return m_Voice
            End Get
            Set(ByVal Value As ISpeechObjectToken)
                m_Voice = Value
            End Set
        End Property

        Public Property AudioOutputStream() As SpFileStream
            Get
                Return m_AudioOutputStream
            End Get
            Set(ByVal Value As SpFileStream)
                m_AudioOutputStream = Value
            End Set
        End Property

        ''' <summary>
        ''' -10 to 10, as in SAPI; 0 is espeak-ng's 175 words a minute.
        ''' </summary>
        Public Property Rate() As Integer
            Get
                Return m_Rate
            End Get
            Set(ByVal Value As Integer)
                m_Rate = Value
            End Set
        End Property

        ''' <summary>
        ''' Both attribute arguments are ignored in this stub, so every voice espeak-ng lists is
        ''' returned, where SAPI filters by them.
        ''' </summary>
        Public Function GetVoices(ByVal RequiredAttributes As String, ByVal OptionalAttributes As String) As ISpeechObjectTokens
            Dim Voices As New SpObjectTokens
            Dim Lines() As String = RunTool("espeak-ng", "--voices", Nothing).Split(Chr(10))
            For Each Line As String In Lines
                Dim Fields() As String = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If Fields.Length >= 5 And Line.Trim.StartsWith("Pty") = False Then Voices.Add(New SpObjectToken(Fields(3), Fields(1)))
            Next
            Return Voices
        End Function

        ''' <summary>
        ''' SVSFlagsAsync is ignored: Speak runs espeak-ng to the end before returning, unlike SAPI,
        ''' where an asynchronous call returns at once. StartStream and EndStream are both raised
        ''' inside the call.
        ''' </summary>
        Public Function Speak(ByVal Text As String, Optional ByVal Flags As SpeechVoiceSpeakFlags = SpeechVoiceSpeakFlags.SVSFDefault) As Integer
            m_StreamNumber += 1
            RaiseEvent StartStream(m_StreamNumber, 0)
            ' Rate maps linearly to words a minute: -10 gives 75 and 10 gives 275.
            Dim Arguments As String = "--stdin -s " & (175 + m_Rate * 10)
            If m_Voice IsNot Nothing Then Arguments &= " -v " & CType(m_Voice, SpObjectToken).Id
            If (Flags And SpeechVoiceSpeakFlags.SVSFIsXML) <> 0 Then Arguments &= " -m"
            Dim Position As Long = 0
            If m_AudioOutputStream Is Nothing Then
                RunTool("espeak-ng", Arguments, Text)
            Else
                Dim Spoken As String = IO.Path.GetTempFileName()
                Dim Converted As String = IO.Path.GetTempFileName()
                Try
                    RunTool("espeak-ng", Arguments & " -w """ & Spoken & """", Text)
                    Dim FormatIndex As Integer = m_AudioOutputStream.Format.Type - SpeechAudioFormatType.SAFT8kHz8BitMono
                    Dim Rates() As Integer = {8000, 11025, 12000, 16000, 22050, 24000, 32000, 44100, 48000}
                    ' The offset from SAFT8kHz8BitMono gives the format: SAFT22kHz16BitMono is
                    ' index 18, so 18 \ 4 = 4 picks 22050 Hz, (18 And 2) <> 0 picks 16 bits and
                    ' (18 And 1) = 0 picks one channel.
                    RunTool("sox", "-t wav """ & Spoken & """ -r " & Rates(FormatIndex \ 4) & " -b " & IIf((FormatIndex And 2) = 0, 8, 16) & " -c " & ((FormatIndex And 1) + 1) & " -t wav """ & Converted & """", Nothing)
                    Dim Wave() As Byte = IO.File.ReadAllBytes(Converted)
                    m_AudioOutputStream.BaseStream.Write(Wave, 0, Wave.Length)
                    Position = Wave.Length
                Finally
                    IO.File.Delete(Spoken)
                    IO.File.Delete(Converted)
                End Try
            End If
            RaiseEvent EndStream(m_StreamNumber, Position)
            Return m_StreamNumber
        End Function

        ''' <summary>
        ''' Returns True at once, whatever the timeout, since Speak has already finished; SAPI waits
        ''' up to MilliSeconds for the speech to end.
        ''' </summary>
        Public Function WaitUntilDone(ByVal MilliSeconds As Integer) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Runs a tool to its end, giving it Input on standard input, and returns what it printed.
        ''' A tool that fails throws with its error output.
        ''' </summary>
        Private Function RunTool(ByVal Tool As String, ByVal Arguments As String, ByVal Input As String) As String
            Dim Info As New ProcessStartInfo(Tool, Arguments)
            Info.UseShellExecute = False
            Info.RedirectStandardInput = True
            Info.RedirectStandardOutput = True
            Info.RedirectStandardError = True
            Using Tool_Process As Process = Process.Start(Info)
                If Input IsNot Nothing Then Tool_Process.StandardInput.Write(Input)
                Tool_Process.StandardInput.Close()
                Dim ErrorText As Threading.Tasks.Task(Of String) = Tool_Process.StandardError.ReadToEndAsync()
                Dim Output As String = Tool_Process.StandardOutput.ReadToEnd()
                Tool_Process.WaitForExit()
                If Tool_Process.ExitCode <> 0 Then Throw New Exception(Tool & " failed: " & ErrorText.Result)
                Return Output
            End Using
        End Function
    End Class
End Namespace
