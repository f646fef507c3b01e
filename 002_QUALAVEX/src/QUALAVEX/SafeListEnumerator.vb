' Walks a SortedList's values in index order through an integer cursor that starts, and resets,
' one place before the first entry.
Namespace QUALAVEX
Class SafeListEnumerator
    Implements IEnumerator
    Dim _list As SortedList
    Dim Cursor As Integer

    Public Sub New(ByVal l As SortedList)
        _list = l
        Cursor = -1
    End Sub

    Public Sub Reset() Implements IEnumerator.Reset
        Cursor = -1
    End Sub

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext

        ' Cursor stops at Count, so extra MoveNext calls keep returning False instead of running
        ' past the end.
        If Cursor < _list.Count Then Cursor += 1
        If Cursor >= _list.Count Then
            Return False
        Else
            Return True
        End If
    End Function

    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            If Cursor < 0 Or Cursor = _list.Count Then _
              Throw New InvalidOperationException()
            Return _list.GetByIndex(Cursor)
        End Get
    End Property
End Class
End Namespace
