' Holds one patch's result within a patch job, keyed by that job's GUID, and turns it into a
' '!'-separated text record and back. Serialize writes the version number, the GUID and then the
' five fields in a fixed order. Deserialize splits on '!' and reads each field by its position, so
' the two methods must keep the same field order. A record whose first field is not the current
' version gives Nothing rather than a half-read object.
Imports System.Text

Namespace QUALAVEX
Public Class PatchJobPatch

    ''' <summary>
    ''' This value is written as the first field and compared on read, so changing it makes every
    ''' record written under the old number deserialize to Nothing.
    ''' </summary>
    Public Shared SerializationVersion As Integer = 1

    Public ReadOnly Property PatchJobGUID As Guid

    Public Property PatchId As String
    Public Property Operation As Integer
    Public Property ResultCode As Integer
    Public Property HResult As Long
    ''' <summary>
    ''' Kept as a plain Integer rather than PatchType, so values outside the enum pass through
    ''' Serialize and Deserialize unchanged.
    ''' </summary>
    Public Property Type As Integer

    Public Enum PatchType
        ''' <summary> Unknown type </summary>
        Unknown = 0
        ' DB value = 0

        ''' <summary> Microsoft Patch (not third party patching) </summary>
        Microsoft = 1
        ' DB value = 1

        ''' <summary> Third party patching (not Microsft's) </summary>
        ThirdParty = 2
        ' DB value = 2
    End Enum

    ''' <summary>
    ''' ResultCode's numbers: 0 to 5 are the Windows Update Agent's OperationResultCode values, which
    ''' the Microsoft patches report as they are; the others follow them.
    ''' </summary>
    Public Enum ResultCodeTypes
        InProgress = 1
        Success = 2
        Fail = 4
        SuccessRebootRequired = 6
        NotApplicable = 7
        NotUninstallable = 8
    End Enum

    Public Sub New(pjGuid As Guid)
        Me.PatchJobGUID = pjGuid
    End Sub

    Public Sub New(patchJobGuid As Guid, patchId As String, operation As Integer, resultCode As Integer, hResult As Long, patchType As Integer)
        Me.PatchJobGUID = patchJobGuid
        Me.PatchId = patchId
        Me.Operation = operation
        Me.ResultCode = resultCode
        Me.HResult = hResult
        Me.Type = patchType
    End Sub

    Public Function Serialize() As String
        Dim sb As New StringBuilder(5000)

        sb.AppendFormat("{0}!", PatchJobPatch.SerializationVersion)
        sb.AppendFormat("{0}!", Me.PatchJobGUID)
        ' PatchId must not contain '!', because Deserialize splits on every '!' and a stray one
        ' would shift the later fields.
        sb.AppendFormat("{0}!", Me.PatchId)
        sb.AppendFormat("{0}!", Me.Operation)
        sb.AppendFormat("{0}!", Me.ResultCode)
        sb.AppendFormat("{0}!", Me.HResult)
        ' The last field has no trailing '!', so a well-formed record splits into exactly seven
        ' parts, indices 0 to 6.
        sb.AppendFormat("{0}", Me.Type)

        Return sb.ToString
    End Function

    Public Shared Function Deserialize(serializedPatch As String) As PatchJobPatch
        Dim patch As PatchJobPatch

        If String.IsNullOrEmpty(serializedPatch) Then
            patch = Nothing
        Else
            Dim data() As String = serializedPatch.Split("!"c)
            ' The check compares text: a record starting "1!" matches version 1, while one
            ' starting "2!" returns Nothing.
            If data(0) <> PatchJobPatch.SerializationVersion.ToString Then
                patch = Nothing
            Else
                ' New Guid parses the text that Guid.ToString wrote. A record with fewer than
                ' seven parts throws IndexOutOfRangeException, and non-numeric text throws
                ' FormatException.
                patch = New PatchJobPatch(New Guid(data(1))) With {
                    .PatchId = data(2),
                    .Operation = Convert.ToInt32(data(3)),
                    .ResultCode = Convert.ToInt32(data(4)),
                    .HResult = Convert.ToInt64(data(5)),
                    .Type = Convert.ToInt32(data(6))
                }
            End If
        End If

        Return patch
    End Function

End Class
End Namespace
