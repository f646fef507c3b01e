' Declares enums and structures for Windows service configuration and token queries, with values
' matching the native service control constants. They hold no logic. Their numeric values must
' stay equal to the native ones, or the native calls will read them wrongly.
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports LTServiceNetworking.ServiceAPI.ServiceControlManager

Namespace SelmeTo
    ''' <summary>
    ''' Bit flags that combine with Or, so accepting stop and shutdown gives &amp;H5.
    ''' </summary>
    Public Enum ServiceControlAccepted
        SERVICE_ACCEPT_STOP = &H1
        SERVICE_ACCEPT_PAUSE_CONTINUE = &H2
        SERVICE_ACCEPT_SHUTDOWN = &H4
        SERVICE_ACCEPT_PARAMCHANGE = &H8
        SERVICE_ACCEPT_NETBINDCHANGE = &H10
        SERVICE_ACCEPT_HARDWAREPROFILECHANGE = &H20
        SERVICE_ACCEPT_POWEREVENT = &H40
        SERVICE_ACCEPT_SESSIONCHANGE = &H80
    End Enum

    Public Enum ServiceStateRequest
        SERVICE_ACTIVE = &H1
        SERVICE_INACTIVE = &H2
        ''' <summary>
        ''' Equals SERVICE_ACTIVE Or SERVICE_INACTIVE.
        ''' </summary>
        SERVICE_STATE_ALL = &H3
    End Enum

    Public Enum ServiceErrorControl
        SERVICE_ERROR_IGNORE = &H0
        SERVICE_ERROR_NORMAL = &H1
        SERVICE_ERROR_SEVERE = &H2
        SERVICE_ERROR_CRITICAL = &H3
        ''' <summary>
        ''' In VB the literal &amp;HFFFFFFFF is the Integer -1, the native value that leaves the
        ''' current setting unchanged.
        ''' </summary>
        SERVICEERRORCONTROL_NO_CHANGE = &HFFFFFFFF
    End Enum

    Public Enum ServiceStartType
        SERVICE_BOOT_START = &H0
        SERVICE_SYSTEM_START = &H1
        SERVICE_AUTO_START = &H2
        SERVICE_DEMAND_START = &H3
        SERVICE_DISABLED = &H4
        ''' <summary>
        ''' The same -1 value that leaves the setting unchanged, as in ServiceErrorControl.
        ''' </summary>
        SERVICESTARTTYPE_NO_CHANGE = &HFFFFFFFF
    End Enum

    Public Enum InfoLevel
        SERVICE_CONFIG_DESCRIPTION = &H1
        SERVICE_CONFIG_FAILURE_ACTIONS = &H2
    End Enum

    Public Structure SERVICE_DESCRIPTION
        Public lpDescription As String
    End Structure

    ''' <summary>
    ''' cActions gives how many SC_ACTION entries lpsaActions points to.
    ''' </summary>
    Public Structure SERVICE_FAILURE_ACTIONS
        Public dwResetPeriod As Integer
        Public lpRebootMsg As String
        Public lpCommand As String
        Public cActions As Integer
        Public lpsaActions As IntPtr
    End Structure

    Public Enum SC_ACTION_TYPE
        SC_ACTION_NONE = 0
        SC_ACTION_RESTART = 1
        SC_ACTION_REBOOT = 2
        SC_ACTION_RUN_COMMAND = 3
    End Enum

    Public Structure SC_ACTION
        Public SCActionType As SC_ACTION_TYPE
        Public Delay As Integer
    End Structure

    Public Structure TOKEN_ELEVATION
        ''' <summary>
        ''' A nonzero value means the token is elevated.
        ''' </summary>
        Public TokenIsElevated As Integer
    End Structure

    Public Structure TOKEN_USER2
        Friend tt As TOKEN_USER
        Public SID() As Byte
    End Structure
End Namespace
