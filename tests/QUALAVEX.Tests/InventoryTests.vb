Imports System.Collections.Specialized
Imports QUALAVEX
Imports Xunit

' The inventory uploads and what they rest on: the system-info rows with the detected roles, the
' adapter rows, and the SMBIOS table split, indexed and decoded.
<Collection("Server channel")>
Public Class InventoryTests

    Private Shared Function Role(id As Integer, detection As String, comparison As String, expected As String, parent As String, own As String, kind As Integer) As RoleDefinitionLoader.RoleDefinition
        Return New RoleDefinitionLoader.RoleDefinition(id, "role" & id, detection, comparison, expected, "serial " & id, "key|" & id, parent, own, kind)
    End Function

    <Fact>
    Public Sub SystemInfoRowsCarryTheRolesTheRulesDetect()
        Settings.GlobalSettings = Hashtable.Synchronized(New Hashtable)
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID) = 42
        Settings.SystemSettings(16) = "http://127.0.0.1:9"
        Environment.SetEnvironmentVariable("QV_TEST_VERSION", "6.1.7601")
        ' The settings loaders keep the definitions as RoleDefinitionLoader's records. "eq" is a
        ' prefix test; a child is tried only under a detected parent; an unexpanded detection, an
        ' OsType other than 0, 1, 4 or 5 and a failed comparison detect nothing.
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.RoleDefinitionPaths) = New ArrayList From {
            Role(1, "%QV_TEST_VERSION%", "Equal", "6.1", "", "p1", 0),
            Role(2, "%QV_TEST_VERSION%", "rl", "^6\.1\.\d+$", "p1", "c2", 1),
            Role(3, "%QV_TEST_VERSION%", "ne", "6.1", "", "p3", 0),
            Role(4, "%QV_TEST_VERSION%", "at", "", "p3", "c4", 0),
            Role(5, "%QV_TEST_NOT_SET%", "mi", "", "", "p5", 0),
            Role(6, "%QV_TEST_VERSION%", "ct", "7601", "", "p6", 2)}
        Dim rows As NameValueCollection = Nothing
        Assert.True(Inventory.SendSystemInfo(False, rows))
        Assert.Equal({"tz", "pcd", "SCMD", "frd"}, rows.AllKeys)
        Assert.Equal("2", rows("SCMD"))
        Assert.Equal("1|serial 1|key%7C1||2|serial 2|key%7C2", rows("frd"))
        ' A top-level definition without an id of its own is detected once.
        Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.RoleDefinitionPaths) = New ArrayList From {Role(7, "%QV_TEST_VERSION%", "at", "", "", "", 0)}
        Assert.Equal("7|serial 7|key%7C7", modRoleDefinitions.DetectedRolesToString(modRoleDefinitions.DetectRoles()))
        Settings.GlobalSettings.Remove(EvvaLin.Interfaces.GSettings.RoleDefinitionPaths)
        Assert.Equal("||", modRoleDefinitions.DetectedRolesToString(modRoleDefinitions.DetectRoles()))
    End Sub

    <Fact>
    Public Sub AdapterRowsAreNumberedFromOneWithTheLoopbacksAddress()
        Dim rows As New NameValueCollection
        SystemInventory.AddNetworkAdapters(rows)
        Dim interfaces = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        Dim loopback As Integer = Array.FindIndex(interfaces, Function(n) n.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Loopback) + 1
        ' Keys are the 75669 prefix, the adapter's number and a field code (hidden texts give
        ' their ids); the loopback has no MAC, so that field is empty.
        Assert.Equal("245790", rows("75669" & loopback & "117097"))
        Assert.Equal("127.0.0.1", rows("75669" & loopback & "245992"))
        Assert.Equal("", rows("75669" & loopback & "177113"))
        Assert.Null(rows("75669" & (interfaces.Length + 1) & "117097"))
    End Sub

    ''' <summary>
    ''' One structure: type, length, handle, the formatted bytes after them, then its strings.
    ''' </summary>
    Private Shared Function Struct(type As Byte, handle As Integer, formatted() As Byte, ParamArray strings() As String) As Byte()
        Dim bytes As New List(Of Byte) From {type, CByte(formatted.Length + 4), CByte(handle And &HFF), CByte(handle >> 8)}
        bytes.AddRange(formatted)
        For Each s As String In strings
            bytes.AddRange(Text.Encoding.ASCII.GetBytes(s))
            bytes.Add(0)
        Next
        If strings.Length = 0 Then bytes.Add(0)
        bytes.Add(0)
        Return bytes.ToArray()
    End Function

    <Fact>
    Public Sub SmbiosTableIsSplitIndexedAndDecoded()
        Dim bios(19) As Byte
        bios(0) = 1 : bios(4) = 2 : bios(5) = 15 : bios(14) = &H1 : bios(15) = &H10 : bios(16) = 5 : bios(17) = 3
        Dim processor(34) As Byte
        processor(0) = 1 : processor(20) = &H40 : processor(21) = 6 : processor(22) = &H10 : processor(23) = 0
        processor(24) = &HFF : processor(25) = &HFF : processor(31) = 4 : processor(33) = 8 : processor(34) = &H4
        Dim cache(14) As Byte
        cache(5) = &H4 : cache(6) = &H80
        Dim table As New List(Of Byte) From {0, 3, 4, 0, 0, 0, 0, 0}
        table.AddRange(Struct(0, 0, bios, "Vendor Inc", "2026-01-01"))
        table.AddRange(Struct(4, 4, processor, "CPU0"))
        table.AddRange(Struct(7, 16, cache))
        table.AddRange(Struct(4, 4, processor, "CPU1"))
        table.AddRange(Struct(13, 30, {1}, "en|US|iso8859-1"))
        Dim items = SmbiosParser.ParseStrings(table.ToArray())
        Dim index As New ItemIndex(items)

        Assert.Equal(6, items.Length)
        Assert.True(index.HasType(13) AndAlso index.HasType(7) AndAlso Not index.HasType(17))
        ' A repeated handle goes in under another key: FindByKey gives the first, FindByType both.
        Assert.Equal("CPU0", index.FindByKey(4).GetString(1))
        Assert.Equal(2, index.FindByType(4).Count)
        Dim biosInfo = CType(index.FindByKey(0).FirmwareInfo, SmbiosRecords.BiosInfo)
        Assert.Equal("2026-01-01", index.FindByKey(0).GetString(biosInfo.ReleaseDate))
        Assert.Equal("", index.FindByKey(0).GetString(3))
        Assert.True(biosInfo.Feature1 AndAlso biosInfo.IsVirtualMachine AndAlso Not biosInfo.Feature9)
        Assert.Equal(5, biosInfo.ReleaseMajor)
        Dim cpu = CType(index.FindByKey(4).FirmwareInfo, SmbiosRecords.ProcessorInfo)
        Assert.True(cpu.SocketPopulated AndAlso cpu.Capable64Bit AndAlso Not cpu.MultiCore)
        Assert.Equal(6, cpu.Upgrade)
        Assert.Equal(4, cpu.CoreCount)
        Assert.Equal(16, cpu.L1CacheHandle)
        Assert.Equal(&HFFFF, cpu.L2CacheHandle)
        ' The cache size word's top bit counts 64 KB units: 4 of them are 256 KB.
        Assert.Equal(256, CType(index.FindByKey(cpu.L1CacheHandle).FirmwareInfo, SmbiosRecords.CacheStructure).InstalledSize)
        Assert.Null(index.FindByKey(30).FirmwareInfo)
    End Sub

End Class
