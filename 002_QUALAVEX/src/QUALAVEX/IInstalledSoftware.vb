' Describes one installed software entry; every property, including Version and SystemComponent,
' is held as a string.
Namespace QUALAVEX
    Public Interface IInstalledSoftware
        Property DisplayName() As String
        Property InstallLocation() As String
        Property UninstallString() As String
        Property Version() As String
        Property ParentKey() As String
        Property SystemComponent() As String
    End Interface
End Namespace
