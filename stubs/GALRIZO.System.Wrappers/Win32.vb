' Part of a stand-in for the maker's system-wrappers library: the registry wrappers the program uses.
Namespace GALRIZO.System.Wrappers.Win32

    Public Interface IRegistryKeyWrapper
        Sub SetValue(name As String, value As Object)
        Sub DeleteValue(name As String, throwOnMissingValue As Boolean)
    End Interface

    ''' <summary>
    ''' Passes each call to the wrapped key.
    ''' </summary>
    Public Class RegistryKeyWrapper
        Implements IRegistryKeyWrapper

        Private ReadOnly key As Global.Microsoft.Win32.RegistryKey

        Public Sub New(key As Global.Microsoft.Win32.RegistryKey)
            Me.key = key
        End Sub

        Public Sub SetValue(name As String, value As Object) Implements IRegistryKeyWrapper.SetValue
            key.SetValue(name, value)
        End Sub

        Public Sub DeleteValue(name As String, throwOnMissingValue As Boolean) Implements IRegistryKeyWrapper.DeleteValue
            key.DeleteValue(name, throwOnMissingValue)
        End Sub
    End Class

    ''' <summary>
    ''' Only passed along by the program (UpdateTemplateCommand to the tray menu repository); no
    ''' member of it is called.
    ''' </summary>
    Public Interface IRegistryWrapper
    End Interface

End Namespace
