''' <summary>
''' Opens a DMS, lists its active profile and playlists, synchs the profile into a media folder
''' and builds the cartridge databases. Usage: Example.exe DRIVE MEDIAFOLDER
''' </summary>
Module Program
    ''' <summary>
    ''' Args(0) is the drive and Args(1) the media folder; with fewer than two arguments the
    ''' indexing throws IndexOutOfRangeException before anything is printed.
    ''' </summary>
    Sub Main(ByVal Args() As String)
        Dim AppPath As String = AppDomain.CurrentDomain.BaseDirectory
        ' The ConsoleForm is never shown; it serves only as the SkinnableGUI whose overrides
        ' receive the library's progress callbacks.
        Dim Cartridge As New DMS(Args(0), AppPath, New ConsoleForm, Args(1), AppPath, False)
        Console.WriteLine("Active profile: " & Cartridge.ActiveProfileName)
        For Each Playlist As Album In Cartridge.Albums
            Console.WriteLine("Playlist " & Playlist.AlbumPosition & ": " & Playlist.Name & ", " & Playlist.AlbumTracks & " track(s)")
        Next
        ' Progress of this synch is reported through the ConsoleForm overrides below.
        Cartridge.Synch(DMS.SynchType.SynchType_From_DMS)
        Cartridge.ActiveProfile.UpdateProfileDatabases(Nothing, Nothing, Nothing, Nothing, Nothing, "", 0, 30, Nothing)
        ' Args(0) is joined straight to the file name, so it must end in a backslash: "E:\" gives
        ' "E:\tracks.db". FileInfo.Length throws FileNotFoundException when that file does not
        ' exist.
        Console.WriteLine("Databases built: " & Args(0) & "tracks.db, " & New IO.FileInfo(Args(0) & "tracks.db").Length & " bytes")
    End Sub
End Module

''' <summary>
''' Prints each callback the library makes.
''' </summary>
Public Class ConsoleForm
    Inherits SkinnableGUI

    Public Overrides Sub SynchProgressInitialised(ByVal SynchSource As SynchType, ByVal SynchDestination As SynchType, ByVal PlaylistCount As Integer)
        Console.WriteLine("Synch " & SynchSource.ToString & " -> " & SynchDestination.ToString & ": " & PlaylistCount & " playlist(s)")
    End Sub
    ''' <summary>
    ''' Cancel is never set, so the synch is never stopped from here.
    ''' </summary>
    Public Overrides Sub SynchProgressChanged(ByVal PlaylistPosition As Integer, ByVal TrackPosition As Integer, ByVal TrackCount As Integer, ByVal PlaylistName As String, ByVal FileName As String, ByRef Cancel As Boolean)
        Console.WriteLine("  " & PlaylistName & " " & TrackPosition & "/" & TrackCount & ": " & FileName)
    End Sub
    Public Overrides Sub SynchProgressCancelled()
        Console.WriteLine("Synch cancelled")
    End Sub
    Public Overrides Sub SynchProgressErrorOccured(ByVal PlaylistPosition As Integer, ByVal TrackPosition As Integer, ByVal ErrorObject As Exception)
        Console.WriteLine("Synch error: " & ErrorObject.Message)
    End Sub
    Public Overrides Sub SynchProgressCompleted()
        Console.WriteLine("Synch completed")
    End Sub
    ''' <summary>
    ''' Left empty, so Playlists comes back as the caller passed it.
    ''' </summary>
    Public Overrides Sub SynchRequestPlaylist(ByRef Playlists As Collection)
    End Sub
    ''' <summary>
    ''' BytesCopied is FileCopy's running total for the current file, and TotalBytes is that file's
    ''' length.
    ''' </summary>
    Public Overrides Sub SynchTrackProgressChanged(ByVal FileCopier As FileCopy)
        Console.WriteLine("    copied " & FileCopier.BytesCopied & " of " & FileCopier.TotalBytes & " bytes to " & FileCopier.DestPath)
    End Sub
End Class
