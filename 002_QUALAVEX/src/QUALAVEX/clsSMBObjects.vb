' Builds an in-memory index of raw SMBIOS structures keyed by handle, and records which structure
' types occur. The constructor fills both collections once. After that, Find and Exists look up
' entries by handle, GetTypes filters the stored structures by type, and TypeExists checks the
' type list.
Namespace QUALAVEX
Friend Class clsSMBObjects

    Public SMBVersion As String
    Public DMIVersion As String

    Private mSMBTypes As New Hashtable
    Private mTypes As New ArrayList

    Public Sub New(ByVal SMBTypes As modSMBiosClass.SmBiosTypeRaw())

        For Each SMBType As modSMBiosClass.SmBiosTypeRaw In SMBTypes
            If SMBType Is Nothing Then Continue For
            If mSMBTypes.ContainsKey(SMBType.Handle) Then
                'dups are common!
                Try
                    ' A repeated handle is stored under a string key (the handle text plus "dup"),
                    ' so Find and Exists never return it but GetTypes still does. A third copy
                    ' fails on Add and is dropped.
                    mSMBTypes.Add(CStr(SMBType.Handle) & "dup", SMBType)
                Catch
                End Try
            Else
                mSMBTypes.Add(SMBType.Handle, SMBType)
            End If

            If Not mTypes.Contains(SMBType.Type) Then
                mTypes.Add(SMBType.Type)
            End If
        Next

    End Sub

    Public Function Find(ByVal Handle As Int32) As modSMBiosClass.SmBiosTypeRaw
        Dim m As modSMBiosClass.SmBiosTypeRaw

        If mSMBTypes.ContainsKey(Handle) Then
            m = CType(mSMBTypes(Handle), modSMBiosClass.SmBiosTypeRaw)
        Else
            Return Nothing
        End If
        Return m
    End Function

    Public Function GetTypes(ByVal Type As Int32) As ArrayList
        Dim Types As New ArrayList
        ' Hashtable enumeration does not follow insertion order, so the returned list is not in
        ' input order.
        For Each SMBType As modSMBiosClass.SmBiosTypeRaw In mSMBTypes.Values
            If SMBType.Type = Type Then
                Types.Add(SMBType)
            End If
        Next
        Return Types
    End Function

    Public Function Exists(ByVal Handle As Int32) As Boolean
        Return mSMBTypes.ContainsKey(Handle)
    End Function

    Public Function TypeExists(ByVal Type As Int32) As Boolean
        Return mTypes.Contains(Type)
    End Function

End Class
End Namespace
