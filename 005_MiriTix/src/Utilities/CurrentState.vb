Namespace Utilities
Public Enum CurrentState As UInteger
    SERVICE_STOPPED = &H1
End Enum
End Namespace
