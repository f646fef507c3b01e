Namespace Utilities
Public Structure SYSTEMTIME
    Public wYear As Short
    Public wMonth As Short
    ''' <summary>
    ''' Sunday is 0.
    ''' </summary>
    Public wDayOfWeek As Short
    Public wDay As Short
    Public wHour As Short
    Public wMinute As Short
    Public wSecond As Short
    Public wMilliseconds As Short
End Structure
End Namespace
