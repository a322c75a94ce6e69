''' <summary>
''' One track of a playlist: where it lies on the DMS (or PC) and what its tags say.
''' </summary>
Public Class Track
    Private m_BassStartupPath As String = ""
    Private m_AlbumKey As String = ""
    Private m_FileName As String = ""
    Private m_TrackTitle As String = ""
    Private m_TrackArtist As String = ""
    Private m_TrackAlbumName As String = ""
    Private m_TrackDMSLocation As String = ""
    Private m_RelativeLocation As String = ""
    Private m_TrackKey As String = ""
    Private m_TrackPosition As Integer = 0
    Private m_UniqueID As Integer = 0

    Public Sub New(ByVal BassStartupPath As String, ByVal AlbumKey As String)
        m_BassStartupPath = BassStartupPath
        m_AlbumKey = AlbumKey
    End Sub

    Public Property FileName() As String
        Get
            Return m_FileName
        End Get
        Set(ByVal Value As String)
            m_FileName = Value
        End Set
    End Property

    Public Property TrackTitle() As String
        Get
            Return m_TrackTitle
        End Get
        Set(ByVal Value As String)
            m_TrackTitle = Value
        End Set
    End Property

    Public Property TrackArtist() As String
        Get
            Return m_TrackArtist
        End Get
        Set(ByVal Value As String)
            m_TrackArtist = Value
        End Set
    End Property

    Public Property TrackAlbumName() As String
        Get
            Return m_TrackAlbumName
        End Get
        Set(ByVal Value As String)
            m_TrackAlbumName = Value
        End Set
    End Property

    ''' <summary>
    ''' The full path of the file, such as E:\Media_Rock\Album\01.mp3.
    ''' </summary>
    Public Property TrackDMSLocation() As String
        Get
            Return m_TrackDMSLocation
        End Get
        Set(ByVal Value As String)
            m_TrackDMSLocation = Value
        End Set
    End Property

    ''' <summary>
    ''' The path as the playlist line gives it.
    ''' </summary>
    Public Property RelativeLocation() As String
        Get
            Return m_RelativeLocation
        End Get
        Set(ByVal Value As String)
            m_RelativeLocation = Value
        End Set
    End Property

    Public Property TrackKey() As String
        Get
            Return m_TrackKey
        End Get
        Set(ByVal Value As String)
            m_TrackKey = Value
        End Set
    End Property

    Public Property TrackPosition() As Integer
        Get
            Return m_TrackPosition
        End Get
        Set(ByVal Value As Integer)
            m_TrackPosition = Value
        End Set
    End Property

    Public Property UniqueID() As Integer
        Get
            Return m_UniqueID
        End Get
        Set(ByVal Value As Integer)
            m_UniqueID = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads title, artist and album from the file at TrackDMSLocation; ReadAudioProperties also
    ''' has the audio properties read. An untitled file keeps its file name as title.
    ''' </summary>
    Public Sub ReadTags(ByVal ReadAudioProperties As Boolean)
        Dim Style As TagLib.ReadStyle = If(ReadAudioProperties, TagLib.ReadStyle.Average, TagLib.ReadStyle.None)
        Using TagFile As TagLib.File = TagLib.File.Create(m_TrackDMSLocation, Style)
            m_TrackTitle = If(TagFile.Tag.Title, m_FileName)
            m_TrackArtist = If(TagFile.Tag.FirstPerformer, "<Unknown>")
            m_TrackAlbumName = If(TagFile.Tag.Album, "")
        End Using
    End Sub

    ''' <summary>
    ''' A copy of every field, UniqueID included, under the given album key.
    ''' </summary>
    Public Function Clone(ByVal AlbumKey As String) As Track
        Dim Copy As Track = CType(Me.MemberwiseClone(), Track)
        Copy.m_AlbumKey = AlbumKey
        Return Copy
    End Function
End Class
