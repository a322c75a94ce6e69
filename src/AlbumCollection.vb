' Keeps Album objects in a keyed, ordered collection and ties each album's file locations to its
' position. Lookups work by key or by index. For Each goes through a custom enumerator that yields
' the albums themselves. InsertAt and RemoveAtDMS build the new order in a temporary collection
' and rename each kept album's .pbx and .m3u paths to P0, P1 and so on, then clear this collection
' and re-add the albums by AlbumKey.
Imports System.Collections.Specialized
Imports System.Collections
Imports System.IO

Public Class AlbumCollection
    Inherits NameObjectCollectionBase


    ''' <summary>
    ''' Key lookup returns Nothing when no entry has that key. Any error raised by the setter is
    ''' swallowed, so a failed set leaves the collection unchanged without notice.
    ''' </summary>
    Default Public Property Item(ByVal Key As String) As Album
        Get
            Return CType(Me.BaseGet(Key), Album)
        End Get
        Set(ByVal Value As Album)
            Try
                Me.BaseSet(Key, Value)
            Catch
            End Try
        End Set
    End Property

    Default Public Property Item(ByVal Index As Integer) As Album
        Get
            ' An out-of-range index raises an error inside BaseGet, and the catch turns it into a
            ' Nothing result instead of an exception.
            Try
                Return CType(Me.BaseGet(Index), Album)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Album)
            Try
                Me.BaseSet(Index, Value)
            Catch
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Scans values in stored order and returns the first album whose AlbumPosition equals
    ''' Position, or Nothing when none match.
    ''' </summary>
    Function GetAlbumByPosition(ByVal Position As Integer) As Album
        Dim mResult As Album = Nothing
        For Each F As Album In Me.BaseGetAllValues
            If F.AlbumPosition = Position Then
                mResult = F
                Exit For
            End If
        Next
        Return mResult
    End Function

    Public Sub Add(ByVal Value As Album, ByVal Key As String)
        Me.BaseAdd(Key, Value)
    End Sub
    ''' <summary>
    ''' Stores the album with no key, so reach it by index or by enumeration.
    ''' </summary>
    Public Sub Add(ByVal Value As Album)
        Me.BaseAdd(Nothing, Value)
    End Sub

    Public Sub Remove(ByVal Key As String)
        Me.BaseRemove(Key)
    End Sub


    ''' <summary>
    ''' A key whose stored value is Nothing also reports False, because the test is on the value
    ''' found.
    ''' </summary>
    Public Function Contains(ByVal Key As String) As Boolean
        Return Not (Me.BaseGet(Key) Is Nothing)
    End Function

    Public Sub Remove(ByVal Index As Integer)
        Me.BaseRemoveAt(Index)
    End Sub

    Public Sub Clear()
        Me.BaseClear()
    End Sub

    ''' <summary>
    ''' Replaces the base enumerator, which yields keys, so that For Each over this collection
    ''' yields Album objects.
    ''' </summary>
    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        Return New AlbumCollectionEnumerator(Me)
    End Function

    Public Function InsertAt(ByVal Index As Integer, ByVal Playlist As Album, ByVal PBXFolderLocation As String) As Boolean
        Dim mResult As Boolean = False
        Dim mTmpCollection As New AlbumCollection
        Try
            ' The P0.pbx name only supplies the folder path and the .pbx extension.
            ' PBXFolderLocation must end with a path separator, or P0.pbx is joined onto the
            ' folder name.
            Dim mDir As New IO.FileInfo(PBXFolderLocation & "P0.pbx")
            Dim mCollectionDirLocation As String = mDir.DirectoryName
            Dim mCollectionPBXName As String = ""
            Dim mCollectionPlaylistName As String = ""

            Dim mCounter As Integer = -1
            If Me.Count = 0 Then
                mCollectionPBXName = "P0" & mDir.Extension
                mCollectionPlaylistName = "P0.m3u"
                Playlist.Album_PBXLocation = mCollectionDirLocation & "\" & mCollectionPBXName
                Playlist.PlayListLocation = mCollectionDirLocation & "\" & mCollectionPlaylistName
                mTmpCollection.BaseAdd(Playlist.AlbumKey, Playlist)
            Else
                For Each OldAlbum As Album In Me.BaseGetAllValues
                    mCounter += 1
                    mCollectionPBXName = "P" & mCounter & mDir.Extension
                    mCollectionPlaylistName = "P" & mCounter & ".m3u"

                    ' Example: with albums A and B and Index 1, A goes to P0, the new album to P1
                    ' and B to P2. Only an Index from 0 to Count-1 ever matches here, so any other
                    ' Index leaves the new album out.
                    If Index = mCounter Then 'Need to add new album before the one at the Index
                        Playlist.Album_PBXLocation = mCollectionDirLocation & "\" & mCollectionPBXName
                        Playlist.PlayListLocation = mCollectionDirLocation & "\" & mCollectionPlaylistName
                        mTmpCollection.BaseAdd(Playlist.AlbumKey, Playlist)
                        mCounter += 1
                        mCollectionPBXName = "P" & mCounter & mDir.Extension
                        mCollectionPlaylistName = "P" & mCounter & ".m3u"
                    End If
                    OldAlbum.Album_PBXLocation = mCollectionDirLocation & "\" & mCollectionPBXName
                    OldAlbum.PlayListLocation = mCollectionDirLocation & "\" & mCollectionPlaylistName
                    mTmpCollection.BaseAdd(OldAlbum.AlbumKey, OldAlbum)
                Next
            End If

            ' The temporary collection is complete before this clear. An earlier exception
            ' therefore returns False with the contents unchanged, although paths already
            ' reassigned stay changed.
            Me.BaseClear()
            For Each A As Album In mTmpCollection.BaseGetAllValues
                Me.BaseAdd(A.AlbumKey, A)
            Next
            mResult = True
        Catch ex As Exception

        End Try
        Return mResult
    End Function

    Public Function RemoveAtDMS(ByVal Index As Integer, ByVal PBXFolderLocation As String) As Boolean
        Dim mResult As Boolean = False
        Dim mTmpCollection As New AlbumCollection
        Try
            Dim mDir As New IO.FileInfo(PBXFolderLocation & "P0.pbx")
            Dim mCollectionDirLocation As String = mDir.DirectoryName
            Dim mCollectionPBXName As String = ""
            Dim mCollectionPlaylistName As String = ""

            Dim mCounter As Integer = -1
            Dim mNewCounter As Integer = -1

            ' mCounter is the album's old position and mNewCounter its new one. Removing index 1
            ' of A, B, C puts A at P0 and C at P1.
            For Each Album As Album In Me.BaseGetAllValues
                mCounter += 1
                If Not mCounter = Index Then
                    mNewCounter += 1
                    mCollectionPBXName = "P" & mNewCounter & mDir.Extension
                    mCollectionPlaylistName = "P" & mNewCounter & ".m3u"

                    Album.Album_PBXLocation = mCollectionDirLocation & "\" & mCollectionPBXName
                    Album.PlayListLocation = mCollectionDirLocation & "\" & mCollectionPlaylistName
                    mTmpCollection.BaseAdd(Album.AlbumKey, Album)

                    ' Deletes the .pbx, .sig, .idx and .m3u files named by each kept album's old
                    ' position. Errors here are ignored so that the rebuild continues.
                    Try
                        'Delete these PBX files
                        If File.Exists(PBXFolderLocation & "P" & mCounter & ".pbx") Then File.Delete(PBXFolderLocation & "P" & mCounter & ".pbx")
                        If File.Exists(PBXFolderLocation & "P" & mCounter & ".sig") Then File.Delete(PBXFolderLocation & "P" & mCounter & ".sig")
                        If File.Exists(PBXFolderLocation & "P" & mCounter & ".idx") Then File.Delete(PBXFolderLocation & "P" & mCounter & ".idx")
                        If File.Exists(PBXFolderLocation & "P" & mCounter & ".m3u") Then File.Delete(PBXFolderLocation & "P" & mCounter & ".m3u")
                    Catch ex As Exception
                    End Try
                End If

            Next

            Me.BaseClear()
            For Each A As Album In mTmpCollection.BaseGetAllValues
                Me.BaseAdd(A.AlbumKey, A)
            Next
            mResult = True
        Catch ex As Exception

        End Try
        Return mResult
    End Function

End Class
