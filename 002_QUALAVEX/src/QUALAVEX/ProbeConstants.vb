' Enums used by the probe for command codes, command status, readiness-check results, log sections
' and levels, and storage types.
Namespace QUALAVEX
Public Class ProbeConstants

    ''' <summary>
    ''' TftpSend takes 12 implicitly and UpdateEvvaLin is pinned to 14, so 13 has no name; the list
    ''' ends with AgentReadinessCheck at 22.
    ''' </summary>
    Enum ProbeCommands
        Unknown
        RefreshConfig
        GetOid
        SetOid
        Walk
        PushEvvaLin
        StopService
        InitiateNetworkScan
        FastTalk
        CollectAsap
        ToggleDebugging
        ForceDetection
        TftpSend
        UpdateEvvaLin = 14
        RefreshLtSilent = 15
        TraceDump
        EnableCollection
        DisableCollection
        PurgeDevices
        UnignoreDevices
        RemoveSubnet
        AgentReadinessCheck
    End Enum

    ''' <summary>
    ''' Starts at 1, so 0, the value of an unset variable, has no name here.
    ''' </summary>
    Enum AgentReadinessCheckStatus
        NotApplicable = 1
        NotTested = 2
        NotReady = 3
        Ready = 4
        Attempted = 5
        Failed = 6
        NoValidCredentials = 7
        AgentInstalled = 8
        CantInstallService = 9
        RunningAsLocalSystem = 10
        NoValidDotNet = 11
        CaExecMissing = 12
        PsExecMissing = 13
        LtSilentMissing = 14
    End Enum

    Enum ProbeCommandStatus
        ''' <summary>
        ''' Unknown is -1, so WaitingForRetrieval is 0, the value of an unset variable, and Failed
        ''' is 5.
        ''' </summary>
        Unknown = -1
        WaitingForRetrieval
        BeingRetrieved
        Retrieved
        Running
        Complete
        Failed
    End Enum

    Enum ProbeLogSection
        Generic
        Supervisor
        SnmpTraps
        Syslogs
        NetFlow
        Discovery
        Detection
        Collection
        Push
        ''' <summary>
        ''' Count comes last, so its value, 9, equals the number of sections before it.
        ''' </summary>
        Count
    End Enum

    Enum ProbeLogLevel
        None
        Errors
        SignificantActivity
        NormalActivity
    End Enum

    Enum ProbeDeviceStorageTypes
        [Other] = 1
        [RAM] = 2
        [VirtualMemory] = 3
        [FixedDisk] = 4
        [RemovableDisk] = 5
        [FloppyDisk] = 6
        [CompactDisc] = 7
        [RAMDisk] = 8
        [FlashMemory] = 9
        [NetworkDisk] = 10
        ''' <summary>
        ''' Unknown is set apart at 99, leaving 11 to 98 unnamed.
        ''' </summary>
        [Unknown] = 99
    End Enum

End Class
End Namespace
