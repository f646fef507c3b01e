' A contract for a ticket-linked record that holds ticket details and its time records, and
' converts to and from one string.
Imports MeldeLix.Scripting

Public Interface ITimeRecorder

    Property TicketID() As String
    Property TicketCloseOn() As Integer
    Property Subject() As String
    Property Category() As String
    Property Requestor() As String
    Property TimeRecords() As Generic.IList(Of ITimeRecord)

    Function PipeSerialize() As String

    Sub PipeDeserialize(ByVal inputString As String)

End Interface
