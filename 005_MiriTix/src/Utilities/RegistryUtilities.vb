Imports Microsoft.Win32

Namespace Utilities
''' <summary>
''' Registry helpers.
''' </summary>
Public Class RegistryUtilities
    ''' <summary>
    ''' Copies every value, with its kind, and every subkey of source into destination.
    ''' </summary>
    Public Shared Sub CopyKey(source As RegistryKey, destination As RegistryKey)
        For Each name As String In source.GetValueNames()
            destination.SetValue(name, source.GetValue(name, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames), source.GetValueKind(name))
        Next
        For Each subKeyName As String In source.GetSubKeyNames()
            Using sourceSubKey As RegistryKey = source.OpenSubKey(subKeyName), destinationSubKey As RegistryKey = destination.CreateSubKey(subKeyName)
                CopyKey(sourceSubKey, destinationSubKey)
            End Using
        Next
    End Sub
End Class
End Namespace
