Namespace QUALAVEX
    ''' <summary>
    ''' The program's COM objects: Mono releases no object it did not get from COM.
    ''' </summary>
    Module modComObjects
        ''' <summary>
        ''' Releases the program's reference to a COM object. An object of managed code holds no COM
        ''' reference; it is disposed when it can be.
        ''' </summary>
        Public Sub ReleaseComObject(ByVal item As Object)
            If Runtime.InteropServices.Marshal.IsComObject(item) Then
                Runtime.InteropServices.Marshal.ReleaseComObject(item)
            ElseIf TypeOf item Is IDisposable Then
                DirectCast(item, IDisposable).Dispose()
            End If
        End Sub
    End Module
End Namespace
