''' <summary>
''' Indexes items by instance id and records each distinct item type, so callers can fetch one item
''' by id, list all items of a type, or check whether an id or type is present. The constructor
''' fills both collections once, and the other methods only read them.
''' </summary>
Friend Class ItemIndex
    Public PrimaryLabel, SecondaryLabel As String
    Private itemsByKey As New Hashtable
    Private itemTypes As New ArrayList

    Sub New(ByVal items As SmbiosRecords.IndexedItem())
        For Each item As SmbiosRecords.IndexedItem In items
            If item Is Nothing Then Continue For
            ' A repeated id is stored under a string key made from the id plus a table string. If
            ' that key already exists, Add throws and the item is dropped. FindByType still
            ' returns such items, but FindByKey and HasKey cannot reach them.
            If itemsByKey.ContainsKey(item.InstanceId) Then
                Try
                    itemsByKey.Add(CStr(item.InstanceId) & StringTable.fmf(203629), item)
                Catch
                End Try
            Else
                itemsByKey.Add(item.InstanceId, item)
            End If
            If itemTypes.Contains(item.Type) Then Continue For
            itemTypes.Add(item.Type)
        Next
    End Sub

    Function FindByKey(ByVal key As Integer) As SmbiosRecords.IndexedItem
        If itemsByKey.ContainsKey(key) Then
            Dim item As SmbiosRecords.IndexedItem
            item = CType(itemsByKey(key), SmbiosRecords.IndexedItem)
            Return item
        End If

        Return Nothing
    End Function

    Function FindByType(ByVal itemType As Integer) As ArrayList
        Dim result As New ArrayList
        ' Results come in Hashtable enumeration order, not input order.
        For Each item As SmbiosRecords.IndexedItem In itemsByKey.Values
            If item.Type <> itemType Then Continue For
            result.Add(item)
        Next
        Return result
    End Function

    Function HasKey(ByVal key As Integer) As Boolean
        Return itemsByKey.ContainsKey(key)
    End Function

    Function HasType(ByVal itemType As Integer) As Boolean
        Return itemTypes.Contains(itemType)
    End Function
End Class
