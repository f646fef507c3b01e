Namespace QUALAVEX.RemoteControl
    Public Class ServiceStatus
        ''' <summary>
        ''' The settings that turn a probe feature off, as its bit of BranoViaSystem.DisabledFeatures.
        ''' </summary>
        Public Enum LT_SettingsItemType
            CYGNUS_DISABLE_TFTP_SERVER = ProbeConstants.PROBE_FEATURE_TFTP
        End Enum
    End Class
End Namespace
