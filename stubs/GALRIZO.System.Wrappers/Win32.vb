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
    ''' A registry key, its subkeys named by their path under it; UpdateTemplateCommand hands it to the
    ''' tray menu repository, which writes the menus under it.
    ''' </summary>
    Public Interface IRegistryWrapper
        Sub SetValue(subKeyName As String, name As String, value As Object)
        Sub DeleteSubKeyTree(subKeyName As String)
    End Interface

    ''' <summary>
    ''' The key keyName under root. SetValue creates the subkey when it is missing; DeleteSubKeyTree
    ''' of a missing subkey does nothing.
    ''' </summary>
    Public Class RegistryWrapper
        Implements IRegistryWrapper

        Private ReadOnly root As Global.Microsoft.Win32.RegistryKey
        Private ReadOnly keyName As String

        Public Sub New(root As Global.Microsoft.Win32.RegistryKey, keyName As String)
            Me.root = root
            Me.keyName = keyName.TrimEnd("\"c)
        End Sub

        Public Sub SetValue(subKeyName As String, name As String, value As Object) Implements IRegistryWrapper.SetValue
            Using key As Global.Microsoft.Win32.RegistryKey = root.CreateSubKey(keyName & "\" & subKeyName)
                key.SetValue(name, value)
            End Using
        End Sub

        Public Sub DeleteSubKeyTree(subKeyName As String) Implements IRegistryWrapper.DeleteSubKeyTree
            root.DeleteSubKeyTree(keyName & "\" & subKeyName, False)
        End Sub
    End Class

End Namespace
