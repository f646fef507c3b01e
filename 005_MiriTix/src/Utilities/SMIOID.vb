Namespace Utilities
''' <summary>
''' Marshalling copies only the raw pointer's address, never the memory it points to.
''' </summary>
Public Structure SMIOID
    Public size As UInteger
    Public dwords As IntPtr
End Structure
End Namespace
