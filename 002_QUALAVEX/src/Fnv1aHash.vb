''' <summary>
''' Computes the 32-bit FNV-1a hash of a string one UTF-16 code unit at a time, not byte by byte;
''' Nothing or empty text returns the offset basis.
''' </summary>
Friend NotInheritable Class Fnv1aHash


    Friend Shared Function ComputeHash(ByVal text As String) As UInt32
        Dim hash As UInt32 = &H811C9DC5UI

        If text IsNot Nothing Then
            For index As Integer = 0 To text.Length - 1
                hash = CUInt((CULng(CUInt(AscW(text(index))) Xor hash) * &H1000193UL) And &HFFFFFFFFUL)
            Next
        End If
        Return hash
    End Function
End Class
