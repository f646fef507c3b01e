Namespace QUALAVEX.BranoViaLibrary
    ''' <summary>
    ''' The probe's features as the PROBE_FEATURE_ bits that BranoViaSystem.DisabledFeatures turns
    ''' off: IP scans, detection, collection and the background (online status) scans.
    ''' </summary>
    Public Class clsBranoViaCapabilities
        Public Enum CapabilityFlags
            FeatureNetworkScan = ProbeConstants.PROBE_FEATURE_DISCOVERY
            FeatureDiscoveryScan = ProbeConstants.PROBE_FEATURE_DETECTION
            FeatureCollectionScan = ProbeConstants.PROBE_FEATURE_COLLECTION
            FeatureBackgroundScan = ProbeConstants.PROBE_FEATURE_CHECK_ONLINE_STATUS
        End Enum
    End Class
End Namespace
