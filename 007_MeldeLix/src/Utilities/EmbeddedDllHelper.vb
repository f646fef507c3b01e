' Loads assemblies the runtime cannot find from resources embedded in the executing assembly.
' InitEmbeddedDllHandler must run first: it caches the resource names and hooks AssemblyResolve.
' The handler then maps each requested name to a resource name and loads that resource's bytes.
Imports System.IO
Imports System.Reflection

Namespace Utilities
    Public Module EmbeddedDllHelper
        Public LogMethod As Action(Of String) = Nothing

        Public Resources As ArrayList

        Public Sub InitEmbeddedDllHandler(Optional loggingMethod As Action(Of String) = Nothing)
            Resources = New ArrayList(Assembly.GetExecutingAssembly.GetManifestResourceNames())
            ' Resources is filled before the hook is added, so the handler's Contains check has a
            ' list to search.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
            LogMethod = loggingMethod
        End Sub

        ' On appDomain's resolve assembly.
        Public Function CurrentDomain_AssemblyResolve(sender As Object, e As System.ResolveEventArgs) As System.Reflection.Assembly
            ' gets the name of the DLL
            Try
                LogMethod?.Invoke("Attempting to resolve: " & e.Name)
                Dim AssemblyName() As String = e.Name.Split(","c)

                ' tries to get the DLL from the resources

                Dim ResourceName As String = String.Format("{0}.{1}.dll", Assembly.GetExecutingAssembly().GetName().Name.Replace("-", "."), AssemblyName(0))

                ' For a request "Foo, Version=…" from assembly "My-App", the lookup is
                ' "My.App.Foo.dll".
                If (Resources.Contains(ResourceName)) Then

                    ' reads all the byte form the resource
                    Using DLLInMemory As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(ResourceName)
                        Dim bytes(DLLInMemory.Length) As Byte
                        DLLInMemory.Read(bytes, 0, CInt(DLLInMemory.Length))

                        ' loads the DLL
                        Return Assembly.Load(bytes)
                    End Using
                End If
            Catch ex As Exception
                LogMethod?.Invoke("Dynamic DLL Load error: " & ex.Message)
            End Try

            ' Nothing tells the runtime this handler could not supply the assembly.
            Return Nothing
        End Function
    End Module
End Namespace
