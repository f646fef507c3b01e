Namespace Utilities
Public Enum Printer_Control_Commands As Integer
    ''' <summary>
    ''' Zero is a real command here, so an unset Integer selects PRINTER_SET_DEFAULT.
    ''' </summary>
    PRINTER_SET_DEFAULT = 0
    PRINTER_CONTROL_PAUSE = 1
    PRINTER_CONTROL_RESUME = 2
    PRINTER_CONTROL_PURGE = 3
    PRINTER_CONTROL_SET_STATUS = 4
    PRINTER_CONTROL_TESTPAGE = 5
End Enum
End Namespace
