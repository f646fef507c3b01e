Namespace QUALAVEX
    ''' <summary>
    ''' A list of the probe's templates sorted by id; For Each runs over the objects in id order.
    ''' Callers lock SyncRoot around changes and walks.
    ''' </summary>
    Public Class clsSafeSortedList
        Implements IEnumerable

        Private ReadOnly items As New SortedList(Of Integer, Object)

        Public ReadOnly Property SyncRoot As Object = New Object

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        ''' <summary>
        ''' The object of that id, or Nothing.
        ''' </summary>
        Public Function FindObject(ByVal id As Integer) As Object
            Dim found As Object = Nothing
            items.TryGetValue(id, found)
            Return found
        End Function

        Public Sub AddObject(ByVal item As Object, ByVal id As Integer)
            items(id) = item
        End Sub

        Public Sub RemoveObject(ByVal id As Integer)
            items.Remove(id)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.Values.GetEnumerator()
        End Function
    End Class
End Namespace
