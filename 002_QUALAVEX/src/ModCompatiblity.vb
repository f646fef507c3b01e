Imports MeldeLix.Constants.modEnums

''' <summary>
''' The operating-system tests under the names the shared modules call them: CompatOS is
''' CompatibilityChecker.IsCompat, WOW tells whether this is a 32-bit process on 64-bit Windows, and
''' DisableWOW and EnableWOW turn its file-system redirection off and on again.
''' </summary>
Public Module ModCompatiblity
    Public Function CompatOS(ByVal level As Compatiblity) As Boolean
        Return CompatibilityChecker.IsCompat(level)
    End Function

    Public ReadOnly Property WOW As Boolean
        Get
            Return CompatibilityChecker.IsWow64()
        End Get
    End Property

    Public Sub DisableWOW()
        CompatibilityChecker.DisableWowRedirection()
    End Sub

    Public Sub EnableWOW()
        CompatibilityChecker.RevertWowRedirection()
    End Sub
End Module
