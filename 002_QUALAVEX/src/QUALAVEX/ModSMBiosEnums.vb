' Holds the numeric code tables used to name fields read from SMBIOS firmware structures, plus two
' helpers that turn slot characteristic bit masks into readable text. Each enum maps a raw byte
' from a structure to a member, so a code with no member still converts but prints as its number.
' Most tables reserve 1 for Other and 2 for Unknown, and several leave gaps or jump to codes at
' 128 or 160 and above. The two functions are independent of the enums and of each other, and each
' tests a fixed set of low bits.
Namespace QUALAVEX
Module ModSMBIOSEnums
#Region "Enumerations"
    ''' <summary>
    ''' Structure type numbers. There is no member for 10, and the numbering jumps from 42 to 126,
    ''' so a type byte such as 43 or 129 converts to an unnamed value. The members from 126 up sit
    ''' outside the contiguous run, so a range check such as value &lt;= 42 excludes them.
    ''' </summary>
    Enum SMBIOSTypes
        BIOSInformation = 0
        SystemInformation = 1
        BaseBoard = 2
        SystemEnclosure = 3
        ProcessorInformation = 4
        MemoryController = 5
        MemoryModule = 6
        CacheInformation = 7
        PortConnector = 8
        SystemSlot = 9
        OEMStrings = 11
        SystemConfigOptions = 12
        BiosLanguage = 13
        GroupAssociations = 14
        SystemEventLog = 15
        PhysicalMemoryArray = 16
        MemoryDevice = 17
        a32BitMemoryErrorInfo = 18
        ArrayMappedAddress = 19
        MemoryMappedAddress = 20
        BuiltInPointingDevice = 21
        PortableBattery = 22
        SystemReset = 23
        HardwareSecurity = 24
        SystemPowerControls = 25
        VoltageProbe = 26
        CoolingDevice = 27
        TemperatureProbe = 28
        CurrentProbe = 29
        OOBRemoteAccess = 30
        BISEntryPoint = 31
        SystemBootInformation = 32
        a64BitMemoryErrorInfo = 33
        ManagementDevice = 34
        ManagementDeviceComponent = 35
        ManagementDeviceThreshold = 36
        MemoryChannel = 37
        IPMIDevice = 38
        SystemPowerSupply = 39
        AdditionalInformation = 40
        OnboardDevices = 41
        ManagementHostController = 42
        Inactive = 126
        EndOfTable = 127
        FirmwareVolume = 128
        MemorySPD = 130
        OemProcessorType = 131
        OemProcessorBusSpeed = 132
    End Enum
    Enum SMBCacheType
        Other = 1
        Unknown = 2
        Instruction = 3
        Data = 4
        Unified = 5
    End Enum
    ''' <summary>
    ''' Values are the raw firmware codes, starting at 1. Members are not ordered by way count:
    ''' FullyAssociative is 6, 8-way is 7 and 20-way is 14, so numeric comparison does not rank
    ''' associativity.
    ''' </summary>
    Enum SMBAssociativity
        Other = 1
        Unknown = 2
        DirectMapped = 3
        _2waySetAssociative = 4
        _4waySetAssociative = 5
        FullyAssociative = 6
        _8waySetAssociative = 7
        _16waySetAssociative = 8
        __12waySetAssociative = 9
        _24waySetAssociative = 10
        _32waySetAssociative = 11
        _48waySetAssociative = 12
        _64waySetAssociative = 13
        _20waySetAssociative = 14
    End Enum
    Enum SMBProcessorType
        Other = 1
        Unknown = 2
        CentralProcessor = 3
        MathProcessor = 4
        DSPProcessor = 5
        VideoProcessor = 6
    End Enum
    ''' <summary>
    ''' PC98 sits at 160 rather than following LinearFrameBuffer at 12, so codes 13 through 159 have
    ''' no name.
    ''' </summary>
    Enum SMBVideoArchitecture
        Other = 1
        Unknown = 2
        CGA = 3
        EGA = 4
        VGA = 5
        SVGA = 6
        MDA = 7
        HGC = 8
        MCGA = 9
        a8514 = 10
        XGA = 11
        LinearFrameBuffer = 12
        PC98 = 160
    End Enum
    Enum SMBVideoMemoryType
        Other = 1
        Unknown = 2
        VRAM = 3
        DRAM = 4
        SRAM = 5
        WRAM = 6
        EDORAM = 7
        BurstSynchronousDRAM = 8
        PipelinedBurstSRAM = 9
        CDRAM = 10
        DRAM3 = 11
        SDRAM = 12
        SGRAM = 13
    End Enum
    ''' <summary>
    ''' All seven values are single bits (1, 2, 4 through 64), so one field may carry several at
    ''' once. Without a Flags attribute, a combination such as 12 (NonBurst plus Burst) prints as
    ''' "12" and must be tested with And, for example (v And SMBSRAMType.Burst) &lt;&gt; 0. No
    ''' member has the value 0 or 3.
    ''' </summary>
    Enum SMBSRAMType
        Other = 1
        Unknown = 2
        NonBurst = 4
        Burst = 8
        PipelineBurst = 16
        Synchronous = 32
        Asynchronous = 64
    End Enum
    ''' <summary>
    ''' Codes 21 to 23 have no member, so DDR3 is 24 rather than directly following DDR2FBDIMM at
    ''' 20.
    ''' </summary>
    Enum SMBMemoryType
        Other = 1
        Unknown = 2
        DRAM = 3
        EDRAM = 4
        VRAM = 5
        SRAM = 6
        RAM = 7
        ROM = 8
        FLASH = 9
        EEPROM = 10
        FEPROM = 11
        EPROM = 12
        CDRAM = 13
        DRAM3 = 14
        SDRAM = 15
        SGRAM = 16
        RDRAM = 17
        DDR = 18
        DDR2 = 19
        DDR2FBDIMM = 20
        DDR3 = 24
        FBD2 = 25
    End Enum
    Enum SMBMemoryFormFactor
        Other = 1
        Unknown = 2
        SIMM = 3
        SIP = 4
        Chip = 5
        DIP = 6
        ZIP = 7
        ProprietaryCard = 8
        DIMM = 9
        TSOP = 10
        Rowofchips = 11
        RIMM = 12
        SODIMM = 13
        SRIMM = 14
        FBDIMM = 15
    End Enum
    Enum SMBECCType
        Other = 1
        Unknown = 2
        None = 3
        Parity = 4
        SinglebitECC = 5
        MultibitECC = 6
    End Enum
    ''' <summary>
    ''' ActiveCooling and PassiveCooling jump to 16 and 17, leaving codes 10 to 15 unnamed.
    ''' </summary>
    Enum SMBCoolingDeviceType
        Other = 1
        Unknown = 2
        Fan = 3
        Blower = 4
        ChipFan = 5
        CabinetFan = 6
        PowerSupplyFan = 7
        HeatPipe = 8
        IntRefridgeration = 9
        ActiveCooling = 16
        PassiveCooling = 17
    End Enum
    Enum SMBCoolingDeviceStatus
        Other = 1
        Unknown = 2
        OK = 3
        NonCritical = 4
        Critical = 5
        NonRecoverable = 6
    End Enum
    ''' <summary>
    ''' Unlike most tables here, None takes code 0 and there is no Other or Unknown member. Codes 35
    ''' to 159 are unnamed before the PC98 group at 160 to 164.
    ''' </summary>
    Enum SMBConnectorType
        None = 0  ' &H0
        Centronics = 1
        MiniCentronics = 2
        Proprietary = 3
        DB25pinmale = 4
        DB25pinfemale = 5  ' 0x05
        DB15pinmale = 6
        DB15pinfemale = 7
        DB9pinmale = 8
        DB9pinfemale = 9  ' 0x09
        RJ11 = 10  ' 0x0A
        RJ45 = 11  ' 0x0B
        _50pinMiniSCSI = 12  ' 0x0C
        MiniDIN = 13  ' 0x0D
        MicroDIN = 14  ' 0x0E
        PS2 = 15  ' 0x0F
        Infrared = 16  ' 0x10
        HPHIL = 17  ' 0x11
        AccessBusUSB = 18  ' 0x12
        SSASCSI = 19  ' 0x13
        CircularDIN8male = 20  ' 0x14
        CircularDIN8female = 21  ' 0x15
        OnBoardIDE = 22  ' 0x16
        OnBoardFloppy = 23  ' 0x17
        _9pinDual = 24  ' 0x18
        _25pinDual = 25  ' 0x19
        _50pinDual = 26  ' 0x1A
        _68pinDual = 27  ' 0x1B
        OnBoardSoundInputfromCDROM = 28  ' 0x1C
        MiniCentronicsType14 = 29  ' 0x1D
        MiniCentronicsType26 = 30  ' 0x1E
        Minijack = 31  ' 0x1F
        BNC = 32  ' 0x20
        _1394 = 33  ' 0x21
        SASSATAPlugReceptacle = 34  ' 0x22
        PC98 = 160  ' 0xA0
        PC98Hireso = 161  ' 0xA1
        PCH98 = 162  ' 0xA2
        PC98Note = 163  ' 0xA3
        PC98Full = 164  ' 0xA4
    End Enum

    Enum SMBChassisType
        Other = 1
        Unknown = 2
        Desktop = 3
        LowProfileDesktop = 4
        PizzaBox = 5
        MiniTower = 6
        Tower = 7
        Portable = 8
        LapTop = 9
        Notebook = 10  ' 0x0A
        HandHeld = 11  ' 0x0B
        DockingStation = 12  ' 0x0C
        AllinOne = 13  ' 0x0D
        SubNotebook = 14  ' 0x0E
        Spacesaving = 15  ' 0x0F
        LunchBox = 16  ' 0x10
        MainServerChassis = 17  ' 0x11
        ExpansionChassis = 18  ' 0x12
        SubChassis = 19  ' 0x13
        BusExpansionChassis = 20  ' 0x14
        PeripheralChassis = 21  ' 0x15
        RAIDChassis = 22  ' 0x16
        RackMountChassis = 23  ' 0x17
        SealedcasePC = 24  ' 0x18
        MultisystemChassis = 25  ' 0x19
        CompactPCI = 26  ' 0x1A
        AdvancedTCA = 27  ' 0x1B
        Blade = 28  ' 0x1C
        BladeEnclosure = 29  ' 0x1D
        Tablet = 30  ' 0x1E
        Convertible = 31  ' 0x1F
        Detachable = 32  ' 0x20
        IoTGateway = 33  ' 0x21
        EmbeddedPC = 34  ' 0x22
        MiniPC = 35  ' 0x23
        StickPC = 36
    End Enum
    Enum SMBChassisStatus
        Other = 1
        Unknown = 2
        Safe = 3
        Warning = 4
        Critical = 5
        Nonrecoverable = 6
    End Enum
    Enum SMBSecurotyStatus
        Other = 1
        Unknown = 2
        None = 3
        Externalinterfacelockedout = 4
        Externalinterfaceenabled = 5
    End Enum
    ''' <summary>
    ''' Only the first member has an explicit value; the rest count up by one, so Other is 2,
    ''' ServerBlade is 3 and Interconnect is 13. Here Unknown is 1 and Other is 2, the reverse of
    ''' the other tables in this module, so a raw byte of 1 maps to Unknown.
    ''' </summary>
    Enum SMBBoardType As Integer
        kSMBBaseBoardUnknown = 1
        kSMBBaseBoardOther
        kSMBBaseBoardServerBlade
        kSMBBaseBoardConnectivitySwitch
        kSMBBaseBoardSystemMgmtModule
        kSMBBaseBoardProcessorModule
        kSMBBaseBoardIOModule
        kSMBBaseBoardMemoryModule
        kSMBBaseBoardDaughter
        kSMBBaseBoardMotherboard
        kSMBBaseBoardProcessorMemoryModule
        kSMBBaseBoardProcessorIOModule
        kSMBBaseBoardInterconnect
    End Enum
    ''' <summary>
    ''' None is 0 and the codes run from 0 to 33 without a gap, then jump to 160 for the last
    ''' member.
    ''' </summary>
    Enum SMBPortType
        None = 0  ' 0x00
        ParallelPortXTATCompatible = 1  ' 0x01
        ParallelPortPS2 = 2  ' 0x02
        ParallelPortECP = 3  ' 0x03
        ParallelPortEPP = 4  ' 0x04
        ParallelPortECPEPP = 5  ' 0x05
        SerialPortXTATCompatible = 6  ' 0x06
        SerialPort16450Compatible = 7  ' 0x07
        SerialPort16550Compatible = 8  ' 0x08
        SerialPort16550ACompatible = 9  ' 0x09
        SCSIPort = 10  ' 0x0A
        MIDIPort = 11  ' 0x0B
        JoyStickPort = 12  ' 0x0C
        KeyboardPort = 13  ' 0x0D
        MousePort = 14  ' 0x0E
        SSASCSI = 15  ' 0x0F
        USB = 16  ' 0x10
        FireWireIEEEP1394 = 17  ' 0x11
        PCMCIATypeI2 = 18  ' 0x12
        PCMCIATypeII = 19  ' 0x13
        PCMCIATypeIII = 20  ' 0x14
        Cardbus = 21  ' 0x15
        AccessBusPort = 22  ' 0x16
        SCSIII = 23  ' 0x17
        SCSIWide = 24  ' 0x18
        PC98 = 25
        PC98Hireso = 26
        PCH98 = 27
        VideoPort = 28
        AudioPort = 29
        ModemPort = 30
        NetworkPort = 31
        SATA = 32
        SAS = 33  ' 0x21
        _8251Compatible = 160  ' 0xA0
    End Enum
    ''' <summary>
    ''' Codes 20 to 159 are unnamed. From 165 the PCI Express members climb in groups of six for
    ''' each generation, a base entry then x1, x2, x4, x8 and x16: 165 to 170, 171 to 176, and 177
    ''' to 182.
    ''' </summary>
    Enum SMBSlotType
        Other = 1
        Unknown = 2
        ISA = 3
        MCA = 4
        EISA = 5
        PCI = 6
        PCCardPCMCIA = 7
        VLVESA = 8
        Proprietary = 9
        ProcessorCardSlot = 10
        ProprietaryMemoryCardSlot = 11
        IORiserCardSlot = 12
        NuBus = 13
        PCI66MHzCapable = 14
        AGP = 15
        AGP2X = 16
        AGP4X = 17
        PCIX = 18
        AGP8X = 19
        PC98C20 = 160
        PC98C24 = 161
        PC98E = 162
        PC98LocalBus = 163
        PC98Card = 164
        PCIExpress = 165
        PCIExpressx1 = 166
        PCIExpressx2 = 167
        PCIExpressx4 = 168
        PCIExpressx8 = 169
        PCIExpressx16 = 170
        PCIExpressGen2 = 171
        PCIExpressGen2x1 = 172
        PCIExpressGen2x2 = 173
        PCIExpressGen2x4 = 174
        PCIExpressGen2x8 = 175
        PCIExpressGen2x16 = 176
        PCIExpressGen3 = 177
        PCIExpressGen3x1 = 178
        PCIExpressGen3x2 = 179
        PCIExpressGen3x4 = 180
        PCIExpressGen3x8 = 181
        PCIExpressGen3x16 = 182
    End Enum
    Enum SMBSlotBusWidth
        Other = 1
        Unknown = 2
        _8bit = 3
        _16bit = 4
        _32bit = 5
        _64bit = 6
        _128bit = 7
        _1x = 8
        _2x = 9
        _4x = 10
        _8x = 11
        _12x = 12
        _16x = 13
        _32x = 14
    End Enum
    Enum SMBSlotUsage
        Other = 1
        Unknown = 2
        Available = 3
        InUse = 4
    End Enum
    Enum SMBSlotLength
        Other = 1
        Unknown = 2
        ShortLength = 3
        LongLength = 4
    End Enum
    ''' <summary>
    ''' The codes run without a gap from 1 to 56, and None sits at 6 in the middle rather than at 0.
    ''' </summary>
    Enum SMBSocketType
        Other = 1
        Unknown = 2
        DaughterBoard = 3
        ZIFSocket = 4
        ReplaceablePiggyBack = 5
        None = 6
        LIFSocket = 7
        Slot1 = 8
        Slot2 = 9
        Socket370 = 10
        SlotA = 11
        SlotM = 12
        Socket423 = 13
        SocketA = 14
        Socket478 = 15
        Socket754 = 16
        Socket940 = 17
        Socket939 = 18
        SocketmPGA604 = 19
        SocketLGA771 = 20
        SocketLGA775 = 21
        SocketS1 = 22
        SocketAM2 = 23
        SocketF1207 = 24
        SocketLGA1366 = 25
        SocketG34 = 26
        SocketAM3 = 27
        SocketC32 = 28
        SocketLGA1156 = 29
        SocketLGA1567 = 30
        SocketPGA988A = 31
        SocketBGA1288 = 32
        SocketrPGA988B = 33
        SocketBGA1023 = 34
        SocketBGA1224 = 35
        SocketLGA1155 = 36
        SocketLGA1356 = 37
        SocketLGA2011 = 38
        SocketFS1 = 39
        SocketFS2 = 40
        SocketFM1 = 41
        SocketFM2 = 42
        SocketLGA20113 = 43
        SocketLGA13563 = 44
        SocketLGA1150 = 45
        SocketBGA1168 = 46
        SocketBGA1234 = 47
        SocketBGA1364 = 48
        SocketAM4 = 49
        SocketLGA1151 = 50
        SocketBGA1356 = 51
        SocketBGA1440 = 52
        SocketBGA1515 = 53
        SocketLGA36471 = 54
        SocketSP3 = 55
        SocketSP3r2 = 56
    End Enum

    ''' <summary>
    ''' Builds a comma-separated list of phrases, one for each of the six low bits of C that is set,
    ''' in bit order from &amp;H1 up; bits above &amp;H20 are ignored. Each phrase is appended with
    ''' a trailing ", " that TrimEnd later strips. For C = &amp;H6 the result is "Provides 5.0
    ''' Volts, Provides 3.3 Volts", and for C = 0 it is an empty string.
    ''' </summary>
    Function SMBSlotCharacteristics(ByVal C As Integer) As String
        Dim str As String = ""
        If (C And &H1) = 1 Then
            str &= "Characteristics Unknown, "
        End If
        If (C And &H2) = 2 Then
            str &= "Provides 5.0 Volts, "
        End If
        If (C And &H4) = 4 Then
            str &= "Provides 3.3 Volts, "
        End If
        If (C And &H8) = 8 Then
            str &= "Slot’s opening is shared with another slot, "
        End If
        ' Comparing the masked value to 16 or 32 is the same as comparing it to &H10 or &H20, so
        ' each test is true only when that one bit is set.
        If (C And &H10) = 16 Then
            str &= "PC Card slot supports PC Card-16, "
        End If
        If (C And &H20) = 32 Then
            str &= "PC Card slot supports CardBus, "
        End If
        ' TrimEnd removes any trailing run of spaces and commas. That run only ever comes from the
        ' last separator, since no phrase ends in either character.
        Return str.TrimEnd(" "c, ","c)
    End Function

    ''' <summary>
    ''' Uses the same scheme as SMBSlotCharacteristics, but reads only bits &amp;H1, &amp;H2 and
    ''' &amp;H4. For C = 5 it gives the PME# phrase and then the SMBus phrase, joined by ", ".
    ''' </summary>
    Function SMBSlotCharacteristics2(ByVal C As Integer) As String
        Dim str As String = ""
        If (C And &H1) = 1 Then
            str &= "PCI slot supports Power Management Event (PME#) signal, "
        End If
        If (C And &H2) = 2 Then
            str &= "Slot supports hot-plug devices, "
        End If
        If (C And &H4) = 4 Then
            str &= "PCI slot supports SMBus signal, "
        End If
        Return str.TrimEnd(" "c, ","c)
    End Function

    ''' <summary>
    ''' Reserved is the only member at 0; Other and Unknown keep the usual 1 and 2.
    ''' </summary>
    Enum SMBWakeUpType
        Reserved = 0
        Other = 1
        Unknown = 2
        APMTimer = 3
        ModemRing = 4
        LANRemote = 5
        PowerSwitch = 6
        PCIPME = 7
        ACPowerRestored = 8
    End Enum
#End Region
End Module
End Namespace
