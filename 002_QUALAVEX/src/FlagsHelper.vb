''' <summary>
''' Reports a fixed feature switch: IsEnabled always returns True, whatever the caller's state.
''' </summary>
Module FlagsHelper
    Friend Function IsEnabled() As Boolean
        Return True
    End Function
End Module
