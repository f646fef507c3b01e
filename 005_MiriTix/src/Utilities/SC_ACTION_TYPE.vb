Namespace Utilities
Public Enum SC_ACTION_TYPE As Integer
    ''' <summary>
    ''' Zero is the default value, so an unset action type means no action.
    ''' </summary>
    SC_ACTION_NONE = 0
    SC_ACTION_RESTART = 1
    SC_ACTION_REBOOT = 2
    SC_ACTION_RUN_COMMAND = 3
End Enum
End Namespace
