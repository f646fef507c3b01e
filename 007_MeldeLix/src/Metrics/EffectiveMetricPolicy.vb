Namespace Metrics
''' <summary>
''' One metric the engine collects: a MetricPolicy applied to one target key (the computer, or one
''' row of an array template such as a drive). EffectiveMetricId stays 0 and IsSynchronized False
''' until the host has registered the metric with the server.
''' </summary>
Public Class EffectiveMetricPolicy

    Public Property EffectiveMetricId As Int32
    Public Property TargetType As Int32
    Public Property TargetId As Int32
    Public Property TargetKey As String
    Public Property TemplateGuid As Guid
    Public Property SampleIntervalInSeconds As Int32
    Public Property SampleIntervalId As Int32
    Public Property IsCollectionAlignedWithClock As Boolean
    Public Property ConfigurationMetdata As String
    Public Property IsSynchronized As Boolean

    Public Shared Function CreateFromMetricPolicy(ByVal mp As MetricPolicy, ByVal targetKey As String) As EffectiveMetricPolicy
        Dim emp As New EffectiveMetricPolicy
        emp.TargetType = mp.TargetType
        emp.TargetId = mp.TargetId
        emp.TargetKey = targetKey
        emp.TemplateGuid = mp.TemplateGuid
        emp.SampleIntervalInSeconds = mp.SampleIntervalInSeconds
        emp.SampleIntervalId = mp.SampleIntervalId
        emp.IsCollectionAlignedWithClock = mp.IsCollectionAlignedWithClock
        emp.ConfigurationMetdata = mp.ConfigurationMetdata
        Return emp
    End Function

    ''' <summary>
    ''' True when both collect the same thing: the same template for the same target and key. How
    ''' often they collect does not count here.
    ''' </summary>
    Public Function IsLogicallyEquivalent(ByVal other As EffectiveMetricPolicy) As Boolean
        Return TemplateGuid = other.TemplateGuid AndAlso TargetType = other.TargetType AndAlso
               TargetId = other.TargetId AndAlso String.Equals(TargetKey, other.TargetKey)
    End Function

    ''' <summary>
    ''' True when both collect at the same interval, with the same clock alignment and template
    ''' configuration.
    ''' </summary>
    Public Function IsConfigurationEquivalent(ByVal other As EffectiveMetricPolicy) As Boolean
        Return SampleIntervalInSeconds = other.SampleIntervalInSeconds AndAlso SampleIntervalId = other.SampleIntervalId AndAlso
               IsCollectionAlignedWithClock = other.IsCollectionAlignedWithClock AndAlso String.Equals(ConfigurationMetdata, other.ConfigurationMetdata)
    End Function

    ''' <summary>
    ''' Takes over the other policy's interval, alignment and configuration; the id, target and
    ''' synchronized state stay.
    ''' </summary>
    Public Sub SetConfigurationInformation(ByVal other As EffectiveMetricPolicy)
        SampleIntervalInSeconds = other.SampleIntervalInSeconds
        SampleIntervalId = other.SampleIntervalId
        IsCollectionAlignedWithClock = other.IsCollectionAlignedWithClock
        ConfigurationMetdata = other.ConfigurationMetdata
    End Sub

    ''' <summary>
    ''' Folds a logically equivalent policy into this one: the metric is collected at the shorter of
    ''' the two intervals.
    ''' </summary>
    Public Sub MergePolicy(ByVal other As EffectiveMetricPolicy)
        If other.SampleIntervalInSeconds < SampleIntervalInSeconds Then
            SampleIntervalInSeconds = other.SampleIntervalInSeconds
            SampleIntervalId = other.SampleIntervalId
        End If
    End Sub

    ''' <summary>
    ''' Collected data is saved and timed under EffectiveMetricId, so a metric is collected only once
    ''' the server has given it an id and it has an interval.
    ''' </summary>
    Public Function IsValidForCollection() As Boolean
        Return EffectiveMetricId > 0 AndAlso SampleIntervalInSeconds > 0
    End Function

End Class
End Namespace
