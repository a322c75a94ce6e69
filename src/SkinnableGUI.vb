''' <summary>
''' The callback contract of the caller's main form. The caller hands its form to DMS and Profile,
''' which report synch progress through these members.
''' </summary>
Public MustInherit Class SkinnableGUI
    Inherits System.Windows.Forms.Form

    Public Enum SynchType
        SynchType_DMS
        SynchType_PC
    End Enum

    Public MustOverride Sub SynchProgressInitialised(ByVal SynchSource As SynchType, ByVal SynchDestination As SynchType, ByVal PlaylistCount As Integer)
    ''' <summary>
    ''' Setting Cancel to True stops the synch after the current track.
    ''' </summary>
    Public MustOverride Sub SynchProgressChanged(ByVal PlaylistPosition As Integer, ByVal TrackPosition As Integer, ByVal TrackCount As Integer, ByVal PlaylistName As String, ByVal FileName As String, ByRef Cancel As Boolean)
    Public MustOverride Sub SynchProgressCancelled()
    Public MustOverride Sub SynchProgressErrorOccured(ByVal PlaylistPosition As Integer, ByVal TrackPosition As Integer, ByVal ErrorObject As Exception)
    Public MustOverride Sub SynchProgressCompleted()
    ''' <summary>
    ''' The form hands back the playlists (a Collection of Album) to copy to the DMS.
    ''' </summary>
    Public MustOverride Sub SynchRequestPlaylist(ByRef Playlists As Collection)
    Public MustOverride Sub SynchTrackProgressChanged(ByVal FileCopier As FileCopy)
End Class
