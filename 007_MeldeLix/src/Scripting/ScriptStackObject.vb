' Holds two groups of script-engine types: ScriptStackObject, a container whose shared factory
' methods pair an ObjectType with the payload property they fill, and the time-entry pair
' ScriptTimeRecorder and ScriptTimeRecord. A recorder owns a header (TicketID, TicketCloseOn,
' Subject, Category, Requestor) and a list of records. PipeSerialize flattens the header and
' records into one pipe-delimited string, and PipeDeserialize reads that string back into the same
' instance. Both directions pass each text field through the StringUtilities encode and decode
' pair, so the two must stay symmetric for a round trip.
Imports System.Text
Imports MeldeLix.Utilities

Namespace Scripting
    Public Class ScriptStackObject

        ''' <summary>
        ''' Left unassigned this is 0, which matches no StackObjectTypes member because the enum
        ''' starts at 1, so an object made with New and never typed fits none of the cases.
        ''' </summary>
        Private _ObjectType As StackObjectTypes
        Property ObjectType() As StackObjectTypes
            Get
                Return _ObjectType
            End Get
            Set(value As StackObjectTypes)
                _ObjectType = value
            End Set
        End Property

        Private _ObjectGuid As Guid = New Guid
        Property ObjectGuid() As Guid
            Get
                Return _ObjectGuid
            End Get
            Set(value As Guid)
                _ObjectGuid = value
            End Set
        End Property

        ' Internal lists and data structures for building return sets.
        Private _ObjectIdList As List(Of Integer) = Nothing
        ''' <summary>
        ''' Starts as Nothing, not an empty list, so a caller must assign a list before adding ids;
        ''' none of the factories below sets it.
        ''' </summary>
        Property ObjectIdList() As List(Of Integer)
            Get
                Return _ObjectIdList
            End Get
            Set(value As List(Of Integer))
                _ObjectIdList = value
            End Set
        End Property

        Private _ObjectData As String = Nothing
        Public Property ObjectData() As String
            Get
                Return _ObjectData
            End Get
            Set(value As String)
                _ObjectData = value
            End Set
        End Property

        Private _ObjectDataSet As DataSet = Nothing
        Public Property ObjectDataSet() As DataSet
            Get
                Return _ObjectDataSet
            End Get
            Set(value As DataSet)
                _ObjectDataSet = value
            End Set
        End Property

        Public Enum StackObjectTypes As Integer
            RequestToken = 1
            ProcessList = 2
            NewScriptInformation = 3
            CallingScriptInformation = 4
            DataSetResult = 5
        End Enum

        Public Shared Function CreateRequestTokenObject(ByVal g As Guid) As ScriptStackObject
            Return Nothing
        End Function

        ''' <summary>
        ''' Despite the Current in its name, the object is tagged CallingScriptInformation and
        ''' carries the text in ObjectData, while ObjectDataSet and ObjectIdList stay Nothing.
        ''' </summary>
        Public Shared Function CreateCurrentScriptInformationObject(ByVal scriptInfo As String) As ScriptStackObject
            Dim output As New ScriptStackObject
            output.ObjectType = StackObjectTypes.CallingScriptInformation
            output.ObjectData = scriptInfo
            Return output
        End Function

        ''' <summary>
        ''' Tags the object DataSetResult and stores the given DataSet in ObjectDataSet, leaving
        ''' ObjectData as Nothing.
        ''' </summary>
        Public Shared Function CreateDataSetObject(ByVal ds As DataSet) As ScriptStackObject
            Dim output As New ScriptStackObject
            output.ObjectType = StackObjectTypes.DataSetResult
            output.ObjectDataSet = ds
            Return output
        End Function

    End Class

    ''' <summary>
    ''' Holder for one time entry; Minutes is kept as text, so no numeric check happens here or
    ''' during serialization.
    ''' </summary>
    Public Class ScriptTimeRecord
        Implements ITimeRecord

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Arguments go, in order, to Description, Minutes, Category and Owner, the same order
        ''' PipeSerialize writes them.
        ''' </summary>
        Public Sub New(ByVal d As String, ByVal m As String, ByVal c As String, ByVal o As String)
            Me.Description = d
            Me.Minutes = m
            Me.Category = c
            Me.Owner = o
        End Sub

        Public Property Description() As String Implements ITimeRecord.Description
        Public Property Minutes() As String Implements ITimeRecord.Minutes
        Public Property Category() As String Implements ITimeRecord.Category
        Public Property Owner() As String Implements ITimeRecord.Owner

    End Class


    Public Class ScriptTimeRecorder
        Implements ITimeRecorder

        ''' <summary>
        ''' Both constructors create an empty TimeRecords list, so PipeSerialize and PipeDeserialize
        ''' can iterate and clear it without a null check.
        ''' </summary>
        Public Sub New()
            Me.TimeRecords = New List(Of ITimeRecord)
        End Sub

        ''' <summary>
        ''' T, o, s, c and r fill TicketID, TicketCloseOn, Subject, Category and Requestor, the
        ''' header order used in the serialized string.
        ''' </summary>
        Public Sub New(ByVal T As String, ByVal o As Integer, ByVal s As String, ByVal c As String, ByVal r As String)
            Me.TicketID = T
            Me.TicketCloseOn = o
            Me.Subject = s
            Me.Category = c
            Me.Requestor = r
            Me.TimeRecords = New List(Of ITimeRecord)
        End Sub

        Public Property TicketID() As String Implements ITimeRecorder.TicketID
        Public Property TicketCloseOn() As Integer Implements ITimeRecorder.TicketCloseOn
        Public Property Subject() As String Implements ITimeRecorder.Subject
        Public Property Category() As String Implements ITimeRecorder.Category
        Public Property Requestor() As String Implements ITimeRecorder.Requestor
        Public Property TimeRecords() As IList(Of ITimeRecord) Implements ITimeRecorder.TimeRecords

        Public Function PipeSerialize() As String Implements ITimeRecorder.PipeSerialize
            Dim builder As StringBuilder = New StringBuilder()

            ' The header is the version tag 1 followed by five fields, and TicketCloseOn is
            ' written as a plain integer without encoding so CInt can read it back. Example: a
            ' recorder with two entries yields 6 + 2×4 = 14 pipe-separated fields.
            builder.Append(String.Format("1|{0}|{1}|{2}|{3}|{4}",
                                         StringUtilities.EvvaLinStringEncode(Me.TicketID),
                                         Me.TicketCloseOn,
                                         StringUtilities.EvvaLinStringEncode(Me.Subject),
                                         StringUtilities.EvvaLinStringEncode(Me.Category),
                                         StringUtilities.EvvaLinStringEncode(Me.Requestor)))

            ' The loop variable is typed ScriptTimeRecord, so every item in TimeRecords must be
            ' that class; any other ITimeRecord implementation causes an InvalidCastException
            ' here.
            For Each tr As ScriptTimeRecord In Me.TimeRecords
                builder.Append("|")
                ' Splitting on pipes when reading only works if the encoded text of each field
                ' contains no pipe character.
                builder.Append(StringUtilities.EvvaLinStringEncode(tr.Description))
                builder.Append("|")
                builder.Append(StringUtilities.EvvaLinStringEncode(tr.Minutes))
                builder.Append("|")
                builder.Append(StringUtilities.EvvaLinStringEncode(tr.Category))
                builder.Append("|")
                builder.Append(StringUtilities.EvvaLinStringEncode(tr.Owner))
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Rebuilds this recorder from PipeSerialize output. A null input throws.
        ''' </summary>
        Public Sub PipeDeserialize(inputString As String) Implements ITimeRecorder.PipeDeserialize
            Dim records() As String = inputString.Split("|"c)
            ' The list is cleared before the version is checked. An unknown version or a short
            ' header therefore still leaves this recorder with no records, while the header
            ' properties keep their old values.
            Me.TimeRecords.Clear()

            Select Case records(0)
                Case "1"
                    ' Fewer than six fields means an incomplete header, so nothing is read and the
                    ' method returns quietly.
                    If records.Length < 6 Then
                        Return
                    Else
                        Me.TicketID = StringUtilities.EvvaLinStringDecode(records(1))
                        ' CInt throws on a non-numeric field.
                        Me.TicketCloseOn = CInt(records(2))
                        Me.Subject = StringUtilities.EvvaLinStringDecode(records(3))
                        Me.Category = StringUtilities.EvvaLinStringDecode(records(4))
                        Me.Requestor = StringUtilities.EvvaLinStringDecode(records(5))

                        Dim offset As Integer = 6

                        ' Only complete groups of four are read. Example: 14 fields give entries
                        ' at offsets 6 and 10, and then 17 < 14 fails. With 13 fields only offset
                        ' 6 passes (9 < 13), and the three leftover fields are ignored.
                        While offset + 3 < records.Length
                            Dim tr As New ScriptTimeRecord()
                            tr.Description = StringUtilities.EvvaLinStringDecode(records(offset))
                            tr.Minutes = StringUtilities.EvvaLinStringDecode(records(offset + 1))
                            tr.Category = StringUtilities.EvvaLinStringDecode(records(offset + 2))
                            tr.Owner = StringUtilities.EvvaLinStringDecode(records(offset + 3))
                            Me.TimeRecords.Add(tr)
                            offset += 4
                        End While
                    End If
            End Select
        End Sub

    End Class
End Namespace
