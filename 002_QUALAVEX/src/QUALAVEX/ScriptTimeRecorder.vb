' Pairs five header fields with a list of time records and converts the whole set to and from one
' pipe-delimited string. PipeSerialize writes a TR tag, the header, then four fields per record,
' and PipeDeserialize reads them back from the same positions after splitting on every '|'. A
' value survives the round trip only if its encoded form holds no '|'.
Imports System.Text
Imports System.Collections.Generic

Namespace QUALAVEX
Public Class ScriptTimeRecorder
    Implements ITimeRecorder

#Region " Properties "
    Public Property TicketID As String Implements ITimeRecorder.TicketID
    Public Property TicketCloseOn As Integer Implements ITimeRecorder.TicketCloseOn
    Public Property Subject As String Implements ITimeRecorder.Subject
    Public Property Category As String Implements ITimeRecorder.Category
    Public Property Requestor As String Implements ITimeRecorder.Requestor
    ''' <summary>
    ''' Only the five-argument constructor creates this list; after the parameterless one it must be
    ''' assigned before either pipe method, since both use it.
    ''' </summary>
    Public Property TimeRecords As IList(Of ITimeRecord) Implements ITimeRecorder.TimeRecords
#End Region

#Region " Constructors "
    Public Sub New(T As String, o As Integer, s As String, c As String, r As String)
        TicketID = T
        TicketCloseOn = o
        Subject = s
        Category = c
        Requestor = r
        TimeRecords = New List(Of ITimeRecord)
    End Sub
    Sub New()
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Every value is passed through EvvaLinStringEncode, and PipeDeserialize reverses it with
    ''' EvvaLinStringDecode. Each record appends its four fields in the order Description, Minutes,
    ''' Category, Owner.
    ''' </summary>
    Public Function PipeSerialize() As String Implements ITimeRecorder.PipeSerialize
        Dim report As StringBuilder = New StringBuilder()
        'Add header
        report.Append(String.Format("TR|{0}|{1}|{2}|{3}|{4}", StringUtilities.EvvaLinStringEncode(Me.TicketID), Me.TicketCloseOn, StringUtilities.EvvaLinStringEncode(Me.Subject), StringUtilities.EvvaLinStringEncode(Me.Category), StringUtilities.EvvaLinStringEncode(Me.Requestor)))
        'Add lines
        Dim tr As ScriptTimeRecord
        For Each trecord As ITimeRecord In Me.TimeRecords
            ' Implicit narrowing: every item in TimeRecords must be a ScriptTimeRecord, or this
            ' assignment throws InvalidCastException.
            tr = trecord
            report.Append("|")
            report.Append(StringUtilities.EvvaLinStringEncode(tr.Description))
            report.Append("|")
            report.Append(StringUtilities.EvvaLinStringEncode(tr.Minutes))
            report.Append("|")
            report.Append(StringUtilities.EvvaLinStringEncode(tr.Category))
            report.Append("|")
            report.Append(StringUtilities.EvvaLinStringEncode(tr.Owner))
        Next
        Return report.ToString
    End Function
    'This method will clear the child collection and the fill it with what was passed in
    Public Sub PipeDeserialize(inputString As String) Implements ITimeRecorder.PipeDeserialize
        Dim lines() As String = inputString.Split("|"c)
        Dim i As Integer
        ' Clearing happens before the tag and length checks, so input not starting with TR, or
        ' with fewer than six fields, leaves an empty list while the header keeps its old values.
        Me.TimeRecords.Clear()
        Select Case lines(0)
            Case "TR"
                If lines.Length >= 6 Then
                    Me.TicketID = StringUtilities.EvvaLinStringDecode(lines(1))
                    ' CType throws if field 2 is not a number; by then the list is cleared and
                    ' TicketID already replaced.
                    Me.TicketCloseOn = CType(lines(2), Integer)
                    Me.Subject = StringUtilities.EvvaLinStringDecode(lines(3))
                    Me.Category = StringUtilities.EvvaLinStringDecode(lines(4))
                    Me.Requestor = StringUtilities.EvvaLinStringDecode(lines(5))
                    i = 6
                    ' Only complete groups of four are read: with 14 fields, i takes 6 and 10,
                    ' then 14 fails the test, giving two records; 13 fields yield one record and
                    ' drop the last three.
                    While i + 3 < lines.Length
                        Dim tl As ScriptTimeRecord = New ScriptTimeRecord
                        tl.Description = StringUtilities.EvvaLinStringDecode(lines(i))
                        tl.Minutes = StringUtilities.EvvaLinStringDecode(lines(i + 1))
                        tl.Category = StringUtilities.EvvaLinStringDecode(lines(i + 2))
                        tl.Owner = StringUtilities.EvvaLinStringDecode(lines(i + 3))
                        Me.TimeRecords.Add(tl)
                        i += 4
                    End While
                End If
        End Select
    End Sub

#End Region

End Class
End Namespace
