' Turns flag bitmasks into text and declares enumerations whose values are raw SMBIOS codes.
' BuildFlagNames and BuildAltFlagNames test fixed bits from lowest to highest, append one
' StringTable fragment per set bit and then strip trailing commas. Most enums start at Other = 1
' and count up implicitly, some start at 0, and several jump to &HA0 for a later block. The
' literal cases in SmbiosParser.CreateStructure use the same numbers as SMBIOSTypes.
Option Strict On
Option Explicit On

Friend Module FlagDescriptions

    ''' <summary>
    ''' Checks the six bits 1 to 32 in ascending order, so flags = 5 appends the 200891 fragment and
    ''' then the 201034 fragment; bits from 64 upward are ignored.
    ''' </summary>
    Public Function BuildFlagNames(ByVal flags As Integer) As String
        Dim result As String = ""

        If (flags And 1) = 1 Then
            result &= StringTable.fmf(200891)
        End If
        If (flags And 2) = 2 Then
            result &= StringTable.fmf(200865)
        End If
        If (flags And 4) = 4 Then
            result &= StringTable.fmf(201034)
        End If
        If (flags And 8) = 8 Then
            result &= StringTable.fmf(201087)
        End If
        If (flags And 16) = 16 Then
            result &= StringTable.fmf(200974)
        End If
        If (flags And 32) = 32 Then
            result &= StringTable.fmf(201005)
        End If

        ' Trailing commas on the joined text are removed; when none of the six bits is set the
        ' result is an empty string.
        Return result.TrimEnd(","c)
    End Function

    ''' <summary>
    ''' Uses the same scheme, limited to bits 1, 2 and 4 with its own fragments; flags = 6 appends
    ''' the 201098 fragment then the 201131 fragment, and flags = 8 gives an empty string.
    ''' </summary>
    Public Function BuildAltFlagNames(ByVal flags As Integer) As String
        Dim result As String = ""

        If (flags And 1) = 1 Then
            result &= StringTable.fmf(201165)
        End If
        If (flags And 2) = 2 Then
            result &= StringTable.fmf(201098)
        End If
        If (flags And 4) = 4 Then
            result &= StringTable.fmf(201131)
        End If

        Return result.TrimEnd(","c)
    End Function


    ''' <summary>
    ''' An enum member without a value is the previous one plus one, so Other = 1, Unknown = 2, and
    ''' CentralProcessor through VideoProcessor take 3 to 6; the same holds for the enums below.
    ''' </summary>
    Public Enum SMBProcessorType
        Other = 1
        Unknown
        CentralProcessor
        MathProcessor
        DSPProcessor
        VideoProcessor
    End Enum

    Public Enum SMBCacheType
        Other = 1
        Unknown
        Instruction
        Data
        Unified
    End Enum

    ''' <summary>
    ''' Every member here is a distinct bit, from Other = 1 and Unknown = 2 up to Asynchronous = 64,
    ''' so values can be combined with Or and tested with And.
    ''' </summary>
    Public Enum SMBSRAMType
        Other = 1
        Unknown
        NonBurst = 1 << 2
        Burst = 1 << 3
        PipelineBurst = 1 << 4
        Synchronous = 1 << 5
        Asynchronous = 1 << 6
    End Enum

    ''' <summary>
    ''' Other through AGP8X take 1 to 19; PC98C20 restarts at &amp;HA0 = 160, leaving 20 to 159
    ''' unnamed, and the block ends at PCIExpressGen3x16 = 182, e.g. a raw 165 is PCIExpress.
    ''' </summary>
    Public Enum SMBSlotType
        Other = 1
        Unknown
        ISA
        MCA
        EISA
        PCI
        PCCardPCMCIA
        VLVESA
        Proprietary
        ProcessorCardSlot
        ProprietaryMemoryCardSlot
        IORiserCardSlot
        NuBus
        PCI66MHzCapable
        AGP
        AGP2X
        AGP4X
        PCIX
        AGP8X
        PC98C20 = &HA0
        PC98C24
        PC98E
        PC98LocalBus
        PC98Card
        PCIExpress
        PCIExpressx1
        PCIExpressx2
        PCIExpressx4
        PCIExpressx8
        PCIExpressx16
        PCIExpressGen2
        PCIExpressGen2x1
        PCIExpressGen2x2
        PCIExpressGen2x4
        PCIExpressGen2x8
        PCIExpressGen2x16
        PCIExpressGen3
        PCIExpressGen3x1
        PCIExpressGen3x2
        PCIExpressGen3x4
        PCIExpressGen3x8
        PCIExpressGen3x16
    End Enum

    Public Enum SMBSlotUsage
        Other = 1
        Unknown
        Available
        InUse
    End Enum

    ''' <summary>
    ''' Runs from Other = 1 to _32x = 14; the leading underscores only make names that start with a
    ''' digit legal.
    ''' </summary>
    Public Enum SMBSlotBusWidth
        Other = 1
        Unknown
        _8bit
        _16bit
        _32bit
        _64bit
        _128bit
        _1x
        _2x
        _4x
        _8x
        _12x
        _16x
        _32x
    End Enum

    Public Enum SMBSlotLength
        Other = 1
        Unknown
        ShortLength
        LongLength
    End Enum

    ''' <summary>
    ''' Starts at None = 0, not 1, and runs to SAS = 33, then _8251Compatible jumps to &amp;HA0 =
    ''' 160.
    ''' </summary>
    Public Enum SMBPortType
        None
        ParallelPortXTATCompatible
        ParallelPortPS2
        ParallelPortECP
        ParallelPortEPP
        ParallelPortECPEPP
        SerialPortXTATCompatible
        SerialPort16450Compatible
        SerialPort16550Compatible
        SerialPort16550ACompatible
        SCSIPort
        MIDIPort
        JoyStickPort
        KeyboardPort
        MousePort
        SSASCSI
        USB
        FireWireIEEEP1394
        PCMCIATypeI2
        PCMCIATypeII
        PCMCIATypeIII
        Cardbus
        AccessBusPort
        SCSIII
        SCSIWide
        PC98
        PC98Hireso
        PCH98
        VideoPort
        AudioPort
        ModemPort
        NetworkPort
        SATA
        SAS
        _8251Compatible = &HA0
    End Enum

    ''' <summary>
    ''' IntRefridgeration is 9; ActiveCooling restarts at &amp;H10 = 16 and PassiveCooling follows
    ''' at 17, so 10 to 15 have no member.
    ''' </summary>
    Public Enum SMBCoolingDeviceType
        Other = 1
        Unknown
        Fan
        Blower
        ChipFan
        CabinetFan
        PowerSupplyFan
        HeatPipe
        IntRefridgeration
        ActiveCooling = &H10
        PassiveCooling
    End Enum

    Public Enum SMBCoolingDeviceStatus
        Other = 1
        Unknown
        OK
        NonCritical
        Critical
        NonRecoverable
    End Enum

    ''' <summary>
    ''' Starts at None = 0 and runs to SASSATAPlugReceptacle = 34; the PC98 group restarts at
    ''' &amp;HA0 = 160 and ends with PC98Full = 164.
    ''' </summary>
    Public Enum SMBConnectorType
        None
        Centronics
        MiniCentronics
        Proprietary
        DB25pinmale
        DB25pinfemale
        DB15pinmale
        DB15pinfemale
        DB9pinmale
        DB9pinfemale
        RJ11
        RJ45
        _50pinMiniSCSI
        MiniDIN
        MicroDIN
        PS2
        Infrared
        HPHIL
        AccessBusUSB
        SSASCSI
        CircularDIN8male
        CircularDIN8female
        OnBoardIDE
        OnBoardFloppy
        _9pinDual
        _25pinDual
        _50pinDual
        _68pinDual
        OnBoardSoundInputfromCDROM
        MiniCentronicsType14
        MiniCentronicsType26
        Minijack
        BNC
        _1394
        SASSATAPlugReceptacle
        PC98 = &HA0
        PC98Hireso
        PCH98
        PC98Note
        PC98Full
    End Enum

    Public Enum SMBSecurotyStatus
        Other = 1
        Unknown
        None
        Externalinterfacelockedout
        Externalinterfaceenabled
    End Enum

    Public Enum SMBChassisStatus
        Other = 1
        Unknown
        Safe
        Warning
        Critical
        Nonrecoverable
    End Enum

    ''' <summary>
    ''' Consecutive from Other = 1 to StickPC = 36 with no gaps.
    ''' </summary>
    Public Enum SMBChassisType
        Other = 1
        Unknown
        Desktop
        LowProfileDesktop
        PizzaBox
        MiniTower
        Tower
        Portable
        LapTop
        Notebook
        HandHeld
        DockingStation
        AllinOne
        SubNotebook
        Spacesaving
        LunchBox
        MainServerChassis
        ExpansionChassis
        SubChassis
        BusExpansionChassis
        PeripheralChassis
        RAIDChassis
        RackMountChassis
        SealedcasePC
        MultisystemChassis
        CompactPCI
        AdvancedTCA
        Blade
        BladeEnclosure
        Tablet
        Convertible
        Detachable
        IoTGateway
        EmbeddedPC
        MiniPC
        StickPC
    End Enum

    ''' <summary>
    ''' Starts at BIOSInformation = 0; OEMStrings is set to &amp;HB = 11, so 10 has no member, and
    ''' the run ends at ManagementHostController = 42. Inactive = 126 and EndOfTable = 127 follow,
    ''' then FirmwareVolume = 128 and MemorySPD = 130 start a block ending at OemProcessorBusSpeed =
    ''' 132, e.g. 17 is MemoryDevice and 27 CoolingDevice.
    ''' </summary>
    Public Enum SMBIOSTypes
        BIOSInformation
        SystemInformation
        BaseBoard
        SystemEnclosure
        ProcessorInformation
        MemoryController
        MemoryModule
        CacheInformation
        PortConnector
        SystemSlot
        OEMStrings = &HB
        SystemConfigOptions
        BiosLanguage
        GroupAssociations
        SystemEventLog
        PhysicalMemoryArray
        MemoryDevice
        a32BitMemoryErrorInfo
        ArrayMappedAddress
        MemoryMappedAddress
        BuiltInPointingDevice
        PortableBattery
        SystemReset
        HardwareSecurity
        SystemPowerControls
        VoltageProbe
        CoolingDevice
        TemperatureProbe
        CurrentProbe
        OOBRemoteAccess
        BISEntryPoint
        SystemBootInformation
        a64BitMemoryErrorInfo
        ManagementDevice
        ManagementDeviceComponent
        ManagementDeviceThreshold
        MemoryChannel
        IPMIDevice
        SystemPowerSupply
        AdditionalInformation
        OnboardDevices
        ManagementHostController
        Inactive = 126
        EndOfTable
        FirmwareVolume = 128
        MemorySPD = 130
        OemProcessorType
        OemProcessorBusSpeed
    End Enum

    Public Enum SMBECCType
        Other = 1
        Unknown
        None
        Parity
        SinglebitECC
        MultibitECC
    End Enum

    ''' <summary>
    ''' None is 6 here rather than 0, and the list is consecutive up to SocketSP3r2 = 56, so
    ''' inserting a member mid-list would shift every later code.
    ''' </summary>
    Public Enum SMBSocketType
        Other = 1
        Unknown
        DaughterBoard
        ZIFSocket
        ReplaceablePiggyBack
        None
        LIFSocket
        Slot1
        Slot2
        Socket370
        SlotA
        SlotM
        Socket423
        SocketA
        Socket478
        Socket754
        Socket940
        Socket939
        SocketmPGA604
        SocketLGA771
        SocketLGA775
        SocketS1
        SocketAM2
        SocketF1207
        SocketLGA1366
        SocketG34
        SocketAM3
        SocketC32
        SocketLGA1156
        SocketLGA1567
        SocketPGA988A
        SocketBGA1288
        SocketrPGA988B
        SocketBGA1023
        SocketBGA1224
        SocketLGA1155
        SocketLGA1356
        SocketLGA2011
        SocketFS1
        SocketFS2
        SocketFM1
        SocketFM2
        SocketLGA20113
        SocketLGA13563
        SocketLGA1150
        SocketBGA1168
        SocketBGA1234
        SocketBGA1364
        SocketAM4
        SocketLGA1151
        SocketBGA1356
        SocketBGA1440
        SocketBGA1515
        SocketLGA36471
        SocketSP3
        SocketSP3r2
    End Enum

    ''' <summary>
    ''' LinearFrameBuffer is 12 and PC98 jumps to &amp;HA0 = 160.
    ''' </summary>
    Public Enum SMBVideoArchitecture
        Other = 1
        Unknown
        CGA
        EGA
        VGA
        SVGA
        MDA
        HGC
        MCGA
        Adapter8514
        XGA
        LinearFrameBuffer
        PC98 = &HA0
    End Enum

    Public Enum SMBVideoMemoryType
        Other = 1
        Unknown
        VRAM
        DRAM
        SRAM
        WRAM
        EDORAM
        BurstSynchronousDRAM
        PipelinedBurstSRAM
        CDRAM
        DRAM3
        SDRAM
        SGRAM
    End Enum

    ''' <summary>
    ''' Reserved = 0 comes before Other, which keeps the value 1; ACPowerRestored is 8.
    ''' </summary>
    Public Enum SMBWakeUpType
        Reserved
        Other
        Unknown
        APMTimer
        ModemRing
        LANRemote
        PowerSwitch
        PCIPME
        ACPowerRestored
    End Enum

    ''' <summary>
    ''' Values are the raw firmware codes, starting at 1 like the enums above.
    ''' </summary>
    Public Enum SMBAssociativity
        ''' <summary>
        ''' Declaration order, not the way count, sets each code: __12waySetAssociative is 9 and
        ''' _20waySetAssociative, listed last, is 14.
        ''' </summary>
        Other = 1
        Unknown
        DirectMapped
        _2waySetAssociative
        _4waySetAssociative
        FullyAssociative
        _8waySetAssociative
        _16waySetAssociative
        __12waySetAssociative
        _24waySetAssociative
        _32waySetAssociative
        _48waySetAssociative
        _64waySetAssociative
        _20waySetAssociative
    End Enum

    ''' <summary>
    ''' Option1 to Option20 are 1 to 20; Option24 is set explicitly, so 21 to 23 have no member, and
    ''' Option25 is 25.
    ''' </summary>
    Public Enum KindCodeA
        Option1 = 1
        Option2
        Option3
        Option4
        Option5
        Option6
        Option7
        Option8
        Option9
        Option10
        Option11
        Option12
        Option13
        Option14
        Option15
        Option16
        Option17
        Option18
        Option19
        Option20
        Option24 = 24
        Option25
    End Enum

    ''' <summary>
    ''' Consecutive codes 1 to 15.
    ''' </summary>
    Public Enum KindCodeB
        Option1 = 1
        Option2
        Option3
        Option4
        Option5
        Option6
        Option7
        Option8
        Option9
        Option10
        Option11
        Option12
        Option13
        Option14
        Option15
    End Enum

    ''' <summary>
    ''' Consecutive codes 1 to 13.
    ''' </summary>
    Public Enum KindCodeC
        Option1 = 1
        Option2
        Option3
        Option4
        Option5
        Option6
        Option7
        Option8
        Option9
        Option10
        Option11
        Option12
        Option13
    End Enum
End Module
