Namespace Utilities
Public Structure SERVICE_STATUS
    Public ServiceType As ServiceType
    Public CurrentState As CurrentState
    Public ControlsAccepted As UInteger
    Public Win32ExitCode As UInteger
    Public ServiceSpecificExitCode As UInteger
    ''' <summary>
    ''' CheckPoint rises during long pending operations, and WaitHint is the expected time in
    ''' milliseconds.
    ''' </summary>
    Public CheckPoint As UInteger
    Public WaitHint As UInteger
End Structure
End Namespace
