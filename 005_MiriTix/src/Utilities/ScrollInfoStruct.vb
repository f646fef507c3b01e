Namespace Utilities
''' <summary>
''' The native SCROLLINFO. cbSize must hold its size, 28 bytes, and fMask says which fields count.
''' </summary>
Public Structure ScrollInfoStruct
    Public cbSize As Integer
    Public fMask As Integer
    Public nMin As Integer
    Public nMax As Integer
    Public nPage As Integer
    Public nPos As Integer
    Public nTrackPos As Integer
End Structure
End Namespace
