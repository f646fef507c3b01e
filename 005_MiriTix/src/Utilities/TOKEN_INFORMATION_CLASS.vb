Namespace Utilities
Public Enum TOKEN_INFORMATION_CLASS As Integer
    ''' <summary>
    ''' Fills a TOKEN_USER.
    ''' </summary>
    TokenUser = 1
End Enum
End Namespace
