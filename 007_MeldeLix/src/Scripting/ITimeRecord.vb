' Holds one time entry as four string properties; Minutes is text, not a number.
Namespace Scripting
    Public Interface ITimeRecord

        Property Description() As String

        Property Minutes() As String

        Property Category() As String

        Property Owner() As String
    End Interface
End Namespace
