Namespace Utilities
''' <summary>
''' Right and bottom are exclusive, so left 10 and right 110 give a width of 100.
''' </summary>
Public Structure RECT
    Public left As Integer
    Public top As Integer
    Public right As Integer
    Public bottom As Integer
End Structure
End Namespace
