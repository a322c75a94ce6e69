''' <summary>
''' Holds albums sorted by name, each keyed by its Name; the first album added under a name stays,
''' and the indexer casts stored values back to Album.
''' </summary>
Public Class Genres
    Inherits SortedList

    Default Public Shadows Property Item(ByVal Key As String) As Album
        Get
            Return CType(MyBase.Item(Key), Album)
        End Get
        Set(ByVal Value As Album)
            MyBase.Item(Key) = Value
        End Set
    End Property
    Public Sub Add(ByVal item As Album)
        ' Checking first skips duplicate names, where SortedList.Add would throw.
        If Not Me.Contains(item.Name) Then
            MyBase.Add(item.Name, item)
        End If
    End Sub
    Public Sub VBA_Add(ByVal item As Album)
        If Not Me.Contains(item.Name) Then
            MyBase.Add(item.Name, item)
        End If
    End Sub

    Public Function Contains(ByVal Genre As String) As Boolean
        Return MyBase.Contains(Genre)
    End Function
End Class
