' Ticket time log: ticket header fields plus a list of ITimeRecord entries, round-tripped through
' a single string by PipeSerialize and PipeDeserialize.
Imports System.Collections.Generic

Namespace QUALAVEX
Public Interface ITimeRecorder
    Property TicketID() As String
    Property TicketCloseOn() As Integer
    Property Subject() As String
    Property Category() As String
    Property Requestor() As String

    Property TimeRecords() As IList(Of ITimeRecord)
    Function PipeSerialize() As String
    Sub PipeDeserialize(inputString As String)
End Interface
End Namespace
