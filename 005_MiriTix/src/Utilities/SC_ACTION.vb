Namespace Utilities
Public Structure SC_ACTION
    Public SCActionType As SC_ACTION_TYPE
    ''' <summary>
    ''' Delay is the number of milliseconds to wait before the action runs.
    ''' </summary>
    Public Delay As Integer
End Structure
End Namespace
