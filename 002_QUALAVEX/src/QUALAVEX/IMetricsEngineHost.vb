Imports EvvaLin.Interfaces.Consumers.Metrics
Imports System.Collections.Generic

Namespace QUALAVEX
''' <summary>
''' Computer data and network device data follow two parallel paths. Each has a policy list, a
''' gather call and a save call. The device versions add an Integer device id.
''' </summary>
Public Interface IMetricsEngineHost

    ''' <summary>
    ''' Counterpart for the computer itself of the network device policy list below.
    ''' </summary>
    Function GetAllComputerDeviceMetricPolicies() As List(Of MetricPolicy)

    ''' <summary>
    ''' Returns a list of all network device metric policies assigned to the computer managing the device 
    ''' </summary>
    ''' <remarks>This will include metrics for all network devices managed by this online computer when applicable</remarks>
    Function GetAllNetworkDeviceMetricPolicies() As List(Of MetricPolicy)

    ''' <summary>
    ''' Registers an effective metric policy
    ''' </summary>
    ''' <remarks>The policy host tracks the effective metric policies as reported by the local agent policy host instances.  Depending on
    ''' platform, this list will be purged when outdated automatically or offline when the client disconnects for an underlying platform client.</remarks>
    Sub RegisterEffectiveMetricPolicies(policyList As List(Of EffectiveMetricPolicy))


    ''' <summary>
    ''' Returns the data to gather about the computer itself based upon the gather instructions
    ''' </summary>
    Function GetComputerInformation(ByVal gatherInstructions As List(Of IDataGatherInstruction)) As Dictionary(Of String, Object)

    ''' <summary>
    ''' Returns the collected data as described by the gatherInstructions for the device 
    ''' </summary>
    ''' <remarks>
    ''' Note: Only implemented in the agent plug-in (currently) as hosts (other than the agent) do not measure metrics
    ''' </remarks>
    Function GetNetworkInformation(ByVal deviceId As Integer, ByVal gatherInstructions As List(Of IDataGatherInstruction)) As Dictionary(Of String, Object)

    ''' <summary>
    ''' Records the collected data
    ''' </summary>
    ''' <remarks>This will queue the collected data and ensure that it is sent appropriately to the hosting platform</remarks>
    Sub SaveComputerCollectedData(ByVal emp As EffectiveMetricPolicy,
                                  ByVal ds As IMetricDataStore, ByVal mt As IMetricTemplate)

    ''' <summary>
    ''' Records the collected data for the device
    ''' </summary>
    ''' <remarks>This will queue the collected data and ensure that it is sent appropriately to the hosting platform</remarks>
    Sub SaveNetworkDeviceCollectedData(ByVal deviceId As Integer, ByVal emp As EffectiveMetricPolicy,
                                  ByVal ds As IMetricDataStore, ByVal mt As IMetricTemplate)


End Interface
End Namespace
