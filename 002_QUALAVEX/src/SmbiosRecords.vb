Option Strict On
Option Explicit On

''' <summary>
''' The SMBIOS structures that SmbiosParser splits the firmware table into, and the decoders of the
''' structure types SystemInventory reads. Offsets are those of the DMTF SMBIOS specification; a
''' field past the structure's formatted length reads as 0.
''' </summary>
Namespace SmbiosRecords

    ''' <summary>
    ''' One structure: the formatted area (type, length, handle, fields) followed by its strings,
    ''' each ended by a NUL. FirmwareInfo holds the decoded fields, Nothing for types not decoded.
    ''' </summary>
    Friend Class IndexedItem
        Public ReadOnly Type As Integer
        Public ReadOnly Length As Integer
        Public ReadOnly InstanceId As Integer
        Public ReadOnly Version As Integer
        Public ReadOnly FirmwareInfo As Object
        Private ReadOnly strings As New List(Of String)

        Public Sub New(ByVal data() As Byte, ByVal version As Integer)
            Type = data(0)
            Length = data(1)
            InstanceId = BitConverter.ToUInt16(data, 2)
            Me.Version = version
            Dim start As Integer = Length
            For index As Integer = Length To data.Length - 1
                If data(index) = 0 Then
                    If index > start Then strings.Add(Text.Encoding.ASCII.GetString(data, start, index - start))
                    start = index + 1
                End If
            Next
            If start < data.Length Then strings.Add(Text.Encoding.ASCII.GetString(data, start, data.Length - start))
            FirmwareInfo = SmbiosParser.CreateStructure(data, Type, 0, Length)
        End Sub

        ''' <summary>
        ''' The string a field numbers, counting from 1; 0 or a number past the last string gives "".
        ''' </summary>
        Public Function GetString(ByVal number As Integer) As String
            If number < 1 OrElse number > strings.Count Then Return ""
            Return strings(number - 1)
        End Function
    End Class

    ''' <summary>
    ''' Reads the little-endian fields of one structure's formatted area.
    ''' </summary>
    Friend MustInherit Class StructureFields
        Private ReadOnly data() As Byte
        Private ReadOnly offset As Integer
        Private ReadOnly length As Integer

        Protected Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            Me.data = data
            Me.offset = offset
            Me.length = length
        End Sub

        Protected Function ReadByte(ByVal position As Integer) As Integer
            If position >= length OrElse offset + position >= data.Length Then Return 0
            Return data(offset + position)
        End Function

        Protected Function ReadWord(ByVal position As Integer) As Integer
            Return ReadByte(position) Or (ReadByte(position + 1) << 8)
        End Function

        Protected Function ReadDword(ByVal position As Integer) As Long
            Return CLng(ReadWord(position)) Or (CLng(ReadWord(position + 2)) << 16)
        End Function

        Protected Function ReadQword(ByVal position As Integer) As Long
            Return ReadDword(position) Or (ReadDword(position + 4) << 32)
        End Function

        Protected Function Bit(ByVal position As Integer, ByVal number As Integer) As Boolean
            Return (ReadByte(position) And (1 << number)) <> 0
        End Function
    End Class

    ''' <summary>
    ''' Type 0. Feature1 to Feature8 are the bits of the first characteristics extension byte,
    ''' Feature9 to Feature12 the low four bits of the second, whose bit 4 marks a virtual machine.
    ''' </summary>
    Friend Class BiosInfo
        Inherits StructureFields
        Public ReadOnly Vendor, BiosVersion, ReleaseDate, RomSize As Integer
        Public ReadOnly Characteristics As Long
        Public ReadOnly Feature1, Feature2, Feature3, Feature4, Feature5, Feature6, Feature7, Feature8, Feature9, Feature10, Feature11, Feature12 As Boolean
        Public ReadOnly IsVirtualMachine As Boolean
        Public ReadOnly ReleaseMajor, ReleaseMinor, ControllerMajor, ControllerMinor As Integer

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            Vendor = ReadByte(4)
            BiosVersion = ReadByte(5)
            ReleaseDate = ReadByte(8)
            RomSize = ReadByte(9)
            Characteristics = ReadQword(&HA)
            Feature1 = Bit(&H12, 0) : Feature2 = Bit(&H12, 1) : Feature3 = Bit(&H12, 2) : Feature4 = Bit(&H12, 3)
            Feature5 = Bit(&H12, 4) : Feature6 = Bit(&H12, 5) : Feature7 = Bit(&H12, 6) : Feature8 = Bit(&H12, 7)
            Feature9 = Bit(&H13, 0) : Feature10 = Bit(&H13, 1) : Feature11 = Bit(&H13, 2) : Feature12 = Bit(&H13, 3)
            IsVirtualMachine = Bit(&H13, 4)
            ReleaseMajor = ReadByte(&H14)
            ReleaseMinor = ReadByte(&H15)
            ControllerMajor = ReadByte(&H16)
            ControllerMinor = ReadByte(&H17)
        End Sub
    End Class

    ''' <summary>
    ''' Type 1. The UUID's first three fields are little-endian, as Guid's byte order is.
    ''' </summary>
    Friend Class SystemInfo
        Inherits StructureFields
        Public ReadOnly Manufacturer, ProductName, Version, SerialNumber, WakeUpType, SkuNumber, Family As Integer
        Public ReadOnly Uuid As Guid

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            Manufacturer = ReadByte(4)
            ProductName = ReadByte(5)
            Version = ReadByte(6)
            SerialNumber = ReadByte(7)
            Dim uuidBytes(15) As Byte
            For index As Integer = 0 To 15
                uuidBytes(index) = CByte(ReadByte(8 + index))
            Next
            Uuid = New Guid(uuidBytes)
            WakeUpType = ReadByte(&H18)
            SkuNumber = ReadByte(&H19)
            Family = ReadByte(&H1A)
        End Sub
    End Class

    ''' <summary>
    ''' Type 2.
    ''' </summary>
    Friend Class BaseBoardStructure
        Inherits StructureFields
        Public ReadOnly Manufacturer, Product, Version, SerialNumber As Integer

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            Manufacturer = ReadByte(4)
            Product = ReadByte(5)
            Version = ReadByte(6)
            SerialNumber = ReadByte(7)
        End Sub
    End Class

    ''' <summary>
    ''' Type 3. The type byte's top bit tells whether the chassis has a lock.
    ''' </summary>
    Friend Class ChassisInfo
        Inherits StructureFields
        Public ReadOnly Manufacturer, Type, BootUpState, PowerSupplyState, ThermalState, SecurityStatus As Integer
        Public ReadOnly LockPresent As Boolean

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            Manufacturer = ReadByte(4)
            Type = ReadByte(5) And &H7F
            LockPresent = Bit(5, 7)
            BootUpState = ReadByte(9)
            PowerSupplyState = ReadByte(&HA)
            ThermalState = ReadByte(&HB)
            SecurityStatus = ReadByte(&HC)
        End Sub
    End Class

    ''' <summary>
    ''' Type 4. The cache handles are those of the type 7 structures, &amp;HFFFF when there is none.
    ''' </summary>
    Friend Class ProcessorInfo
        Inherits StructureFields
        Public ReadOnly SocketDesignation, ExternalClock, CurrentSpeed, Upgrade, L1CacheHandle, L2CacheHandle, L3CacheHandle As Integer
        Public ReadOnly SerialNumber, PartNumber, CoreCount, ThreadCount As Integer
        Public ReadOnly ProcessorId As Long
        Public ReadOnly SocketPopulated, Capable64Bit, MultiCore, HardwareThread, ExecuteProtection, Virtualization As Boolean

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            SocketDesignation = ReadByte(4)
            ProcessorId = ReadQword(8)
            ExternalClock = ReadWord(&H12)
            CurrentSpeed = ReadWord(&H16)
            SocketPopulated = Bit(&H18, 6)
            Upgrade = ReadByte(&H19)
            L1CacheHandle = ReadWord(&H1A)
            L2CacheHandle = ReadWord(&H1C)
            L3CacheHandle = ReadWord(&H1E)
            SerialNumber = ReadByte(&H20)
            PartNumber = ReadByte(&H22)
            CoreCount = ReadByte(&H23)
            ThreadCount = ReadByte(&H25)
            Capable64Bit = Bit(&H26, 2)
            MultiCore = Bit(&H26, 3)
            HardwareThread = Bit(&H26, 4)
            ExecuteProtection = Bit(&H26, 5)
            Virtualization = Bit(&H26, 6)
        End Sub
    End Class

    ''' <summary>
    ''' Type 7. InstalledSize is in KB: the size word's top bit counts it in 64 KB units.
    ''' </summary>
    Friend Class CacheStructure
        Inherits StructureFields
        Public ReadOnly InstalledSize As Integer

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            Dim size As Integer = ReadWord(9)
            InstalledSize = If((size And &H8000) <> 0, (size And &H7FFF) * 64, size)
        End Sub
    End Class

    ''' <summary>
    ''' Type 17. Size is in MB: &amp;H7FFF points to the extended size, and the size word's top bit
    ''' counts it in KB.
    ''' </summary>
    Friend Class MemoryDeviceInfo
        Inherits StructureFields
        Public ReadOnly TotalWidth, DataWidth, FormFactor, DeviceLocator, BankLocator, Type, Speed As Integer
        Public ReadOnly Manufacturer, SerialNumber, AssetTag, PartNumber As Integer
        Public ReadOnly Size As Long

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            TotalWidth = ReadWord(8)
            DataWidth = ReadWord(&HA)
            Dim sizeWord As Integer = ReadWord(&HC)
            If sizeWord = &H7FFF Then
                Size = ReadDword(&H1C)
            ElseIf (sizeWord And &H8000) <> 0 Then
                Size = (sizeWord And &H7FFF) \ 1024
            Else
                Size = sizeWord
            End If
            FormFactor = ReadByte(&HE)
            DeviceLocator = ReadByte(&H10)
            BankLocator = ReadByte(&H11)
            Type = ReadByte(&H12)
            Speed = ReadWord(&H15)
            Manufacturer = ReadByte(&H17)
            SerialNumber = ReadByte(&H18)
            AssetTag = ReadByte(&H19)
            PartNumber = ReadByte(&H1A)
        End Sub
    End Class

    ''' <summary>
    ''' Type 6. CurrentSpeed is in nanoseconds; InstalledSize's low seven bits are a power of two
    ''' in MB.
    ''' </summary>
    Friend Class MemoryModuleInfo
        Inherits StructureFields
        Public ReadOnly SocketDesignation, BankConnections, CurrentSpeed, Type, InstalledSize As Integer

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            SocketDesignation = ReadByte(4)
            BankConnections = ReadByte(5)
            CurrentSpeed = ReadByte(6)
            Type = ReadWord(7)
            InstalledSize = ReadByte(9)
        End Sub
    End Class

    ''' <summary>
    ''' Type 9.
    ''' </summary>
    Friend Class SlotStructure
        Inherits StructureFields
        Public ReadOnly SlotDesignation, SlotType, BusWidth, Usage, Length, SlotId As Integer
        Public ReadOnly Provides5Volts, Provides33Volts, IsShared, SupportsPmeSignal As Boolean

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            SlotDesignation = ReadByte(4)
            SlotType = ReadByte(5)
            BusWidth = ReadByte(6)
            Usage = ReadByte(7)
            Me.Length = ReadByte(8)
            SlotId = ReadWord(9)
            Provides5Volts = Bit(&HB, 1)
            Provides33Volts = Bit(&HB, 2)
            IsShared = Bit(&HB, 3)
            SupportsPmeSignal = Bit(&HC, 0)
        End Sub
    End Class

    ''' <summary>
    ''' Type 27: the device type is the low five bits of its byte, the status the top three.
    ''' </summary>
    Friend Class CoolingDeviceStructure
        Inherits StructureFields
        Public ReadOnly DeviceType, Status As Integer

        Public Sub New(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer)
            MyBase.New(data, offset, length)
            DeviceType = ReadByte(6) And &H1F
            Status = ReadByte(6) >> 5
        End Sub
    End Class

End Namespace
