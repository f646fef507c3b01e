' Records how the reboot step of a patch job went, keyed by the job's GUID, and converts it to and
' from a '!'-separated text record. Serialize writes the version, the GUID and eleven fields in a
' fixed order, and Deserialize reads them back by position. A record with a different leading
' version yields Nothing. Both dates go through a text format that holds whole seconds only, so a
' round trip drops any milliseconds.
Imports System.Text

Namespace QUALAVEX
Public Class PatchJobReboot

    Public Shared SerializationVersion As Integer = 1

    Public ReadOnly Property PatchJobGUID As Guid

    Public Property RebootAction As Integer
    Public Property RebootMode As Integer
    Public Property PreRebootScript As String
    Public Property PostRebootScript As String
    Public Property RebootedByAutomate As Boolean
    Public Property UserLoggedInAtReboot As Boolean
    Public Property MaintenanceMode As Boolean
    Public Property Delayed As Boolean
    Public Property Aborted As Boolean
    Public Property ShutdownDate As Date
    Public Property BootUpDate As Date

    Public Sub New(patchJobGuid As Guid)
        Me.PatchJobGUID = patchJobGuid
    End Sub

    Public Function Serialize() As String
        ' This format has no fractional seconds, so a ShutdownDate of 10:15:30.750 reads back as
        ' 10:15:30. An unset Date is written as "0001-01-01 00:00:00".
        Dim dateFormat = "yyyy-MM-dd HH:mm:ss"
        Dim sb As New StringBuilder(5000)

        sb.AppendFormat("{0}!", PatchJobReboot.SerializationVersion)
        sb.AppendFormat("{0}!", Me.PatchJobGUID)
        sb.AppendFormat("{0}!", Me.RebootAction)
        sb.AppendFormat("{0}!", Me.RebootMode)
        ' The script texts are stored as they are, so they must not contain '!'. One would split
        ' into an extra field and push the booleans and dates out of position.
        sb.AppendFormat("{0}!", Me.PreRebootScript)
        sb.AppendFormat("{0}!", Me.PostRebootScript)
        ' Booleans are written as "True" or "False", which Convert.ToBoolean accepts when the
        ' record is read back.
        sb.AppendFormat("{0}!", Me.RebootedByAutomate)
        sb.AppendFormat("{0}!", Me.UserLoggedInAtReboot)
        sb.AppendFormat("{0}!", Me.MaintenanceMode)
        sb.AppendFormat("{0}!", Me.Delayed)
        sb.AppendFormat("{0}!", Me.Aborted)
        sb.AppendFormat("{0}!", Me.ShutdownDate.ToString(dateFormat))
        ' With no trailing '!', a well-formed record splits into thirteen parts, indices 0 to 12.
        sb.AppendFormat("{0}", Me.BootUpDate.ToString(dateFormat))

        Return sb.ToString
    End Function

    Public Shared Function Deserialize(serializedPatchJobReboot As String) As PatchJobReboot
        Dim reboot As PatchJobReboot

        If String.IsNullOrEmpty(serializedPatchJobReboot) Then
            reboot = Nothing
        Else
            Dim data() As String = serializedPatchJobReboot.Split("!"c)
            ' Only the text of the first field is compared. For example, a stored "2" against the
            ' current version 1 returns Nothing without reading the other fields.
            If data(0) <> PatchJobReboot.SerializationVersion.ToString Then
                reboot = Nothing
            Else
                ' Convert.ToDateTime reads the dates back using the current culture. A record that
                ' is too short throws IndexOutOfRangeException instead of returning Nothing.
                reboot = New PatchJobReboot(New Guid(data(1))) With {
                    .RebootAction = Convert.ToInt32(data(2)),
                    .RebootMode = Convert.ToInt32(data(3)),
                    .PreRebootScript = data(4),
                    .PostRebootScript = data(5),
                    .RebootedByAutomate = Convert.ToBoolean(data(6)),
                    .UserLoggedInAtReboot = Convert.ToBoolean(data(7)),
                    .MaintenanceMode = Convert.ToBoolean(data(8)),
                    .Delayed = Convert.ToBoolean(data(9)),
                    .Aborted = Convert.ToBoolean(data(10)),
                    .ShutdownDate = Convert.ToDateTime(data(11)),
                    .BootUpDate = Convert.ToDateTime(data(12))
                }
            End If
        End If

        Return reboot
    End Function

End Class
End Namespace
