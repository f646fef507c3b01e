' Holds one metric policy's settings as plain auto-properties with no validation, defaults or
' logic, so each value is stored exactly as assigned.
Namespace Metrics
Public Class MetricPolicy

    Public Property MetricPolicyId As Int32
    Public Property TargetType As Int32
    Public Property TargetId As Int32
    Public Property PolicyName As String
    Public Property CondenseIntervalInDays As String
    Public Property DeletionIntervalInDays As Int32
    Public Property SampleIntervalInSeconds As Int32
    Public Property IsCollectionAlignedWithClock As Boolean
    Public Property AcceptableDriftInSeconds As Int32
    Public Property ConfigurationMetdata As String
    Public Property TargetKey As String
    Public Property TemplateGuid As Guid
    Public Property CreationDate As DateTime
    Public Property LifespanInDays As Int32
    Public Property UploadFrequencyInMinutes As Int32
    ''' <summary>
    ''' These ids sit beside the seconds and minutes values, and nothing in this class keeps each
    ''' pair in step.
    ''' </summary>
    Public Property SampleIntervalId As Int32
    Public Property UploadFrequencyId As Int32
End Class
End Namespace
