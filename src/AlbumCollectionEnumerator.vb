' Walks an AlbumCollection by index for For Each, returning each album through the collection's
' integer indexer. The index starts at -1, so MoveNext must be called before Current.
Imports System.Collections
Public Class AlbumCollectionEnumerator
    Implements IEnumerator
    Private i As Integer = -1
    Private mycol As AlbumCollection
    Private state As Boolean

    Friend Sub New(ByVal f As AlbumCollection)
        mycol = f
    End Sub

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            ' state is True only after a MoveNext that landed below the collection's Count.
            If (state) Then
                Return mycol.Item(i)
            Else
                Throw New InvalidOperationException()
            End If
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        i += 1
        If i >= mycol.Count Then
            state = False
        Else
            state = True
        End If
        Return state
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        i = -1
    End Sub

End Class
