''' <summary>
''' Tracks in insertion order. Keys may repeat, since playlists key tracks by title.
''' </summary>
Public Class TrackCollection
    Inherits System.Collections.Specialized.NameObjectCollectionBase

    Public Sub Add(ByVal Value As Track, ByVal Key As String)
        Me.BaseAdd(Key, Value)
    End Sub
    Public Sub Add(ByVal Value As Track)
        Me.BaseAdd(Nothing, Value)
    End Sub

    Public Sub Clear()
        Me.BaseClear()
    End Sub

    ''' <summary>
    ''' Overridden so For Each yields Track values, where the base enumerator yields keys.
    ''' </summary>
    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        Return Me.BaseGetAllValues.GetEnumerator()
    End Function
End Class
