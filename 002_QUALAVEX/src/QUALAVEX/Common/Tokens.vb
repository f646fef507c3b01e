Namespace QUALAVEX.Common
    ''' <summary>
    ''' The texts and keys the metrics engine logs and works with.
    ''' </summary>
    Public NotInheritable Class Tokens
        Public NotInheritable Class Common
            ''' <summary>
            ''' The target key of the metrics that a template collects for the whole computer or
            ''' device rather than for one of its parts.
            ''' </summary>
            Public Const SystemComputerTargetKey As String = "System"
        End Class

        Public NotInheritable Class Metrics
            Public Const SortingOutLogicallyEquivalentEffectiveMetrics As String = "Merging logically equivalent effective metrics"
            Public Const SampleRateCSAndId As String = "Kept: sample interval {0} s, interval id {1}"
            Public Const SampleRateAgainstId As String = "Merged: sample interval {0} s, interval id {1}"
            Public Const CreateComputerArraySetItemForTarget As String = "Effective metric of an array template for target "
            Public Const NWTemplatePolicy As String = "No template {0} for a network device policy"
            Public Const PreCollectInstructionsCount As String = "Pre-collection instructions: "
            Public Const GenerateingMetricDataGatherInstructions As String = "Data gather instructions of {0}"
            Public Const CollectionInstructionCount As String = "Collection instructions: "
            Public Const ValuesCollected As String = "{0} values collected"
            Public Const NoCollectionInstructions As String = "No collection instructions for device {0}"
            Public Const PerformingNetworkDeviceCollections As String = "Collections for network device "
        End Class

        Public NotInheritable Class Exception
            Public Const MetricFailure As String = "Metric collection failed: {0}"
        End Class
    End Class
End Namespace
