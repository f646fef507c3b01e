Namespace Utilities
Public Enum InfoLevel As Integer
    ''' <summary>
    ''' This selects which structure ChangeServiceConfig2 expects, a description or failure actions.
    ''' </summary>
    SERVICE_CONFIG_DESCRIPTION = 1
    SERVICE_CONFIG_FAILURE_ACTIONS = 2
End Enum
End Namespace
