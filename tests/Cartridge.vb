<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The caller's form in the tests: records each callback, and hands back Playlists when the
''' library asks for them.
''' </summary>
Public Class RecordingForm
    Inherits SkinnableGUI
    Private m_Calls As New List(Of String)
    Private m_Playlists As Collection = Nothing

    Public ReadOnly Property Calls() As List(Of String)
        Get
            Return m_Calls
        End Get
    End Property

    Public Property Playlists() As Collection
        Get
            Return m_Playlists
        End Get
        Set(ByVal Value As Collection)
            m_Playlists = Value
        End Set
    End Property

    Public Overrides Sub SynchProgressInitialised(ByVal SynchSource As SynchType, ByVal SynchDestination As SynchType, ByVal PlaylistCount As Integer)
        m_Calls.Add("Initialised " & PlaylistCount)
    End Sub
    Public Overrides Sub SynchProgressChanged(ByVal PlaylistPosition As Integer, ByVal TrackPosition As Integer, ByVal TrackCount As Integer, ByVal PlaylistName As String, ByVal FileName As String, ByRef Cancel As Boolean)
        m_Calls.Add("Changed " & PlaylistName & " " & TrackPosition & "/" & TrackCount & " " & FileName)
    End Sub
    Public Overrides Sub SynchProgressCancelled()
        m_Calls.Add("Cancelled")
    End Sub
    Public Overrides Sub SynchProgressErrorOccured(ByVal PlaylistPosition As Integer, ByVal TrackPosition As Integer, ByVal ErrorObject As Exception)
        m_Calls.Add("Error " & PlaylistPosition & " " & TrackPosition)
    End Sub
    Public Overrides Sub SynchProgressCompleted()
        m_Calls.Add("Completed")
    End Sub
    Public Overrides Sub SynchRequestPlaylist(ByRef Playlists As Collection)
        Playlists = m_Playlists
    End Sub
    Public Overrides Sub SynchTrackProgressChanged(ByVal FileCopier As FileCopy)
        m_Calls.Add("Copied " & FileCopier.BytesCopied & "/" & FileCopier.TotalBytes)
    End Sub
End Class

''' <summary>
''' Tests on the stand-in drive start on profile Rock, active, with playlists {a.mp3, b.mp3} and
''' {c.mp3}, and leave the drive empty.
''' </summary>
Public MustInherit Class LaidOutCartridge
    Implements IDisposable

    Public Sub New()
        Cartridge.Clear()
        Cartridge.WriteIni("[Profiles]", "active_profile=Rock")
        Cartridge.LayOut("Rock", {"a.mp3", "b.mp3"}, {"c.mp3"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cartridge.Clear()
    End Sub
End Class

''' <summary>
''' Lays out test cartridges in /E, the folder behind the stand-in drive /E\ (stubs/dms-drive).
''' </summary>
Public Module Cartridge
    Public Const Drive As String = "/E\"
    Public Const Root As String = "/E/"
    Public Const MediaPath As String = "/tmp/dms-media"
    Public Const MediaFolder As String = "/tmp/dms-media/"

    ''' <summary>
    ''' Empties the cartridge and the media folder.
    ''' </summary>
    Public Sub Clear()
        For Each Folder As String In IO.Directory.GetDirectories(Root)
            IO.Directory.Delete(Folder, True)
        Next
        For Each FileName As String In IO.Directory.GetFiles(Root)
            IO.File.Delete(FileName)
        Next
        If IO.Directory.Exists(MediaFolder) Then IO.Directory.Delete(MediaFolder, True)
    End Sub

    Public Sub WriteIni(ByVal ParamArray Lines() As String)
        IO.Directory.CreateDirectory(Root & "Profiles")
        IO.File.WriteAllText(Root & "Profiles/Profiles.ini", String.Join(vbCrLf, Lines) & vbCrLf)
    End Sub

    ''' <summary>
    ''' Adds a profile with P0, P1... (.pbx and .m3u), one for each list of track names; each
    ''' track is a small file under Media_ProfileName/ListN/.
    ''' </summary>
    Public Sub LayOut(ByVal ProfileName As String, ByVal ParamArray Playlists()() As String)
        IO.Directory.CreateDirectory(Root & "Profiles/" & ProfileName)
        For N As Integer = 0 To Playlists.Length - 1
            Dim M3u As String = "#EXTM3U" & vbCrLf
            For Each TrackName As String In Playlists(N)
                Dim Relative As String = "Media_" & ProfileName & "/List" & N & "/" & TrackName
                IO.Directory.CreateDirectory(Root & "Media_" & ProfileName & "/List" & N)
                IO.File.WriteAllText(Root & Relative, "audio " & TrackName)
                M3u &= "/dos/data/" & Relative & vbCrLf
            Next
            IO.File.WriteAllText(Root & "Profiles/" & ProfileName & "/P" & N & ".m3u", M3u)
            IO.File.WriteAllText(Root & "Profiles/" & ProfileName & "/P" & N & ".pbx", "pbx " & N)
        Next
    End Sub

    Public Function Open(ByVal Form As SkinnableGUI) As DMS
        Return New DMS(Drive, AppDomain.CurrentDomain.BaseDirectory, Form, MediaPath, AppDomain.CurrentDomain.BaseDirectory, False)
    End Function

    Public Function ReadInt32s(ByVal FileName As String) As Integer()
        Dim Bytes() As Byte = IO.File.ReadAllBytes(FileName)
        Dim Values(Bytes.Length \ 4 - 1) As Integer
        For I As Integer = 0 To Values.Length - 1
            Values(I) = BitConverter.ToInt32(Bytes, I * 4)
        Next
        Return Values
    End Function
End Module
