Namespace Utilities
Public Structure SECURITY_ATTRIBUTES
    ''' <summary>
    ''' nLength must be the marshalled size, and a nonzero bInheritHandle makes handles inheritable.
    ''' </summary>
    Public nLength As Integer
    Public lpSecurityDescriptor As IntPtr
    Public bInheritHandle As Integer
End Structure
End Namespace
