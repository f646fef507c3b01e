Namespace Utilities
Public Structure SMIOCTETS
    ''' <summary>
    ''' size counts the bytes that octets points to.
    ''' </summary>
    Public size As UInteger
    Public octets As IntPtr
End Structure
End Namespace
