' Lists what a metrics engine needs from its host, for both computers and network devices. The
' host supplies metric policies and takes back the effective policies. It gathers information
' described by instructions into dictionaries keyed by string, and stores collected data for a
' policy with its data store and template. The network variants take a device id, since the host
' may serve several devices, while the computer variants act on the one computer.
Option Strict On
Option Explicit On

Namespace Metrics
    Public Interface IMetricsEngineHost
        Function GetAllComputerDeviceMetricPolicies() As List(Of MetricPolicy)
        Function GetAllNetworkDeviceMetricPolicies() As List(Of MetricPolicy)

        ''' <summary>
        ''' Receives the whole list at once, in the host's own EffectiveMetricPolicy type rather
        ''' than a shared interface.
        ''' </summary>
        Sub RegisterEffectiveMetricPolicies(ByVal policyList As List(Of EffectiveMetricPolicy))

        ''' <summary>
        ''' Returns values as Object, so callers must cast each entry.
        ''' </summary>
        Function GetComputerInformation(ByVal gatherInstructions As List(Of EvvaLin.Interfaces.Consumers.Metrics.IDataGatherInstruction)) As Dictionary(Of String, Object)
        Function GetNetworkInformation(ByVal deviceId As Int32, ByVal gatherInstructions As List(Of EvvaLin.Interfaces.Consumers.Metrics.IDataGatherInstruction)) As Dictionary(Of String, Object)

        Sub SaveComputerCollectedData(ByVal emp As EffectiveMetricPolicy, ByVal ds As EvvaLin.Interfaces.Consumers.Metrics.IMetricDataStore,
                                      ByVal mt As EvvaLin.Interfaces.Consumers.Metrics.IMetricTemplate)
        Sub SaveNetworkDeviceCollectedData(ByVal deviceId As Int32, ByVal emp As EffectiveMetricPolicy, ByVal ds As EvvaLin.Interfaces.Consumers.Metrics.IMetricDataStore,
                                      ByVal mt As EvvaLin.Interfaces.Consumers.Metrics.IMetricTemplate)
    End Interface
End Namespace
