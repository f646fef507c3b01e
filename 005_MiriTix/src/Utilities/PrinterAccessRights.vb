Namespace Utilities
Public Enum PrinterAccessRights As Integer
    PRINTER_ACCESS_ADMINISTER = 4
    PRINTER_ACCESS_USE = 8
    STANDARD_RIGHTS_REQUIRED = 983040
    ''' <summary>
    ''' 983052 equals 983040 Or 4 Or 8, which is the required rights plus administer and use.
    ''' </summary>
    PRINTER_ALL_ACCESS = 983052
End Enum
End Namespace
