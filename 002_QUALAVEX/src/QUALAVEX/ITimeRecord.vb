' One time entry; Minutes is a string, like every other property.
Namespace QUALAVEX
Public Interface ITimeRecord
    Property Description() As String
    Property Minutes() As String
    Property Category() As String
    Property Owner() As String
End Interface
End Namespace
