''' <summary>
''' Copies one file in blocks, raising ProgressChanged after each block.
''' </summary>
Public Class FileCopy
    ''' <summary>
    ''' Each read takes up to 65536 bytes: a 150000-byte file is copied as 65536, 65536 and 18928
    ''' bytes, with three ProgressChanged events.
    ''' </summary>
    Private Const BlockSize As Integer = 65536
    Private m_SourceURL As String = ""
    Private m_DestPath As String = ""
    Private m_BytesCopied As Long = 0
    Private m_TotalBytes As Long = 0

    Public Event ProgressChanged(ByRef sender As FileCopy)

    Public Property SourceURL() As String
        Get
            Return m_SourceURL
        End Get
        Set(ByVal Value As String)
            m_SourceURL = Value
        End Set
    End Property

    Public Property DestPath() As String
        Get
            Return m_DestPath
        End Get
        Set(ByVal Value As String)
            m_DestPath = Value
        End Set
    End Property

    Public ReadOnly Property BytesCopied() As Long
        Get
            Return m_BytesCopied
        End Get
    End Property

    Public ReadOnly Property TotalBytes() As Long
        Get
            Return m_TotalBytes
        End Get
    End Property

    ''' <summary>
    ''' The source and destination are file paths; the credentials are not needed for them.
    ''' </summary>
    Public Sub DownloadFile(ByVal UserName As String, ByVal Password As String)
        Dim Buffer(BlockSize - 1) As Byte
        ' The source is opened first, so a missing source throws before the destination is
        ' touched; FileMode.Create truncates an existing destination.
        Using Source As New IO.FileStream(m_SourceURL, IO.FileMode.Open, IO.FileAccess.Read), Dest As New IO.FileStream(m_DestPath, IO.FileMode.Create)
            m_TotalBytes = Source.Length
            ' Both totals are reset on every call, so one instance can copy several files in turn.
            m_BytesCopied = 0
            Dim Count As Integer = Source.Read(Buffer, 0, BlockSize)
            ' An empty source gives Count 0 at once: an empty destination is left and no event is
            ' raised.
            While Count > 0
                Dest.Write(Buffer, 0, Count)
                m_BytesCopied += Count
                ' Raised after the block is written and counted, so a handler sees BytesCopied
                ' include it.
                RaiseEvent ProgressChanged(Me)
                Count = Source.Read(Buffer, 0, BlockSize)
            End While
        End Using
    End Sub
End Class
