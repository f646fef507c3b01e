' Collects a hardware and operating-system inventory on Windows and posts it to the server as one
' NameValueCollection under the inventory command. CollectInventory drives the run in a fixed
' order. Gather plugins first send their own sections. The first hardware interface that returns
' data replaces the whole built-in run. Otherwise SMBIOS records from ReadSmbiosTables, WMI
' classes, the registry and the NetworkInformation API fill the collection, and override plugins
' may then rewrite it before it is sent. AddNetworkAdapters and AddOperatingSystemInfo append into
' whatever collection they are given, and NameValueCollection.Add appends a comma-separated value
' when a key already exists. GetOperatingSystemName and GetOperatingSystemVersion reuse
' AddOperatingSystemInfo on a scratch collection, and the smaller helpers each read one WMI value.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports MeldeLix.Constants.modEnums
Imports MiriTix.Utilities
Imports QUALAVEX.Classes.Models.SignUp

''' <summary>
''' Gathers inventory into a NameValueCollection and submits it through CommandBuilder.SendInfo
''' under cmdInventory. Repeated items use a prefix, a 1-based index and a field suffix, so each index
''' must be used once per item.
''' </summary>
Module SystemInventory
    ''' <summary>
    ''' Suite codes returned by GetSuiteCode as UInt16. Of these members, GetSuiteCode only ever
    ''' produces Unspecified, Enterprise and Home.
    ''' </summary>
    Public Enum OsSuiteKind As UInt16
        Unspecified = 0
        Workstation = 1
        DomainController = 2
        Server = 3
        Professional = 5
        Enterprise = 6
        Home = 9
    End Enum

    ''' <summary>
    ''' Returns True when the built-in inventory was gathered and either submitted successfully or
    ''' not meant to be sent. Returns False without compatibility WinNT, when the built-in collection
    ''' throws, or when submission reports failure. Plugins and hardware interfaces run first.
    ''' </summary>
    Public Function CollectInventory(Optional sendResults As Boolean = True,
                                     Optional ByRef hResults As NameValueCollection = Nothing) As Boolean
        Diagnostics2.Tracer.WriteTrace(StringTable.Lookup(251079), sendResults)
        ' genSN starts False and only the SMBIOS checks below set it to True. Its final value is
        ' compared with VirtualMachine near the end of the run.
        Dim genSN As Boolean = False
        Dim tmpResults As NameValueCollection = Nothing
        ' success stays False unless the built-in run reaches the send step or skips sending.
        ' Every exception caught by the outer handler therefore leads to a False return.
        Dim success As Boolean = False

        ' Collect Pluggable Module data
        Try
            ' Gather plugins are independent of the built-in inventory. Each plugin with section 3
            ' gets its own two-key collection and sends it as a separate cmdInventory message. One
            ' Try wraps the whole loop, so an exception in one plugin stops the remaining plugins
            ' but not the rest of the method.
            If Main.ObjPlugin IsNot Nothing Then
                For Each plugin As EvvaLin.Interfaces.IGather In Main.ObjPlugin.GatherPlugin.Values
                    If plugin.InventorySection = 3 Then
                        Dim _inv As NameValueCollection = Nothing
                        _inv = New NameValueCollection From {
                            {StringTable.Lookup(39642), StringTable.Lookup(39597)},
                            {StringTable.Lookup(39585), plugin.ConfigurationNumber.ToString}
                        }
                        ' The plugin may return a new collection or Nothing. Nothing means that
                        ' plugin sends no message.
                        _inv = plugin.GatherData(_inv)
                        If _inv IsNot Nothing Then

                            Dim outData As String = ""
                            outData = CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, _inv, "")

                            ' When the server reply holds the 39762 separator, only the text
                            ' before the first separator goes back to the plugin through
                            ' ProcessReturn.
                            If outData.Contains(StringTable.Lookup(39762)) Then
                                Dim subEntries = Split(outData, StringTable.Lookup(39762))
                                plugin.ProcessReturn(subEntries(0))
                            End If

                            ' The full reply always reaches ProcessIncomingCommands, separator or
                            ' not, and its result is ignored here.
                            QUALAVEX.AgentCommands.ProcessIncomingCommands(outData, Nothing)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(251011) & ex.Message)
        End Try

        'Process Hardware Interfaces
        Try
            If Main.ObjPlugin IsNot Nothing Then
                ' The first hardware interface that returns a collection ends the whole method:
                ' its data is sent and the command-processing result becomes the return value. In
                ' that case the built-in SMBIOS, NIC, GPU and OS collection, the override plugins
                ' and the VirtualMachine update never run. Interfaces that return Nothing are
                ' skipped.
                For Each item As EvvaLin.Interfaces.IInventory In Main.ObjPlugin.InventoryPlugin
                    Dim result = item.HardwareInventory()

                    If result IsNot Nothing Then
                        Return QUALAVEX.AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, result, ""), Nothing)
                    End If
                Next
            End If
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(251047) & ex.Message)
        End Try

        ' tmpResults is created fresh here, so nothing from the plugin phase enters the built-in
        ' collection.
        tmpResults = New NameValueCollection
        ' All built-in collection needs compatibility WinNT. Without it, the method returns False
        ' without gathering anything.
        If CompatibilityChecker.IsCompat(Compatiblity.WinNT) Then
            Try
                Dim inven As ItemIndex = Nothing
                ' When no SMBIOS index can be built, every hardware block up to the serial keys is
                ' skipped. NIC, GPU, network and OS data are still gathered and sent, and genSN
                ' stays False, which can reset VirtualMachine.
                inven = ReadSmbiosTables()
                If inven IsNot Nothing Then

                    Dim strSysSKU As String = ""
                    ' ReadBiosData runs once up front. Its normalized values feed both the type 0
                    ' block and the type 1 block below.
                    Dim biosProps As BiosData = ReadBiosData(inven)

                    If inven.HasType(0) Then
                        ' Only the first record of each single-instance type (0, 1, 2 and 3) is
                        ' used, and extra records of that type are ignored.
                        Dim biosItem As SmbiosRecords.IndexedItem = CType(inven.FindByType(0)(0), SmbiosRecords.IndexedItem)
                        Dim biosInfo As SmbiosRecords.BiosInfo = CType(biosItem.FirmwareInfo, SmbiosRecords.BiosInfo)
                        tmpResults.Add(StringTable.Lookup(251204), CommandBuilder.EncodeValue(biosItem.GetString(biosInfo.Vendor)))
                        tmpResults.Add(StringTable.Lookup(251256), CommandBuilder.EncodeValue(biosProps.BiosVersion))
                        tmpResults.Add(StringTable.Lookup(251260), CommandBuilder.EncodeValue(biosItem.GetString(biosInfo.ReleaseDate)))
                        ' The SMBIOS ROM size byte counts 64 KB blocks minus one, so a RomSize of
                        ' 15 becomes (15 + 1) * 64 = 1024.
                        tmpResults.Add(StringTable.Lookup(251248), CStr((biosInfo.RomSize + 1) * 64))
                        tmpResults.Add(StringTable.Lookup(251252), biosProps.SystemBiosVersion)
                        ' Controller major and minor numbers are joined by the 34036 string into
                        ' one version field, e.g. 1 and 12.
                        tmpResults.Add(StringTable.Lookup(251240), CStr(biosInfo.ControllerMajor) & StringTable.Lookup(34036) & CStr(biosInfo.ControllerMinor))
                        tmpResults.Add(StringTable.Lookup(251244), inven.PrimaryLabel)
                        tmpResults.Add(StringTable.Lookup(251232), inven.SecondaryLabel)
                        ' Feature flags 1 to 12 are written as integer text. Characteristics is
                        ' widened to Int64 before Math.Abs so that the whole value fits.
                        tmpResults.Add(StringTable.Lookup(251236), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature1))))
                        tmpResults.Add(StringTable.Lookup(251160), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature2))))
                        tmpResults.Add(StringTable.Lookup(251164), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature3))))
                        tmpResults.Add(StringTable.Lookup(251152), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature4))))
                        tmpResults.Add(StringTable.Lookup(251156), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature5))))
                        tmpResults.Add(StringTable.Lookup(251144), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature6))))
                        tmpResults.Add(StringTable.Lookup(251148), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature7))))
                        tmpResults.Add(StringTable.Lookup(251136), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature8))))
                        tmpResults.Add(StringTable.Lookup(251140), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature9))))
                        tmpResults.Add(StringTable.Lookup(251192), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature10))))
                        tmpResults.Add(StringTable.Lookup(251196), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature11))))
                        tmpResults.Add(StringTable.Lookup(251184), CStr(Math.Abs(Convert.ToInt32(biosInfo.Feature12))))
                        tmpResults.Add(StringTable.Lookup(251188), CStr(Math.Abs(Convert.ToInt64(biosInfo.Characteristics))))
                        ' Setting genSN here or below changes the rest of the run. Processor and
                        ' memory detail then come from WMI placeholders, the block near the end of
                        ' this section writes the extra serial keys, and the value is persisted
                        ' into VirtualMachine.
                        If biosInfo.IsVirtualMachine Then genSN = True
                    End If

                    ' The type 1 block is the only writer of the 251168 key, which the serial-key
                    ' branch later reads back through tmpResults.Item.
                    If inven.HasType(1) Then
                        Dim sysItem As SmbiosRecords.IndexedItem = CType(inven.FindByType(1)(0), SmbiosRecords.IndexedItem)
                        Dim sysInfo As SmbiosRecords.SystemInfo = CType(sysItem.FirmwareInfo, SmbiosRecords.SystemInfo)
                        tmpResults.Add(StringTable.Lookup(251176), CStr(Convert.ToInt32(sysInfo.WakeUpType)))
                        ' Manufacturer, name, serial and UUID come from ReadBiosData, with the
                        ' manufacturer already normalized. Version, SKU and family are read
                        ' directly from this record's strings.
                        tmpResults.Add(StringTable.Lookup(235067), CommandBuilder.EncodeValue(biosProps.BiosManufacturer))
                        tmpResults.Add(StringTable.Lookup(251180), CommandBuilder.EncodeValue(biosProps.BiosName))
                        tmpResults.Add(StringTable.Lookup(251168), CommandBuilder.EncodeValue(sysItem.GetString(sysInfo.Version)))
                        tmpResults.Add(StringTable.Lookup(251172), CommandBuilder.EncodeValue(biosProps.ChassisSerialNumber))
                        tmpResults.Add(StringTable.Lookup(251352), biosProps.ChassisUUID)
                        tmpResults.Add(StringTable.Lookup(251356), CommandBuilder.EncodeValue(sysItem.GetString(sysInfo.SkuNumber)))
                        tmpResults.Add(StringTable.Lookup(251344), CommandBuilder.EncodeValue(sysItem.GetString(sysInfo.Family)))
                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.Lookup(251348) & sysItem.GetString(sysInfo.ProductName))
                        ' The product name is lower-cased and matched against fixed markers. A
                        ' name containing 251329 is excluded outright. Otherwise any of the seven
                        ' markers sets genSN and keeps the product name for the serial-key branch.
                        If Not sysItem.GetString(sysInfo.ProductName).ToLower.Contains(StringTable.Lookup(251329)) Then
                            If sysItem.GetString(sysInfo.ProductName).ToLower.Contains(StringTable.Lookup(251384)) OrElse sysItem.GetString(sysInfo.ProductName).ToLower.Contains(StringTable.Lookup(251376)) OrElse
                                    sysItem.GetString(sysInfo.ProductName).ToLower.Contains(StringTable.Lookup(251369)) OrElse sysItem.GetString(sysInfo.ProductName).ToLower.Contains(StringTable.Lookup(251373)) OrElse sysItem.GetString(sysInfo.ProductName).ToLower.Contains(StringTable.Lookup(251361)) OrElse
                                    sysItem.GetString(sysInfo.ProductName).ToLower.Contains(StringTable.Lookup(251291)) OrElse sysItem.GetString(sysInfo.ProductName).ToLower.Contains(StringTable.Lookup(251295)) Then

                                genSN = True
                                ' The original-case product name is stored, and the serial-key
                                ' branch lower-cases it again before matching.
                                strSysSKU = sysItem.GetString(sysInfo.ProductName)
                            End If
                        End If
                    End If

                    If inven.HasType(2) Then
                        Dim boardItem As SmbiosRecords.IndexedItem = CType(inven.FindByType(2)(0), SmbiosRecords.IndexedItem)
                        Dim boardInfo As SmbiosRecords.BaseBoardStructure = CType(boardItem.FirmwareInfo, SmbiosRecords.BaseBoardStructure)
                        tmpResults.Add(StringTable.Lookup(251283), CommandBuilder.EncodeValue(boardItem.GetString(boardInfo.Product)))
                        tmpResults.Add(StringTable.Lookup(251287), CommandBuilder.EncodeValue(boardItem.GetString(boardInfo.SerialNumber)))
                        tmpResults.Add(StringTable.Lookup(251275), CommandBuilder.EncodeValue(boardItem.GetString(boardInfo.Version)))
                        tmpResults.Add(StringTable.Lookup(251279), CommandBuilder.EncodeValue(boardItem.GetString(boardInfo.Manufacturer)))
                        ' The board product is compared in upper case. The first clause is true
                        ' unless the name holds both 251267 and 251316. Together with any of the
                        ' five markers, it sets genSN and overwrites strSysSKU, so a board match
                        ' replaces a system-product match.
                        Dim strMB As String = boardItem.GetString(boardInfo.Product).ToUpperInvariant()
                        If (Not strMB.Contains(StringTable.Lookup(251267)) OrElse Not strMB.Contains(StringTable.Lookup(251316))) AndAlso
                            (strMB.Contains(StringTable.Lookup(251311)) OrElse strMB.Contains(StringTable.Lookup(251303)) OrElse strMB.Contains(StringTable.Lookup(251484)) OrElse strMB.Contains(StringTable.Lookup(251472)) OrElse strMB.Contains(StringTable.Lookup(251476))) Then
                            genSN = True
                            strSysSKU = boardItem.GetString(boardInfo.Product)
                        End If
                    End If

                    If inven.HasType(3) Then
                        ' Chassis type codes that count as a match for the 251510 field. The field
                        ' is 1 when chassis.Type is in this list and 0 otherwise, since
                        ' Convert.ToInt16 of a Boolean gives 1 or 0.
                        Dim listChassisTypes As New List(Of Integer)({&H8, &H9, &HA, &HB, &HC, &HE, &H1E, &H1F, &H20})
                        Dim chassisItem As SmbiosRecords.IndexedItem = CType(inven.FindByType(3)(0), SmbiosRecords.IndexedItem)
                        Dim chassis As SmbiosRecords.ChassisInfo = CType(chassisItem.FirmwareInfo, SmbiosRecords.ChassisInfo)
                        ' The chassis type is sent as its enum member name. A code with no member
                        ' makes Enum.GetName return Nothing.
                        tmpResults.Add(StringTable.Lookup(251470), CommandBuilder.EncodeValue([Enum].GetName(GetType(FlagDescriptions.SMBChassisType), chassis.Type)))
                        tmpResults.Add(StringTable.Lookup(251458), CStr(Convert.ToInt16(chassis.LockPresent)))
                        tmpResults.Add(StringTable.Lookup(251462), CommandBuilder.EncodeValue(chassisItem.GetString(chassis.Manufacturer)))
                        ' The state fields pass through CStr and Integer.Parse, so they are sent
                        ' as plain integer text.
                        tmpResults.Add(StringTable.Lookup(251514), CStr(Integer.Parse(CStr(chassis.SecurityStatus))))
                        tmpResults.Add(StringTable.Lookup(251518), CStr(Integer.Parse(CStr(chassis.BootUpState))))
                        tmpResults.Add(StringTable.Lookup(67534), CStr(Integer.Parse(CStr(chassis.PowerSupplyState))))
                        tmpResults.Add(StringTable.Lookup(251506), CStr(Integer.Parse(CStr(chassis.ThermalState))))
                        tmpResults.Add(StringTable.Lookup(251510), CStr(Convert.ToInt16(listChassisTypes.Contains(CInt(chassis.Type)))))
                    End If

                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.Lookup(251498))
                    ' CPU values start as fixed strings and are replaced only if the WMI read
                    ' below succeeds. They feed both the SMBIOS processor branch and the WMI-only
                    ' branch.
                    Dim cpuArch = StringTable.Lookup(2560)
                    Dim cpuSpeed = StringTable.Lookup(251410)
                    Dim cpuProdID = StringTable.Lookup(34978)

                    Try
                        ' The 251415 class is also queried by the WMI-only branch, GetAddressWidth
                        ' and CountProcessors. Each call opens its own instance collection.
                        Using cpu As New ManagementClass(StringTable.Lookup(251415))
                            Using allCPUs As ManagementObjectCollection = cpu.GetInstances
                                ' Only the first processor instance is read (Exit For). A failing
                                ' property keeps the starting values for itself and for any
                                ' property not yet read.
                                For Each CurrentCPU As ManagementObject In allCPUs
                                    Try
                                        cpuArch = CurrentCPU(StringTable.Lookup(54907)).ToString
                                        cpuSpeed = CurrentCPU(StringTable.Lookup(251399)).ToString
                                        cpuProdID = CurrentCPU(StringTable.Lookup(251441)).ToString
                                    Catch ex As Exception
                                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(251427), ex.Message))
                                    End Try
                                    Exit For
                                Next
                            End Using
                        End Using
                    Catch ex As Exception
                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(251588) & ex.Message)
                    End Try

                    ' Processor detail comes from SMBIOS type 4 only when no virtual-machine
                    ' marker was found. Otherwise the Else branch writes one fixed-value entry per
                    ' WMI processor instance.
                    If Not genSN AndAlso inven.HasType(4) Then
                        Dim cpuList = inven.FindByType(4)
                        ' cpuCount counts only the records that pass the filter, so indices stay
                        ' consecutive (1, 2, 3) even when sockets are skipped.
                        Dim cpuCount = 1
                        For Each singleCPUPkg As SmbiosRecords.IndexedItem In cpuList
                            Dim cpuInfo As SmbiosRecords.ProcessorInfo = CType(singleCPUPkg.FirmwareInfo, SmbiosRecords.ProcessorInfo)
                            ' A record is kept when its Upgrade code is neither 6 nor 2, or when
                            ' its socket is populated. A record with Upgrade 6 or 2 and an empty
                            ' socket is skipped.
                            If (cpuInfo.Upgrade <> 6 AndAlso cpuInfo.Upgrade <> 2) OrElse cpuInfo.SocketPopulated Then
                                ' The name is refined only while cpuArch still equals the 251645
                                ' string, using the socket-type enum name and, for some sockets,
                                ' the core count. The new value stays in cpuArch, so later records
                                ' reuse it unless it still equals that string.
                                If cpuArch = StringTable.Lookup(251645) Then
                                    Select Case [Enum].GetName(GetType(FlagDescriptions.SMBSocketType), cpuInfo.Upgrade)
                                        Case StringTable.Lookup(251538)
                                            cpuArch = StringTable.Lookup(251564)
                                        Case StringTable.Lookup(251528)
                                            If cpuInfo.CoreCount = 2 Then
                                                cpuArch = StringTable.Lookup(251723)
                                            ElseIf cpuInfo.CoreCount = 4 Then
                                                cpuArch = StringTable.Lookup(251768)
                                            Else
                                                cpuArch = StringTable.Lookup(251758)
                                            End If
                                        Case StringTable.Lookup(251525)
                                            If cpuInfo.CoreCount = 4 Then
                                                cpuArch = StringTable.Lookup(251672)
                                            ElseIf cpuInfo.CoreCount = 2 Then
                                                cpuArch = StringTable.Lookup(251661)
                                            Else
                                                cpuArch = StringTable.Lookup(251702)
                                            End If
                                        Case StringTable.Lookup(251574)
                                            If cpuInfo.CoreCount = 2 Then
                                                cpuArch = StringTable.Lookup(251693)
                                            Else
                                                cpuArch = StringTable.Lookup(251564)
                                            End If
                                        Case StringTable.Lookup(2574)
                                            If cpuInfo.CoreCount = 2 Then
                                                cpuArch = StringTable.Lookup(251693)
                                            Else
                                                cpuArch = StringTable.Lookup(251564)
                                            End If
                                    End Select
                                End If

                                ' Every key is the 62798 prefix, the 1-based index and a field
                                ' suffix. The second kept socket, for example, uses prefix & 2 &
                                ' suffix.
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(31693), CStr(Convert.ToInt32(singleCPUPkg.InstanceId)))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(139635), CommandBuilder.EncodeValue(cpuArch))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(51349), [Enum].GetName(GetType(FlagDescriptions.SMBSocketType), cpuInfo.Upgrade))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(69785), CStr(Math.Abs(Convert.ToInt32(cpuInfo.SocketPopulated))))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251869), CStr(cpuInfo.ExternalClock))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251856), CommandBuilder.EncodeValue(singleCPUPkg.GetString(cpuInfo.SocketDesignation)))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(177327), CStr(cpuInfo.CurrentSpeed))

                                ' All three cache levels follow the same rule. A handle above zero
                                ' that exists in the index gives the installed size. A zero
                                ' handle, a missing handle or an exception gives 0. A found record
                                ' whose FirmwareInfo is Nothing adds no key for that level.
                                Try
                                    If cpuInfo.L1CacheHandle > 0 Then
                                        If inven.HasKey(cpuInfo.L1CacheHandle) Then
                                            Dim cacheInfo As SmbiosRecords.CacheStructure = CType(inven.FindByKey(cpuInfo.L1CacheHandle).FirmwareInfo, SmbiosRecords.CacheStructure)
                                            If cacheInfo IsNot Nothing Then
                                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251863), CStr(cacheInfo.InstalledSize))
                                            End If
                                        Else
                                            tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251863), CStr(0))
                                        End If
                                    Else
                                        tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251863), CStr(0))
                                    End If
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251863), CStr(0))
                                End Try
                                Try
                                    If cpuInfo.L2CacheHandle > 0 Then
                                        If inven.HasKey(cpuInfo.L2CacheHandle) Then
                                            Dim cacheInfo As SmbiosRecords.CacheStructure = CType(inven.FindByKey(cpuInfo.L2CacheHandle).FirmwareInfo, SmbiosRecords.CacheStructure)
                                            If cacheInfo IsNot Nothing Then
                                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251850), CStr(cacheInfo.InstalledSize))
                                            End If
                                        Else
                                            tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251850), CStr(0))
                                        End If
                                    Else
                                        tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251850), CStr(0))
                                    End If
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251850), CStr(0))
                                End Try
                                Try
                                    If cpuInfo.L3CacheHandle > 0 Then
                                        If inven.HasKey(cpuInfo.L3CacheHandle) Then
                                            Dim cacheInfo As SmbiosRecords.CacheStructure = CType(inven.FindByKey(cpuInfo.L3CacheHandle).FirmwareInfo, SmbiosRecords.CacheStructure)
                                            If cacheInfo IsNot Nothing Then
                                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251849), CStr(cacheInfo.InstalledSize))
                                            End If
                                        Else
                                            tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251849), CStr(0))
                                        End If
                                    Else
                                        tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251849), CStr(0))
                                    End If
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251849), CStr(0))
                                End Try

                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251852), CommandBuilder.EncodeValue(singleCPUPkg.GetString(cpuInfo.SerialNumber)))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251843), CommandBuilder.EncodeValue(singleCPUPkg.GetString(cpuInfo.PartNumber)))
                                ' If the SMBIOS ProcessorId prints as the 37704 string, the WMI
                                ' product id read earlier is sent instead, encoded. Otherwise the
                                ' SMBIOS value is sent as raw text.
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(22772), If(cpuInfo.ProcessorId.ToString = StringTable.Lookup(37704), CommandBuilder.EncodeValue(cpuProdID), CStr(cpuInfo.ProcessorId)))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(71563), CStr(cpuInfo.ThreadCount))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251846), CStr(Math.Abs(Convert.ToInt32(cpuInfo.Capable64Bit))))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(80409), CStr(Math.Abs(Convert.ToInt32(cpuInfo.HardwareThread))))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251845), CStr(Math.Abs(Convert.ToInt32(cpuInfo.ExecuteProtection))))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(105746), CStr(Math.Abs(Convert.ToInt32(cpuInfo.Virtualization))))
                                tmpResults.Add(StringTable.Lookup(62798) & cpuCount & StringTable.Lookup(251896), CStr(Math.Abs(Convert.ToInt32(cpuInfo.MultiCore))))
                                cpuCount += 1
                            End If
                        Next
                    Else
                        ' WMI-only branch: one entry per processor instance, with 251903 plus the
                        ' index as its ID and fixed strings for the fields SMBIOS would supply. No
                        ' local Try surrounds it, so a WMI failure here reaches the outer handler,
                        ' nothing is sent and the method returns False.
                        Using cpuClass As New ManagementClass(StringTable.Lookup(251415)), allCPUs As ManagementObjectCollection = cpuClass.GetInstances
                            Dim cCount = 1
                            For Each CurrentCPU As ManagementObject In allCPUs
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(31693), StringTable.Lookup(251903) & cCount)
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(139635), CommandBuilder.EncodeValue(cpuArch))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(51349), StringTable.Lookup(70409))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(69785), StringTable.Lookup(34978))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251869), StringTable.Lookup(34978))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251856), StringTable.Lookup(251891))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(177327), CommandBuilder.EncodeValue(cpuSpeed))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251863), CStr(0))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251850), CStr(0))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251849), CStr(0))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251852), StringTable.Lookup(40955))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251843), StringTable.Lookup(40955))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(22772), CurrentCPU(StringTable.Lookup(251441)).ToString)
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(71563), StringTable.Lookup(34978))
                                ' IsEnabled chooses between the 34978 and 37704 strings for this
                                ' field.
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251846), If(IsEnabled(CurrentCPU), StringTable.Lookup(34978), StringTable.Lookup(37704)))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(80409), StringTable.Lookup(37704))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251845), StringTable.Lookup(37704))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(105746), StringTable.Lookup(37704))
                                tmpResults.Add(StringTable.Lookup(62798) & cCount & StringTable.Lookup(251896), StringTable.Lookup(37704))
                                ' Each instance is disposed as soon as its fields have been
                                ' copied.
                                CurrentCPU.Dispose()
                                cCount += 1
                            Next
                        End Using
                    End If

                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.Lookup(251894))
                    ' Memory sources are tried in order: SMBIOS type 17 devices, then type 6
                    ' modules. Only when neither applies, or genSN is set, is a single summary
                    ' entry built from WMI.
                    If Not genSN AndAlso inven.HasType(17) Then
                        Dim memoryList = inven.FindByType(17)
                        ' pCount numbers every type 17 record, because this loop has no filter
                        ' like the processor loop.
                        Dim pCount = 1
                        For Each singlePhysicalRAMPkg As SmbiosRecords.IndexedItem In memoryList
                            Dim memoryInfo As SmbiosRecords.MemoryDeviceInfo = CType(singlePhysicalRAMPkg.FirmwareInfo, SmbiosRecords.MemoryDeviceInfo)
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(31693), CStr(Convert.ToInt32(singlePhysicalRAMPkg.InstanceId)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(51349), CommandBuilder.EncodeValue(singlePhysicalRAMPkg.GetString(memoryInfo.DeviceLocator)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251803), CommandBuilder.EncodeValue(singlePhysicalRAMPkg.GetString(memoryInfo.BankLocator)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251806), CStr(Convert.ToInt32(memoryInfo.FormFactor)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251805), CStr(Convert.ToInt32(memoryInfo.TotalWidth)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251792), CStr(Convert.ToInt32(memoryInfo.DataWidth)))
                            ' Size is widened to Int64 before conversion to text.
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251799), CStr(Convert.ToInt64(memoryInfo.Size)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251786), CStr(Convert.ToInt32(memoryInfo.Type)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(177327), CStr(Convert.ToInt32(memoryInfo.Speed)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251856), CommandBuilder.EncodeValue(singlePhysicalRAMPkg.GetString(memoryInfo.Manufacturer)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251852), CommandBuilder.EncodeValue(singlePhysicalRAMPkg.GetString(memoryInfo.SerialNumber)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251843), CommandBuilder.EncodeValue(singlePhysicalRAMPkg.GetString(memoryInfo.PartNumber)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(117097), CommandBuilder.EncodeValue(singlePhysicalRAMPkg.GetString(memoryInfo.AssetTag)))
                            pCount += 1
                        Next
                    ElseIf Not genSN AndAlso inven.HasType(6) Then
                        Dim moduleList = inven.FindByType(6)
                        Dim pCount = 1
                        For Each singleCacheMemoryPkg As SmbiosRecords.IndexedItem In moduleList
                            Dim moduleInfo As SmbiosRecords.MemoryModuleInfo = CType(singleCacheMemoryPkg.FirmwareInfo, SmbiosRecords.MemoryModuleInfo)
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(31693), CStr(Convert.ToInt32(singleCacheMemoryPkg.InstanceId)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(51349), CommandBuilder.EncodeValue(singleCacheMemoryPkg.GetString(moduleInfo.SocketDesignation)))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251803), moduleInfo.BankConnections.ToString)
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251806), CStr(0))
                            ' Module size is 2 raised to the low seven bits of InstalledSize. For
                            ' example, &H8A masks to 10, giving 2 ^ 10 = 1024. The ^ operator
                            ' yields a Double, which is why Convert.ToInt64 is applied.
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251799), CStr(Convert.ToInt64(2 ^ (moduleInfo.InstalledSize And &H7F))))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251805), CStr(8))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251792), CStr(8))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251786), CStr(Convert.ToInt32(moduleInfo.Type)))
                            Try
                                ' Speed is 1000 integer-divided by CurrentSpeed, so 60 gives 16. A
                                ' zero speed gives 1000 and any exception gives 1.
                                If moduleInfo.CurrentSpeed > 0 Then
                                    tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(177327), CStr(Convert.ToInt32(1000 \ moduleInfo.CurrentSpeed)))
                                Else
                                    tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(177327), CStr(Convert.ToInt32(1000)))
                                End If
                            Catch ex As Exception
                                tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(177327), CStr(Convert.ToInt32(1)))
                            End Try
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251856), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251852), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(251843), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(250525) & pCount & StringTable.Lookup(117097), StringTable.Lookup(40955))
                            pCount += 1
                        Next
                    Else
                        Dim totalMemory = StringTable.Lookup(37704)
                        Dim memorySpeed = StringTable.Lookup(37704)
                        Try
                            ' memorySum adds each instance's capacity in MB, so 8589934592 bytes
                            ' adds 8192, and CLng rounds after each addition. memorySpeed keeps
                            ' the value of the last instance that read without error. A failing
                            ' instance is logged and skipped while the sum continues.
                            Dim memorySum As Long = 0
                            Using memoryClass As New ManagementClass(StringTable.Lookup(251785))
                                Using allMemory As ManagementObjectCollection = memoryClass.GetInstances
                                    For Each memoryObject As ManagementObject In allMemory
                                        Try
                                            memorySum = CLng(memorySum + Convert.ToInt64(memoryObject(StringTable.Lookup(251826))) / 1048576)
                                            memorySpeed = Convert.ToInt64(memoryObject(StringTable.Lookup(251819))).ToString(CultureInfo.InvariantCulture)
                                        Catch ex As Exception
                                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(251821), ex.Message))
                                        End Try
                                    Next
                                End Using
                            End Using
                            totalMemory = memorySum.ToString(CultureInfo.InvariantCulture)
                        Catch ex As Exception
                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(247884) & ex.Message)
                            ' If the query itself fails, total memory falls back to
                            ' ComputerInfo.TotalPhysicalMemory in MB, and the speed resets to the
                            ' 37704 string. That total is a Double, so it can carry a fraction.
                            totalMemory = ((New Microsoft.VisualBasic.Devices.ComputerInfo).TotalPhysicalMemory / 1048576).ToString(CultureInfo.InvariantCulture)
                            memorySpeed = StringTable.Lookup(37704)
                        End Try
                        ' The summary entry always uses index 1, with fixed values 9 for form
                        ' factor and 64 for both widths.
                        Dim memoryIndex = 1
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(31693), StringTable.Lookup(247825))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(51349), StringTable.Lookup(251891))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251803), StringTable.Lookup(251891))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251806), CStr(9))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251799), CommandBuilder.EncodeValue(totalMemory))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251805), CStr(64))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251792), CStr(64))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251786), StringTable.Lookup(34978))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(177327), CommandBuilder.EncodeValue(memorySpeed))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251856), StringTable.Lookup(247818))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251852), StringTable.Lookup(40955))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(251843), StringTable.Lookup(40955))
                        tmpResults.Add(StringTable.Lookup(250525) & memoryIndex & StringTable.Lookup(117097), StringTable.Lookup(40955))
                    End If

                    ' Slots are read whether or not genSN is set.
                    If inven.HasType(9) Then
                        Dim slotList = inven.FindByType(9)
                        Dim slotCount = 1
                        ' Slot keys use the 235978 prefix and their own counter. Enum fields are
                        ' sent as member names, and the remaining fields go through
                        ' CStr(CInt(...)).
                        For Each slotItem As SmbiosRecords.IndexedItem In slotList
                            Dim slotInfo As SmbiosRecords.SlotStructure = CType(slotItem.FirmwareInfo, SmbiosRecords.SlotStructure)
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(31693), CStr(slotItem.InstanceId))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(139997), CommandBuilder.EncodeValue(slotItem.GetString(slotInfo.SlotDesignation)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(247812), CommandBuilder.EncodeValue([Enum].GetName(GetType(FlagDescriptions.SMBSlotType), slotInfo.SlotType)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(247867), CommandBuilder.EncodeValue([Enum].GetName(GetType(FlagDescriptions.SMBSlotBusWidth), slotInfo.BusWidth)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(247870), CommandBuilder.EncodeValue([Enum].GetName(GetType(FlagDescriptions.SMBSlotUsage), slotInfo.Usage)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(247869), CommandBuilder.EncodeValue([Enum].GetName(GetType(FlagDescriptions.SMBSlotLength), slotInfo.Length)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(247856), CStr(CInt(slotInfo.SlotId)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(247863), CStr(CInt(slotInfo.Provides5Volts)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(247850), CStr(CInt(slotInfo.Provides33Volts)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(146176), CStr(CInt(slotInfo.IsShared)))
                            tmpResults.Add(StringTable.Lookup(235978) & slotCount & StringTable.Lookup(105746), CStr(CInt(slotInfo.SupportsPmeSignal)))
                            slotCount += 1
                        Next
                    End If

                    ' With genSN set, 247849 gets the 34978 string, and the marker found in
                    ' strSysSKU decides the values for 247941, 248181 and 248088. When no marker
                    ' matches, only 247849 is added. Without genSN, 247849 gets 37704 and the
                    ' other three keys get 40955.
                    If genSN Then
                        tmpResults.Add(StringTable.Lookup(247849), StringTable.Lookup(34978))
                        ' The branches are tested in order, so a name that holds several markers
                        ' takes the first branch that matches, starting with 247853.
                        If strSysSKU.ToLower.Contains(StringTable.Lookup(247853)) Then
                            Dim posStart = 0
                            Dim runFailed As Boolean = False
                            ' Each serial is read through RegRead with posStart reset to 0. A
                            ' result containing 32820 counts as unusable, which gives 40955 for
                            ' the chassis serial and an empty string for the board serial.
                            Dim chassisSerial = RegRead(StringTable.Lookup(248029), posStart)
                            If Not chassisSerial.Contains(StringTable.Lookup(32820)) Then
                                tmpResults.Add(StringTable.Lookup(247941), CommandBuilder.EncodeValue(chassisSerial))
                            Else
                                tmpResults.Add(StringTable.Lookup(247941), StringTable.Lookup(40955))
                            End If

                            posStart = 0
                            runFailed = False
                            Dim baseBSerial = RegRead(StringTable.Lookup(247993), posStart)
                            If Not baseBSerial.Contains(StringTable.Lookup(32820)) Then
                                tmpResults.Add(StringTable.Lookup(248181), CommandBuilder.EncodeValue(baseBSerial))
                            Else
                                tmpResults.Add(StringTable.Lookup(248181), "")
                            End If

                            ' This reads back the encoded 251168 value written by the type 1
                            ' block, so it depends on that key existing. For a missing key, Item
                            ' returns Nothing and the Contains call throws to the outer handler.
                            If tmpResults.Item(StringTable.Lookup(251168)).Contains(StringTable.Lookup(248169)) Then
                                If tmpResults.Item(StringTable.Lookup(251168)).Contains(StringTable.Lookup(248163)) Then
                                    tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248092))
                                ElseIf tmpResults.Item(StringTable.Lookup(251168)).Contains(StringTable.Lookup(248125)) Then
                                    tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248116))
                                ElseIf tmpResults.Item(StringTable.Lookup(251168)).Contains(StringTable.Lookup(248278)) Then
                                    tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248265))
                                Else
                                    tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248299))
                                End If
                            Else
                                If tmpResults.Item(StringTable.Lookup(251168)).Contains(StringTable.Lookup(248208)) Then
                                    tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248212))
                                Else
                                    tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248251))
                                End If
                            End If
                        ElseIf strSysSKU.ToLower.Contains(StringTable.Lookup(251376)) OrElse strSysSKU.ToLower.Contains(StringTable.Lookup(251373)) Then
                            tmpResults.Add(StringTable.Lookup(247941), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(248181), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248237))
                        ElseIf strSysSKU.ToLower.Contains(StringTable.Lookup(248408)) Then
                            tmpResults.Add(StringTable.Lookup(247941), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(248181), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248403))
                        ElseIf strSysSKU.ToLower.Contains(StringTable.Lookup(251369)) Then
                            tmpResults.Add(StringTable.Lookup(247941), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(248181), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248394))
                        ElseIf strSysSKU.ToLower.Contains(StringTable.Lookup(248384)) Then
                            tmpResults.Add(StringTable.Lookup(247941), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(248181), StringTable.Lookup(40955))
                            tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(248447))
                        End If
                    Else
                        tmpResults.Add(StringTable.Lookup(247849), StringTable.Lookup(37704))
                        tmpResults.Add(StringTable.Lookup(247941), StringTable.Lookup(40955))
                        tmpResults.Add(StringTable.Lookup(248088), StringTable.Lookup(40955))
                        tmpResults.Add(StringTable.Lookup(248181), StringTable.Lookup(40955))
                    End If
                End If

                ' The index is released before the slower WMI adapter queries. Everything from
                ' here on runs even when ReadSmbiosTables returned Nothing.
                inven = Nothing
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.Lookup(248429))

                Try
                    ' This adapter section is skipped when the 248342 file exists under the base
                    ' path or the 248333 template property is set. AddNetworkAdapters below runs
                    ' in either case.
                    If Not System.IO.File.Exists(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath & StringTable.Lookup(248342))) AndAlso Not Main.ManagedDictionaryTemplateProperties.SafeCheckKey(StringTable.Lookup(248333)) Then
                        Dim NICCount = 1
                        Dim strPhysicalNICQuery = StringTable.Lookup(248382)
                        ' Where the WinXP check passes, the 248536 query replaces the default
                        ' adapter query.
                        If CompatibilityChecker.IsCompat(Compatiblity.WinXP) Then strPhysicalNICQuery = StringTable.Lookup(248536)
                        Using NICINFO As New ManagementObjectSearcher(strPhysicalNICQuery)
                            ' Results are enumerated shallowly and forward only, which allows a
                            ' single pass over them.
                            NICINFO.Options.EnumerateDeep = False
                            NICINFO.Options.Rewindable = False
                            Try
                                For Each objAdapter As ManagementObject In NICINFO.Get
                                    ' addedNIC tells the fallback after this Try whether the main
                                    ' path produced an entry for this adapter.
                                    Dim addedNIC As Boolean = False
                                    Try
                                        ' Adapters whose 248728 property starts with any of the
                                        ' eight excluded prefixes are skipped here. The fallback
                                        ' below can still add them.
                                        If Not objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(248724)) AndAlso Not objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(248713)) AndAlso Not objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(139948)) AndAlso
                                               Not objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(248705)) AndAlso Not objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(248762)) AndAlso Not objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(139944)) AndAlso
                                                Not objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(248766)) AndAlso Not objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(248753)) Then
                                            ' A 200 ms pause comes before each adapter's
                                            ' association query.
                                            Threading.Thread.Sleep(200)
                                            ' Every 37746 string in the adapter's 12482 value is
                                            ' replaced with 34777 before the value is spliced into
                                            ' the query text. The two later per-adapter queries
                                            ' reuse the same step.
                                            Dim ethQuery = StringTable.Lookup(248757) & objAdapter(StringTable.Lookup(12482)).ToString.Replace(StringTable.Lookup(37746), StringTable.Lookup(34777)) & StringTable.Lookup(248896)
                                            Using MacAddress As New ManagementObjectSearcher(ethQuery)
                                                MacAddress.Options.EnumerateDeep = False
                                                MacAddress.Options.Rewindable = False
                                                For Each objMac As ManagementObject In MacAddress.Get
                                                    ' Each returned object with more than two system
                                                    ' properties and a 248933 value outside the five
                                                    ' listed strings yields one adapter entry and
                                                    ' advances NICCount. An adapter with several such
                                                    ' objects therefore yields several entries.
                                                    If objMac.SystemProperties.Count > 2 AndAlso
                                                               Not (objMac.SystemProperties.Item(StringTable.Lookup(248933)).Value.ToString = StringTable.Lookup(248861) OrElse objMac.SystemProperties.Item(StringTable.Lookup(248933)).Value.ToString = StringTable.Lookup(248837) OrElse objMac.SystemProperties.Item(StringTable.Lookup(248933)).Value.ToString = StringTable.Lookup(248883) OrElse
                                                                    objMac.SystemProperties.Item(StringTable.Lookup(248933)).Value.ToString = StringTable.Lookup(248866) OrElse objMac.SystemProperties.Item(StringTable.Lookup(248933)).Value.ToString = StringTable.Lookup(249055)) Then
                                                        addedNIC = True
                                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(31693), CommandBuilder.EncodeValue(objAdapter(StringTable.Lookup(248728)).ToString))
                                                        If objAdapter(StringTable.Lookup(52692)).ToString = "" Then
                                                            ' When the 52692 property is empty, the 54907
                                                            ' property supplies this field.
                                                            tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(139635), CommandBuilder.EncodeValue(objAdapter(StringTable.Lookup(54907)).ToString))
                                                        Else
                                                            tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(139635), CommandBuilder.EncodeValue(objAdapter(StringTable.Lookup(52692)).ToString))
                                                        End If
                                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(251856), CommandBuilder.EncodeValue(objAdapter(StringTable.Lookup(140773)).ToString))
                                                        ' The first six characters of the 248933 value are
                                                        ' dropped before it is stored.
                                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249024), CommandBuilder.EncodeValue(objMac.SystemProperties.Item(StringTable.Lookup(248933)).Value.ToString.Substring(6)))
                                                        Try
                                                            Dim InstancedPName = StringTable.Lookup(248757) & objAdapter(StringTable.Lookup(12482)).ToString.Replace(StringTable.Lookup(37746), StringTable.Lookup(34777)) & StringTable.Lookup(249031)
                                                            Using MacNumber As New ManagementObjectSearcher(InstancedPName)
                                                                MacNumber.Options.EnumerateDeep = False
                                                                MacNumber.Options.Rewindable = False
                                                                Threading.Thread.Sleep(10)
                                                                For Each objMacNumber As ManagementObject In MacNumber.Get
                                                                    ' Only the first row is used (Exit For). If the
                                                                    ' query returns no rows, these two keys are left out
                                                                    ' for this adapter, and only an exception fills them
                                                                    ' with 40955.
                                                                    tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(248964), CommandBuilder.EncodeValue(objMacNumber(StringTable.Lookup(53369)).ToString))
                                                                    tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249019), CommandBuilder.EncodeValue(objMacNumber(StringTable.Lookup(52582)).ToString))
                                                                    Exit For
                                                                Next
                                                            End Using
                                                        Catch ex As Exception
                                                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(249022) & ex.Message)
                                                            tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(248964), StringTable.Lookup(40955))
                                                            tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249019), StringTable.Lookup(40955))
                                                        End Try
                                                        Try
                                                            ' Without compatibility VISTA, the two counter keys get
                                                            ' the 40955 placeholder instead of a queried value.
                                                            If CompatibilityChecker.IsCompat(Compatiblity.VISTA) Then
                                                                ' The counter query uses the 248994 prefix, the same
                                                                ' adapter key and the 38169 suffix, and only its
                                                                ' first row is read. As above, an empty result
                                                                ' leaves both keys out.
                                                                Dim MIBCntrQuery = StringTable.Lookup(248994) & objAdapter(StringTable.Lookup(12482)).ToString.Replace(StringTable.Lookup(37746), StringTable.Lookup(34777)) & StringTable.Lookup(38169)
                                                                Using SpeedNumber As New ManagementObjectSearcher(MIBCntrQuery)
                                                                    SpeedNumber.Options.EnumerateDeep = False
                                                                    SpeedNumber.Options.Rewindable = False
                                                                    Threading.Thread.Sleep(10)
                                                                    For Each objSpeedNumber As ManagementObject In SpeedNumber.Get
                                                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249118), CommandBuilder.EncodeValue(objSpeedNumber(StringTable.Lookup(140786)).ToString))
                                                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249117), CommandBuilder.EncodeValue(objSpeedNumber(StringTable.Lookup(140743)).ToString))
                                                                        Exit For
                                                                    Next
                                                                End Using
                                                            Else
                                                                tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249118), StringTable.Lookup(40955))
                                                                tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249117), StringTable.Lookup(40955))
                                                            End If
                                                        Catch ex As Exception
                                                            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(249104) & ex.Message)
                                                            tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249118), StringTable.Lookup(40955))
                                                            tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249117), StringTable.Lookup(40955))
                                                        End Try

                                                        NICCount += 1
                                                    End If
                                                Next
                                            End Using
                                        End If
                                    Catch ex As Exception
                                        AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(249146) & ex.Message)
                                    End Try
                                    ' An adapter not added above whose name starts with 249141
                                    ' still gets a full set of keys, with 249133 as its address
                                    ' field and fixed strings elsewhere. It shares NICCount with
                                    ' the main path, so indices stay consecutive. An exception on
                                    ' this line ends the adapter loop through the handler below.
                                    If Not addedNIC AndAlso objAdapter(StringTable.Lookup(248728)).ToString.StartsWith(StringTable.Lookup(249141)) Then
                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(31693), CommandBuilder.EncodeValue(objAdapter(StringTable.Lookup(248728)).ToString))
                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(139635), CommandBuilder.EncodeValue(objAdapter(StringTable.Lookup(52692)).ToString))
                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(251856), CommandBuilder.EncodeValue(objAdapter(StringTable.Lookup(140773)).ToString))
                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249024), CommandBuilder.EncodeValue(StringTable.Lookup(249133)))
                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(248964), StringTable.Lookup(40955))
                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249019), StringTable.Lookup(40955))
                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249118), StringTable.Lookup(40955))
                                        tmpResults.Add(StringTable.Lookup(35401) & NICCount & StringTable.Lookup(249117), StringTable.Lookup(40955))
                                        NICCount += 1
                                    End If
                                Next
                            Catch ex As Exception
                                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(249308) & ex.Message)
                            End Try

                        End Using
                    End If
                Catch ex As Exception
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(249295) & ex.Message)
                End Try

                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.Lookup(249323))
                Try
                    Dim nCount = 1
                    ' One entry per video controller instance, under the 60783 prefix.
                    Using GPUP As New ManagementClass(StringTable.Lookup(249247))
                        Using allGPU As ManagementObjectCollection = GPUP.GetInstances
                            For Each CurrentGPU As ManagementObject In allGPU
                                ' Each field has its own Try, so a missing property writes 40955
                                ' or 0 for that field only.
                                Try
                                    ' The ID falls back to the 12482 property if reading 248728
                                    ' throws.
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(31693), CommandBuilder.EncodeValue(CurrentGPU(StringTable.Lookup(248728)).ToString))
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(31693), CommandBuilder.EncodeValue(CurrentGPU(StringTable.Lookup(12482)).ToString))
                                End Try
                                Try
                                    ' The two text fields are lower-cased, and 33910 is replaced
                                    ' with 40955 before encoding.
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249217), CommandBuilder.EncodeValue(CurrentGPU(StringTable.Lookup(249220)).ToString.ToLower.Replace(StringTable.Lookup(33910), StringTable.Lookup(40955))))
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249217), StringTable.Lookup(40955))
                                End Try
                                Try
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(251845), CommandBuilder.EncodeValue(CurrentGPU(StringTable.Lookup(249271)).ToString.ToLower.Replace(StringTable.Lookup(33910), StringTable.Lookup(40955))))
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(251845), StringTable.Lookup(40955))
                                End Try
                                Try
                                    ' The memory value is parsed as a 32-bit Integer and divided
                                    ' by 1024 twice, so 1073741824 gives 1024. A value that does
                                    ' not parse as Integer lands in the handler and is sent as 0.
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249432), CommandBuilder.EncodeValue(CStr(Integer.Parse(CurrentGPU(StringTable.Lookup(249439)).ToString, NumberStyles.Integer) \ 1024 \ 1024)))
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249432), CStr(0))
                                End Try
                                Try
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249024), CommandBuilder.EncodeValue(CurrentGPU(StringTable.Lookup(249418)).ToString))
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249024), StringTable.Lookup(40955))
                                End Try
                                Try
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249413), CommandBuilder.EncodeValue(CurrentGPU(StringTable.Lookup(249464)).ToString))
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249413), StringTable.Lookup(40955))
                                End Try
                                Try
                                    ' Numeric codes become enum member names. A failing CInt or a
                                    ' missing property gives 40955.
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249452), CommandBuilder.EncodeValue([Enum].GetName(GetType(FlagDescriptions.SMBVideoArchitecture), CInt(CurrentGPU(StringTable.Lookup(249443))))))
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(249452), StringTable.Lookup(40955))
                                End Try
                                Try
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(20874), CommandBuilder.EncodeValue([Enum].GetName(GetType(FlagDescriptions.SMBVideoMemoryType), CInt(CurrentGPU(StringTable.Lookup(249361))))))
                                Catch ex As Exception
                                    tmpResults.Add(StringTable.Lookup(60783) & nCount & StringTable.Lookup(20874), StringTable.Lookup(40955))
                                End Try
                                nCount += 1
                            Next
                        End Using
                    End Using
                Catch ex As Exception
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(249345) & ex.Message)
                End Try

                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.NormalActivity, StringTable.Lookup(249396))
                ' Network adapters from NetworkInformation and the OS fields are appended to the
                ' same collection under their own key prefixes.
                AddNetworkAdapters(tmpResults)
                AddOperatingSystemInfo(tmpResults)
                ' A server-formatted timestamp and the 39642 key are added last, before the
                ' overrides. 39642 is the same key that the plugin collections set at the start.
                tmpResults.Add(StringTable.Lookup(141689), CommandBuilder.EncodeValue(QUALAVEX.Settings.FormatTimeForEvvaLinServer(Now)))
                tmpResults.Add(StringTable.Lookup(39642), StringTable.Lookup(185630))

                ' Override plugins receive the collection in turn, and each result replaces
                ' tmpResults. Any exception is swallowed, keeping what the last successful
                ' override returned.
                Try
                    If Main.ObjPlugin IsNot Nothing Then
                        For Each item As EvvaLin.Interfaces.IInvOverride In Main.ObjPlugin.InvOveridePlugin
                            tmpResults = item.HardwareOverRide(tmpResults)
                        Next
                    End If
                Catch

                End Try
                ' With sendResults False nothing is sent and success becomes True, so callers can
                ' inspect the collection through hResults.
                If sendResults Then
                    Diagnostics2.Tracer.WriteTrace(StringTable.Lookup(249566))
                    'Process Return, return value indicates success or failure of local command processing.
                    success = QUALAVEX.AgentCommands.ProcessIncomingCommands(CommandBuilder.SendInfo(modEnums.AgentCommandIDs.cmdInventory, tmpResults, ""), Nothing)
                Else
                    success = True
                End If

                ' VirtualMachine is updated and settings are saved only when genSN differs from
                ' the stored value, so an unchanged run does not rewrite settings.
                If VirtualMachine <> genSN Then
                    VirtualMachine = genSN
                    QUALAVEX.Settings.SaveSettings()
                    Diagnostics2.Tracer.WriteTrace(String.Format(StringTable.Lookup(249597), VirtualMachine.ToString))
                End If

                ' hResults is assigned only when the run gets this far. An earlier exception
                ' leaves the caller's collection as it was.
                hResults = tmpResults
                Diagnostics2.Tracer.WriteTrace(StringTable.Lookup(249677) & success)
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(249623) & ex.Message)
                Diagnostics2.Tracer.WriteTrace(StringTable.Lookup(249657))
            End Try
        Else
            success = False
        End If
        Return success
    End Function

    ''' <summary>
    ''' Returns an ItemIndex built from a raw SMBIOS table, or Nothing when no source yields one.
    ''' The firmware-table API is used where the Win2003 check passes, and WMI otherwise on WinNT.
    ''' The MAC and LINUX branches are empty, so they yield Nothing.
    ''' </summary>
    Public Function ReadSmbiosTables() As ItemIndex
        Dim result As ItemIndex = Nothing
        If CompatibilityChecker.IsCompat(Compatiblity.Win2003) Then
            ' The first call passes a Nothing buffer and size 0 to get the byte count needed for
            ' the table ID list. The second call fills that list.
            Dim tableSize As Integer = LibWrap.EnumSystemFirmwareTables(ModFirmware.GetFirmProvider(StringTable.Lookup(249797)), Nothing, 0)
            ' The array holds exactly tableSize bytes. With a size of 0 it is empty and the loop
            ' never runs.
            Dim tableIds(tableSize - 1) As Byte
            LibWrap.EnumSystemFirmwareTables(ModFirmware.GetFirmProvider(StringTable.Lookup(249797)), tableIds, tableSize)
            ' Table IDs are 4-byte integers, so the loop steps by 4: eight bytes hold two IDs, at
            ' offsets 0 and 4. Each table replaces result, so the last table read is the one
            ' returned.
            For i As Integer = 0 To tableSize - 1 Step 4
                Dim table As Byte() = ModFirmware.GetFirmware(ModFirmware.GetFirmProvider(StringTable.Lookup(249797)), BitConverter.ToInt32(tableIds, i))
                Dim items As SmbiosRecords.IndexedItem() = SmbiosParser.ParseStrings(table, 8, 0)
                result = New ItemIndex(items)
                ' Labels come from bytes 1, 2 and 3 of the raw table, with bytes 1 and 2 joined by
                ' the 34036 string.
                result.PrimaryLabel = CStr(table(1)) & StringTable.Lookup(34036) & CStr(table(2))
                result.SecondaryLabel = table(3).ToString
            Next
        ElseIf CompatibilityChecker.IsCompat(Compatiblity.WinNT) Then
            Using smbiosClass As New ManagementClass(StringTable.Lookup(249854), StringTable.Lookup(249835), New ObjectGetOptions()), smbiosData As ManagementObjectCollection = smbiosClass.GetInstances
            For Each smbiosObject As ManagementObject In smbiosData
                ' The two version properties are concatenated as text and parsed as one integer
                ' for the parser, so 2 and 7 give 27. The same pair, joined with 34036, becomes
                ' PrimaryLabel.
                Dim items As SmbiosRecords.IndexedItem() = SmbiosParser.ParseStrings(CType(smbiosObject(StringTable.Lookup(249744)), Byte()), 0, CInt(smbiosObject(StringTable.Lookup(249743)).ToString & smbiosObject(StringTable.Lookup(249778)).ToString))
                result = New ItemIndex(items)
                result.PrimaryLabel = smbiosObject(StringTable.Lookup(249743)).ToString & StringTable.Lookup(34036) & smbiosObject(StringTable.Lookup(249778)).ToString
                result.SecondaryLabel = smbiosObject(StringTable.Lookup(249761)).ToString
            Next
            End Using
        ElseIf CompatibilityChecker.IsCompat(Compatiblity.MAC) Then
        ElseIf CompatibilityChecker.IsCompat(Compatiblity.LINUX) Then
        End If
        If result Is Nothing Then
            Return Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Appends one numbered group of keys per network interface under the 75669 prefix. Addresses,
    ''' status and counters come from NetworkInformation, and a WMI lookup supplies a friendlier
    ''' name. Per-field failures write fallback values. An exception outside those handlers ends the
    ''' loop and keeps the groups already written.
    ''' </summary>
    Public Sub AddNetworkAdapters(ByRef resHashtable As NameValueCollection)
        Try
            ' intAdapt counts every interface returned, including loopback and down ones, since
            ' nothing is filtered.
            Dim intAdapt = 1
            For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                Dim adaptType = ""
                'Get the adapter type
                Select Case adapter.NetworkInterfaceType
                    ' Known interface types get fixed labels, and any other type is sent as its
                    ' enum name text.
                    Case NetworkInterfaceType.Ethernet
                        adaptType = StringTable.Lookup(245853)
                    Case NetworkInterfaceType.TokenRing
                        adaptType = StringTable.Lookup(245826)
                    Case NetworkInterfaceType.Fddi
                        adaptType = StringTable.Lookup(245873)
                    Case NetworkInterfaceType.Ppp
                        adaptType = StringTable.Lookup(245858)
                    Case NetworkInterfaceType.Loopback
                        adaptType = StringTable.Lookup(245790)
                    Case NetworkInterfaceType.Slip
                        adaptType = StringTable.Lookup(245775)
                    Case NetworkInterfaceType.Wireless80211
                        adaptType = StringTable.Lookup(245819)
                    Case Else
                        adaptType = adapter.NetworkInterfaceType.ToString
                End Select
                resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(117097), CommandBuilder.EncodeValue(adaptType))

                'Get the MAC address
                Dim macAddr = adapter.GetPhysicalAddress().ToString
                ' A 12-digit physical address is split into six pairs joined by the 48089 string,
                ' so 001A2B3C4D5E becomes the pairs 00, 1A, 2B, 3C, 4D and 5E with that separator
                ' between them. Any other length, such as an interface without a hardware address,
                ' leaves the MAC field empty and skips the WMI lookup.
                If macAddr.Length = 12 Then
                    macAddr = macAddr.Substring(0, 2) & StringTable.Lookup(48089) &
                                macAddr.Substring(2, 2) & StringTable.Lookup(48089) &
                                macAddr.Substring(4, 2) & StringTable.Lookup(48089) &
                                macAddr.Substring(6, 2) & StringTable.Lookup(48089) &
                                macAddr.Substring(8, 2) & StringTable.Lookup(48089) &
                                macAddr.Substring(10, 2)
                Else
                    macAddr = ""
                End If

                'Get the description
                Dim descr As String = adapter.Id
                ' descr starts as the interface Id. It is replaced by the 246012 property of the
                ' first WMI match on the MAC, with each separator swapped for 35341. If there is
                ' no match or the query throws, the Id is kept.
                Try
                    'Use a MAC query to get the formatted name (and use this rather than the GUID)
                    If macAddr <> "" Then
                        Using NICS As New ManagementObjectSearcher(StringTable.Lookup(245812) & macAddr.Replace(StringTable.Lookup(48089), StringTable.Lookup(35341)) & StringTable.Lookup(34865))
                        For Each objNIC As ManagementObject In NICS.Get
                            descr = objNIC(StringTable.Lookup(246012)).ToString
                            Exit For
                        Next
                        End Using
                    End If
                Catch
                End Try

                resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(31693), CommandBuilder.EncodeValue(descr))
                resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(177113), CommandBuilder.EncodeValue(macAddr))

                ' Only the first IPv4 unicast address and its mask are written, and an adapter
                ' without IPv4 gets neither key. A missing mask writes 33846.
                For Each IP As UnicastIPAddressInformation In adapter.GetIPProperties.UnicastAddresses
                    If IP.Address.AddressFamily = AddressFamily.InterNetwork Then
                        resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245992), CommandBuilder.EncodeValue(IP.Address.ToString))
                        If IP.IPv4Mask IsNot Nothing Then
                            resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245999), CommandBuilder.EncodeValue(IP.IPv4Mask.ToString))
                        Else
                            resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245999), CommandBuilder.EncodeValue(StringTable.Lookup(33846)))
                        End If
                        Exit For
                    Else
                        Continue For
                    End If
                Next

                ' Likewise only the first IPv6 address is written, and none at all when the
                ' adapter has no IPv6 address.
                For Each IP As UnicastIPAddressInformation In adapter.GetIPProperties.UnicastAddresses
                    If IP.Address.AddressFamily = AddressFamily.InterNetworkV6 Then
                        Try
                            'IPv6 address
                            resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245986), CommandBuilder.EncodeValue(IP.Address.ToString))
                            Exit For
                        Catch ex As Exception
                            resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245986), CommandBuilder.EncodeValue(""))
                            Exit For
                        End Try
                    Else
                        Continue For
                    End If
                Next

                ' Only the first gateway is reported, and no gateway gives 33846.
                If adapter.GetIPProperties.GatewayAddresses.Count > 0 Then
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245990), CommandBuilder.EncodeValue(adapter.GetIPProperties.GatewayAddresses.Item(0).Address.ToString))
                Else
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245990), CommandBuilder.EncodeValue(StringTable.Lookup(33846)))
                End If


                ' Each remaining field sits in its own Try, so one unsupported property writes a
                ' fixed fallback instead of ending this adapter's group.
                Try
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(177327), CommandBuilder.EncodeValue(CStr(adapter.Speed)))
                Catch ex As Exception
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(177327), CommandBuilder.EncodeValue(StringTable.Lookup(34978)))
                End Try

                Try
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245989), CommandBuilder.EncodeValue(adapter.OperationalStatus.ToString))
                Catch ex As Exception
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245989), CommandBuilder.EncodeValue(StringTable.Lookup(14988)))
                End Try

                Try
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245912), CommandBuilder.EncodeValue(adapter.Description.ToString))
                Catch ex As Exception
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245912), CommandBuilder.EncodeValue(""))
                End Try

                Try
                    ' GetIPv4Properties throws for interfaces without IPv4 support, and the three
                    ' IPv4 fields then fall back.
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245919), CommandBuilder.EncodeValue(CStr(adapter.GetIPProperties.GetIPv4Properties.Mtu)))
                Catch ex As Exception
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245919), CommandBuilder.EncodeValue(StringTable.Lookup(34978)))
                End Try


                Try
                    ' CInt(True) is -1 in Visual Basic, so Math.Abs turns it into 1 and the field
                    ' reads 1 or 0.
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245906), CommandBuilder.EncodeValue(CStr(Math.Abs(CInt(adapter.GetIPProperties.GetIPv4Properties.IsDhcpEnabled)))))
                Catch ex As Exception
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245906), CommandBuilder.EncodeValue(StringTable.Lookup(37704)))
                End Try

                Try
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245905), CommandBuilder.EncodeValue(CStr(Math.Abs(CInt(adapter.GetIPProperties.GetIPv4Properties.IsForwardingEnabled)))))
                Catch ex As Exception
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245905), CommandBuilder.EncodeValue(StringTable.Lookup(37704)))
                End Try

                Try
                    ' The counters come from IPv4 statistics only. On failure the 37704 string is
                    ' written without EncodeValue.
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245908), CommandBuilder.EncodeValue(adapter.GetIPv4Statistics.BytesReceived.ToString))
                Catch ex As Exception
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245908), StringTable.Lookup(37704))
                End Try

                Try
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245899), CommandBuilder.EncodeValue(adapter.GetIPv4Statistics.BytesSent.ToString))
                Catch ex As Exception
                    resHashtable.Add(StringTable.Lookup(75669) & intAdapt & StringTable.Lookup(245899), StringTable.Lookup(37704))
                End Try

                intAdapt += 1
            Next
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(245902) & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the full operating system collection just to read one key. It therefore runs the same
    ''' WMI and registry queries and can set Diagnostics2.IsWin8x. Returns an empty string without
    ''' compatibility WinNT, when the name key is missing, or on failure.
    ''' </summary>
    Public Function GetOperatingSystemName() As String
        If CompatibilityChecker.IsCompat(Compatiblity.WinNT) Then
            Try
                Dim tmpInventory As New NameValueCollection
                AddOperatingSystemInfo(tmpInventory)
                ' The 245940 key exists only when GetVersionEx succeeded inside
                ' AddOperatingSystemInfo.
                If (Not String.IsNullOrEmpty(tmpInventory(StringTable.Lookup(245940)))) Then Return tmpInventory(StringTable.Lookup(245940))
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(245928) & ex.Message)
            End Try
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Appends OS identity to the collection. Name and build come from the first WMI 123928
    ''' instance. Version numbers and product flags come from GetVersionEx and GetProductInfo. Then
    ''' come system metric flags, the 54703 instance value, and release, display version, edition
    ''' and revision data from the registry. Each stage has its own handler, so a failure in one
    ''' keeps the keys of the stages before it.
    ''' </summary>
    Public Sub AddOperatingSystemInfo(resHashtable As NameValueCollection)
        Try
            Dim strOpSys As String = ""
            Dim buildNum As String = ""
            Dim OIS As OSVERSIONINFOEX
            Dim ProductType As Integer
            Dim editionText As String
            Dim displayVersion As String
            Dim revisionText As String
            Dim revisionNumber As Integer
            Try
                Using OSClass As New ManagementClass(StringTable.Lookup(123928))
                    Using allOS As ManagementObjectCollection = OSClass.GetInstances
                        For Each CurrentOS As ManagementObject In allOS
                            With CurrentOS
                                Try
                                    strOpSys = .Item(StringTable.Lookup(54907)).ToString
                                Catch
                                End Try
                                ' The name is cut at the first 40801 string, and only the trimmed
                                ' part before it is kept.
                                If strOpSys.IndexOf(StringTable.Lookup(40801)) > -1 Then
                                    strOpSys = Split(strOpSys, StringTable.Lookup(40801))(0).Trim
                                End If
                                Try
                                    buildNum = .Item(StringTable.Lookup(172016)).ToString
                                Catch
                                End Try
                            End With
                            ' Only the first instance is read.
                            CurrentOS.Dispose()
                            Exit For
                        Next
                    End Using
                End Using
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, String.Format(StringTable.Lookup(246096), ex.Message))
            End Try
            OIS = New OSVERSIONINFOEX
            ProductType = 0
            Try
                ' GetVersionEx requires the structure size to be set before the call, or the call
                ' fails.
                OIS.dwOSVersionInfoSize = Marshal.SizeOf(OIS)
                ' Every key in this block, including the OS name under 245940, is added only when
                ' GetVersionEx reports success.
                If LibWrap.GetVersionEx(OIS) <> 0 Then
                    ' When WMI gave no name, the name comes from the product type and the build
                    ' from Environment.OSVersion, e.g. 6, 1 and 7601 joined by 34036.
                    If strOpSys = "" Then
                        strOpSys = Inventory.GetOSVersion(OIS.bProductType)
                        buildNum = CStr(Environment.OSVersion.Version.Major) & StringTable.Lookup(34036) & CStr(Environment.OSVersion.Version.Minor) & StringTable.Lookup(34036) & CStr(Environment.OSVersion.Version.Build)
                    End If
                    ' Three fixed substitutions normalize the name before any suffix is appended.
                    strOpSys = strOpSys.Replace(StringTable.Lookup(246133), StringTable.Lookup(246125)).Replace(StringTable.Lookup(246045), "").Replace(StringTable.Lookup(246019), StringTable.Lookup(39647))
                    resHashtable.Add(StringTable.Lookup(246065), CStr(OIS.dwMajorVersion))
                    resHashtable.Add(StringTable.Lookup(246069), CStr(OIS.dwMinorVersion))
                    resHashtable.Add(StringTable.Lookup(246057), CStr(OIS.wServicePackMajor) & StringTable.Lookup(34036) & CStr(OIS.wServicePackMinor))
                    resHashtable.Add(StringTable.Lookup(246061), OIS.szCSDVersion)
                    resHashtable.Add(StringTable.Lookup(246049), CStr(OIS.bProductType))
                    resHashtable.Add(StringTable.Lookup(246053), CStr(OIS.wSuiteMask))
                    ' The combined build key joins the build number, 40955 and the service pack
                    ' text.
                    resHashtable.Add(StringTable.Lookup(246233), buildNum & StringTable.Lookup(40955) & OIS.szCSDVersion)
                    ' Product type 2 sets 246237, and any type above 1 sets 246225, so type 2 sets
                    ' both.
                    If OIS.bProductType = 2 Then
                        resHashtable.Add(StringTable.Lookup(246237), StringTable.Lookup(34978))
                    Else
                        resHashtable.Add(StringTable.Lookup(246237), StringTable.Lookup(37704))
                    End If
                    If OIS.bProductType > 1 Then
                        resHashtable.Add(StringTable.Lookup(246225), StringTable.Lookup(34978))
                    Else
                        resHashtable.Add(StringTable.Lookup(246225), StringTable.Lookup(37704))
                    End If
                    ' Either WOW64 or the 64-bit setting marks the system as 64-bit. The name then
                    ' gets 123906 appended unless it already contains 60792.
                    If CompatibilityChecker.IsWow64() Or QUALAVEX.Settings.Is64Bit Then
                        resHashtable.Add(StringTable.Lookup(246229), StringTable.Lookup(34978))
                        If Not strOpSys.Contains(StringTable.Lookup(60792)) Then
                            strOpSys = strOpSys & StringTable.Lookup(123906)
                        End If
                    Else
                        resHashtable.Add(StringTable.Lookup(246229), StringTable.Lookup(37704))
                    End If
                    If CompatibilityChecker.IsCompat(Compatiblity.VISTA) Then
                        If LibWrap.GetProductInfo(OIS.dwMajorVersion, OIS.dwMinorVersion, OIS.wServicePackMajor, OIS.wServicePackMinor, ProductType) <> 0 Then
                            resHashtable.Add(StringTable.Lookup(246217), CStr(ProductType))
                            ' When GetProductInfo succeeds and returns -1412584499, both 246221
                            ' and 246209 are written as 37704. Any other product type sets 246221
                            ' to 34978 and is checked against the eight listed types.
                            If ProductType = -1412584499 Then
                                resHashtable.Add(StringTable.Lookup(246221), StringTable.Lookup(37704))
                                resHashtable.Add(StringTable.Lookup(246209), StringTable.Lookup(37704))
                            Else
                                resHashtable.Add(StringTable.Lookup(246221), StringTable.Lookup(34978))
                                Select Case ProductType
                                    ' These eight product types append 246213 to the name and set
                                    ' the shared Diagnostics2.IsWin8x flag, which this code never
                                    ' clears.
                                    Case 12, 39, 14, 41, 13, 40, 29, 42
                                        resHashtable.Add(StringTable.Lookup(246209), StringTable.Lookup(34978))
                                        strOpSys = strOpSys + StringTable.Lookup(246213)
                                        Diagnostics2.IsWin8x = True
                                    Case Else
                                        resHashtable.Add(StringTable.Lookup(246209), StringTable.Lookup(37704))
                                End Select
                            End If
                        Else
                            ' A failed GetProductInfo and a failed VISTA check both write the same
                            ' three default values.
                            resHashtable.Add(StringTable.Lookup(246217), StringTable.Lookup(37704))
                            resHashtable.Add(StringTable.Lookup(246221), StringTable.Lookup(34978))
                            resHashtable.Add(StringTable.Lookup(246209), StringTable.Lookup(37704))
                        End If
                    Else
                        resHashtable.Add(StringTable.Lookup(246217), StringTable.Lookup(37704))
                        resHashtable.Add(StringTable.Lookup(246221), StringTable.Lookup(34978))
                        resHashtable.Add(StringTable.Lookup(246209), StringTable.Lookup(37704))
                    End If
                    Try
                        ' Three GetSystemMetrics indexes map to three flags, and a nonzero result
                        ' gives 34978. If a call throws, the handler writes 37704 for all three
                        ' keys.
                        If LibWrap.GetSystemMetrics(87) <> 0 Then
                            resHashtable.Add(StringTable.Lookup(246271), StringTable.Lookup(34978))
                        Else
                            resHashtable.Add(StringTable.Lookup(246271), StringTable.Lookup(37704))
                        End If
                        If LibWrap.GetSystemMetrics(86) <> 0 Then
                            resHashtable.Add(StringTable.Lookup(246259), StringTable.Lookup(34978))
                        Else
                            resHashtable.Add(StringTable.Lookup(246259), StringTable.Lookup(37704))
                        End If
                        If LibWrap.GetSystemMetrics(88) <> 0 Then
                            resHashtable.Add(StringTable.Lookup(246263), StringTable.Lookup(34978))
                        Else
                            resHashtable.Add(StringTable.Lookup(246263), StringTable.Lookup(37704))
                        End If
                    Catch ex As Exception
                        resHashtable.Add(StringTable.Lookup(246271), StringTable.Lookup(37704))
                        resHashtable.Add(StringTable.Lookup(246263), StringTable.Lookup(37704))
                        resHashtable.Add(StringTable.Lookup(246259), StringTable.Lookup(37704))
                    End Try
                    ' Suffix 246253 is appended when the name ends with 246251 or 246254, which
                    ' happens after the 64-bit and product suffixes have been added.
                    If (strOpSys.EndsWith(StringTable.Lookup(246251)) OrElse strOpSys.EndsWith(StringTable.Lookup(246254))) Then
                        strOpSys = strOpSys & StringTable.Lookup(246253)
                    End If
                    resHashtable.Add(StringTable.Lookup(245940), strOpSys)
                    ' The environment values are written as read, without EncodeValue.
                    resHashtable.Add(StringTable.Lookup(246171), Environment.ExpandEnvironmentVariables(StringTable.Lookup(194081)))
                    resHashtable.Add(StringTable.Lookup(246175), Environment.GetEnvironmentVariable(StringTable.Lookup(246163)))
                End If
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(246159) & ex.Message)
            End Try

            Try
                ' Only the first 54703 instance is read. A failed read of 246207 is logged at
                ' SignificantActivity and its key is left out.
                Using systemClass As New ManagementClass(StringTable.Lookup(54703))
                    Using allSystems As ManagementObjectCollection = systemClass.GetInstances
                        For Each CurrentSystem As ManagementObject In allSystems
                            With CurrentSystem
                                Try
                                    resHashtable.Add(StringTable.Lookup(246203), CommandBuilder.EncodeValue(.Item(StringTable.Lookup(246207)).ToString))
                                Catch ex As Exception
                                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.SignificantActivity, StringTable.Lookup(246198) & ex.Message)
                                End Try
                            End With
                            CurrentSystem.Dispose()
                            Exit For
                        Next
                    End Using
                End Using
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(246365) & ex.Message)
            End Try

            ' revisionText stays empty unless the display-version check below fills it. It is then
            ' appended to the edition text.
            revisionText = String.Empty
            Try
                ' The key is opened read-only. A missing key writes only 37704 for the release id
                ' and adds no display version or edition.
                Using versionKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.Lookup(36894))
                    If versionKey IsNot Nothing Then
                        ' The release id defaults to the 37704 string and goes through CInt, so a
                        ' non-numeric value throws into the handler, which writes 37704. A zero or
                        ' negative id also writes 37704.
                        Dim releaseId As Integer = CInt(versionKey.GetValue(StringTable.Lookup(53193), StringTable.Lookup(37704)))
                        If releaseId > 0 Then
                            resHashtable.Add(StringTable.Lookup(112123), releaseId.ToString)
                        Else
                            resHashtable.Add(StringTable.Lookup(112123), StringTable.Lookup(37704))
                        End If
                        If Environment.OSVersion.Version.Major >= 10 Then
                            displayVersion = Convert.ToString(versionKey.GetValue(StringTable.Lookup(246344), String.Empty))
                            If Not String.IsNullOrEmpty(displayVersion) Then
                                ' The revision text is read only when the display version equals
                                ' 246342 and the build is at least 19042.
                                If displayVersion = StringTable.Lookup(246342) And Environment.OSVersion.Version.Build >= 19042 Then
                                    revisionText = Convert.ToString(versionKey.GetValue(StringTable.Lookup(53097), String.Empty))
                                End If
                                resHashtable.Add(StringTable.Lookup(246395), displayVersion)
                            End If
                        End If
                        ' The edition is written with the revision text after 246377 when that was
                        ' found, or alone otherwise. It is not written when empty.
                        editionText = Convert.ToString(versionKey.GetValue(StringTable.Lookup(246399), String.Empty))
                        If Not String.IsNullOrEmpty(editionText) Then
                            If Not String.IsNullOrEmpty(revisionText) Then
                                resHashtable.Add(StringTable.Lookup(246389), editionText & StringTable.Lookup(246377) & revisionText)
                            Else
                                resHashtable.Add(StringTable.Lookup(246389), editionText)
                            End If
                        End If
                    Else
                        resHashtable.Add(StringTable.Lookup(112123), StringTable.Lookup(37704))
                    End If
                End Using
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(246383) & ex.Message)
                resHashtable.Add(StringTable.Lookup(112123), StringTable.Lookup(37704))
            End Try

            Try
                If Environment.OSVersion.Version.Major >= 10 Then
                    Using revisionKey As RegistryKey = Registry.LocalMachine.OpenSubKey(StringTable.Lookup(246372))
                        If revisionKey IsNot Nothing Then
                            ' The revision defaults to -1 when the value is absent, and only
                            ' non-negative numbers are written. Failures in this block are ignored
                            ' without logging.
                            revisionNumber = Convert.ToInt32(revisionKey.GetValue(StringTable.Lookup(246321), -1))
                            If revisionNumber > -1 Then
                                resHashtable.Add(StringTable.Lookup(246490), CStr(revisionNumber))
                            End If
                        End If
                    End Using
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(246494) & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the OS collection on a scratch instance and returns its combined build key, 246233.
    ''' It returns an empty string without WinNT, on failure, or when GetVersionEx failed and the
    ''' key was never written. Like GetOperatingSystemName, it can set Diagnostics2.IsWin8x.
    ''' </summary>
    Public Function GetOperatingSystemVersion() As String
        If CompatibilityChecker.IsCompat(Compatiblity.WinNT) Then
            Try
                Dim tmpInventory As New NameValueCollection
                AddOperatingSystemInfo(tmpInventory)
                If (Not String.IsNullOrEmpty(tmpInventory(StringTable.Lookup(246233)))) Then Return tmpInventory(StringTable.Lookup(246233))
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(246466) & ex.Message)
            End Try
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the 246505 property of the last WMI 251415 instance, or 0 when there are no
    ''' instances. Nothing is caught here, so a missing or non-numeric value reaches the caller as
    ''' an exception.
    ''' </summary>
    Public Function GetAddressWidth() As UInt16
        Dim value As UInt16
        Using CPU As New ManagementClass(StringTable.Lookup(251415))
            Using allCPUs As ManagementObjectCollection = CPU.GetInstances
                For Each CurrentCPU As ManagementObject In allCPUs
                    value = UInt16.Parse(CStr(CurrentCPU(StringTable.Lookup(246505))))
                Next
            End Using
        End Using
        Return value
    End Function

    ''' <summary>
    ''' Maps the OS name to a suite code. A name containing 246426 gives Enterprise (6); otherwise
    ''' the 64-bit setting gives Home (9) and anything else gives Unspecified (0). The name comes
    ''' from GetOperatingSystemName, so every call runs the whole AddOperatingSystemInfo query path.
    ''' </summary>
    Public Function GetSuiteCode() As UInt16
        Dim is64Name As Boolean = GetOperatingSystemName.Contains(StringTable.Lookup(246426))
        Dim value As UInt16
        If is64Name Then
            value = OsSuiteKind.Enterprise
        Else
            If QUALAVEX.Settings.Is64Bit Then
                value = OsSuiteKind.Home
            Else
                value = OsSuiteKind.Unspecified
            End If
        End If
        Return value
    End Function

    ''' <summary>
    ''' Counts WMI 251415 instances. A query failure is logged and counted as one processor, while
    ''' an empty result returns 0.
    ''' </summary>
    Public Function CountProcessors() As Integer
        Dim processorCount As Integer
        Try
            Using processorClass As New ManagementClass(StringTable.Lookup(251415)), processorInstances As ManagementObjectCollection = processorClass.GetInstances
                processorCount = processorInstances.Count
            End Using
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(246418) & ex.Message & StringTable.Lookup(246448))
            processorCount = 1
        End Try
        Return processorCount
    End Function

    ''' <summary>
    ''' Reads the same 246505 property as GetAddressWidth and returns False only for 0. A Nothing
    ''' value also converts to 0 and gives False. The WMI-only processor branch of CollectInventory
    ''' calls it for each instance.
    ''' </summary>
    Public Function IsEnabled(ByRef processor As ManagementObject) As Boolean
        Dim value As Short = Convert.ToInt16(processor.Properties(StringTable.Lookup(246505)).Value)

        Select Case value
            Case 0
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Builds a BiosData from the first SMBIOS type 1 record, the first type 0 record and the
    ''' GetSystemUuid value. Without a type 1 record it returns the BiosData unfilled. A failure is
    ''' logged and returns whatever was set before it.
    ''' </summary>
    Public Function ReadBiosData(inven As ItemIndex) As BiosData
        Dim biosProps As New BiosData
        Try
            If inven.HasType(1) Then
                Dim sysItem As SmbiosRecords.IndexedItem = CType(inven.FindByType(1)(0), SmbiosRecords.IndexedItem)
                Dim sysInfo As SmbiosRecords.SystemInfo = CType(sysItem.FirmwareInfo, SmbiosRecords.SystemInfo)
                ' Whitespace is trimmed first, then NUL characters, since New Char(0) {} is a
                ' one-element array holding Char 0.
                Dim manufacturer As String = sysItem.GetString(sysInfo.Manufacturer).Trim.Trim(New Char(0) {})
                ' Five spellings collapse to 246616 and three to 246539, and any other value
                ' passes through unchanged.
                If manufacturer = StringTable.Lookup(246437) Then manufacturer = StringTable.Lookup(246616)
                If manufacturer = StringTable.Lookup(246600) Then manufacturer = StringTable.Lookup(246616)
                If manufacturer = StringTable.Lookup(246595) Then manufacturer = StringTable.Lookup(246616)
                If manufacturer = StringTable.Lookup(246643) Then manufacturer = StringTable.Lookup(246616)
                If manufacturer = StringTable.Lookup(246639) Then manufacturer = StringTable.Lookup(246616)
                If manufacturer = StringTable.Lookup(246546) Then manufacturer = StringTable.Lookup(246539)
                If manufacturer = StringTable.Lookup(246540) Then manufacturer = StringTable.Lookup(246539)
                If manufacturer = StringTable.Lookup(246586) Then manufacturer = StringTable.Lookup(246539)
                Dim wmiValue As String = GetSystemUuid()
                biosProps.BiosManufacturer = manufacturer
                biosProps.ChassisUUID = sysInfo.Uuid.ToString
                biosProps.ChassisSerialNumber = sysItem.GetString(sysInfo.SerialNumber)
                biosProps.BiosName = sysItem.GetString(sysInfo.ProductName)
                ' BiosFlash and BiosVersion both prefer the GetSystemUuid result. They fall back
                ' to the type 1 version string when that result is Nothing or empty.
                biosProps.BiosFlash = If(Not String.IsNullOrEmpty(wmiValue), wmiValue, sysItem.GetString(sysInfo.Version))
                biosProps.BiosVersion = If(Not String.IsNullOrEmpty(wmiValue), wmiValue, sysItem.GetString(sysInfo.Version))
                Dim biosItem As SmbiosRecords.IndexedItem = CType(inven.FindByType(0)(0), SmbiosRecords.IndexedItem)
                Dim biosInfo As SmbiosRecords.BiosInfo = CType(biosItem.FirmwareInfo, SmbiosRecords.BiosInfo)
                ' SystemBiosVersion joins the BIOS release major and minor with 34036, e.g. 2 and
                ' 7.
                biosProps.SystemBiosVersion = CStr(biosInfo.ReleaseMajor) & StringTable.Lookup(34036) & CStr(biosInfo.ReleaseMinor)
            End If
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(246560) & ex.Message)
        End Try
        Return biosProps
    End Function

    ''' <summary>
    ''' Returns the trimmed 246720 property of the first WMI 246741 instance. It returns
    ''' String.Empty when there is no instance, when the property is Nothing (ToString throws into
    ''' the handler) or when the query fails.
    ''' </summary>
    Public Function GetSystemUuid() As String
        Try
            Using productClass As New ManagementClass(StringTable.Lookup(246741))
                Using allProducts As ManagementObjectCollection = productClass.GetInstances
                    For Each CurrentProduct As ManagementObject In allProducts
                        Return CurrentProduct(StringTable.Lookup(246720)).ToString.Trim
                    Next
                End Using
            End Using
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Inventory, AgentConstants.LogLevel.Errors, StringTable.Lookup(246774) & ex.Message)
        End Try
        Return String.Empty
    End Function

End Module
