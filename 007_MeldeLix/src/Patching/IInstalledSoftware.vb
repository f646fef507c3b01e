' Describes one installed program by string properties, including its version and parent key.
Namespace Patching
    Public Interface IInstalledSoftware
        Property DisplayName As String
        Property InstallLocation As String
        Property UninstallString As String
        Property Version As String
        Property ParentKey As String
        Property SystemComponent As String
    End Interface
End Namespace
