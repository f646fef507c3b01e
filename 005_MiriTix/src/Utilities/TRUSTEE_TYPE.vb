Namespace Utilities
Public Enum TRUSTEE_TYPE As Integer
    TRUSTEE_IS_UNKNOWN = 0
End Enum
End Namespace
