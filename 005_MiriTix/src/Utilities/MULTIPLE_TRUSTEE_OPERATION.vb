Namespace Utilities
Public Enum MULTIPLE_TRUSTEE_OPERATION As Integer
    ''' <summary>
    ''' Zero means the trustee does not refer to another trustee.
    ''' </summary>
    NO_MULTIPLE_TRUSTEE = 0
    TRUSTEE_IS_IMPERSONATE = 1
End Enum
End Namespace
