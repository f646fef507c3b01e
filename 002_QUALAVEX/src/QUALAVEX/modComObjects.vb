Imports Microsoft.Win32

Namespace QUALAVEX
    ''' <summary>
    ''' The program's late-bound COM objects: Mono creates no class by its ProgId and releases no
    ''' object it did not get from COM, so both go through here.
    ''' </summary>
    Module modComObjects
        ''' <summary>
        ''' Creates the class registered for progId the way regasm registers a managed server
        ''' (HKCR\progId\CLSID, then that CLSID's InprocServer32 Class and CodeBase); any other
        ''' ProgId goes to the runtime's CreateObject.
        ''' </summary>
        Public Function CreateObject(ByVal progId As String) As Object
            Dim clsid As String = CStr(Registry.GetValue("HKEY_CLASSES_ROOT\" & progId & "\CLSID", "", Nothing))
            Using server As RegistryKey = If(clsid Is Nothing, Nothing, Registry.ClassesRoot.OpenSubKey("CLSID\" & clsid & "\InprocServer32"))
                If server Is Nothing Then Return Interaction.CreateObject(progId)
                Return Activator.CreateInstanceFrom(New Uri(CStr(server.GetValue("CodeBase"))).LocalPath, CStr(server.GetValue("Class"))).Unwrap()
            End Using
        End Function

        ''' <summary>
        ''' Releases the program's reference to a COM object. An object of managed code, such as one
        ''' made above, holds no COM reference; it is disposed when it can be.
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
