Namespace Utilities
Public Structure SERVICE_FAILURE_ACTIONS
    ''' <summary>
    ''' dwResetPeriod is in seconds.
    ''' </summary>
    Public dwResetPeriod As Integer
    Public lpRebootMsg As String
    Public lpCommand As String
    Public cActions As Integer
    ''' <summary>
    ''' lpsaActions points to cActions consecutive 8-byte SC_ACTION entries, so three actions take
    ''' 24 bytes.
    ''' </summary>
    Public lpsaActions As IntPtr
End Structure
End Namespace
