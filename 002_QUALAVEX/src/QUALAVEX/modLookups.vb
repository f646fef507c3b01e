' Fixed lookup tables for SNMP polling: string arrays that turn numeric codes into display text,
' and arrays of OidPrefixLookupStruct that list which columns to read from standard MIB tables for
' host devices, storage, interfaces and printer markers, supplies and colorants. Each struct row
' pairs an OID prefix with a column name, a required SNMP version and an interpret code, and its
' constructors fill in defaults for anything left out. All members are public module fields, so
' any code in the namespace can read them.
Namespace QUALAVEX
Module modLookups
    ''' <summary>
    ''' The fifteen texts follow the order of the Host Resources MIB printer detected-error-state
    ''' flags, lowPaper first and overduePreventMaint last. If entries are picked by position,
    ''' inserting or reordering one shifts the meaning of every text after it.
    ''' </summary>
    Public strErrorLookup As String() = New String() {"Low Paper", "No Paper", "Low Toner", "No Toner", "Door Open", "Jammed", "Offline", "Service Requested", "Input Tray Missing", "Output Tray Missing", "Marker Supply Missing", "Output Near Full", "Output Full", "Input Tray Empty", "Overdue Preventive Maintenance"}
    ''' <summary>
    ''' The Printer MIB supply type numbering starts at 1 for other, so index 0 is padded with
    ''' "Unspecified" and the type value can be used directly as the index: value 3 lands on
    ''' "Toner". Valid indexes run from 0 to 34, and a larger value throws IndexOutOfRangeException.
    ''' </summary>
    Public strSuppliesTypeLookup As String() = New String() {"Unspecified", "Other", "Unknown", "Toner", "Waste Toner", "Ink", "Ink Cartridge", "Ink Ribbon", "Waste Ink", "OPC", "Developer", "Fuser Oil", "Solid Wax", "Ribbon Wax", "Waste Wax", "Fuser", "Corona Wire", "Fuser Oil Wick", "Cleaner Unit", "Fuser Cleaning Pad", "Transfer Unit", "Toner Cartridge", "Fuser Oiler", "Water", "Waste Water", "Glue Water Additive", "Waste Paper", "Binding Supply", "Banding Supply", "Stitching Wire", "Shrink Wrap", "Paper Wrap", "Staples", "Inserts", "Covers"}
    ''' <summary>
    ''' The ifType number can be used directly as the index, with "Unknown" padding index 0: ifType
    ''' 6 gives "ethernet-csmacd " and 23 gives "ppp   ". Only values 0 to 32 have entries. Many
    ''' texts carry trailing spaces, so trim them before display or comparison.
    ''' </summary>
    Public strInterfaceTypeLookup As String() = New String() {"Unknown", "Other", "Regular 1822", "hdh1822", "ddn-x25", "rfc877-x25 ", "ethernet-csmacd ", "iso88023-csmacd ", "iso88024-tokenBus ", "iso88025-tokenRing", "iso88026-man  ", "starLan  ", "proteon-10Mbit  ", "proteon-80Mbit   ", "hyperchannel  ", "fddi  ", "lapb  ", "sdlc  ", "ds1  ", "e1  ", "basicISDN  ", "primaryISDN  ", "propPointToPointSerial  ", "ppp   ", "softwareLoopback  ", "eon  ", "ethernet-3Mbit  ", "nsip  ", "slip  ", "ultra  ", "ds3  ", "sip  ", "frame-relay"}


    ''' <summary>
    ''' These are hrDeviceTable columns 2 to 6, with the index column 1 not read. Each prefix ends
    ''' in a dot so a row index can be appended; for example, row 1 of hrDeviceDescr is
    ''' 1.3.6.1.2.1.25.3.2.1.3.1.
    ''' </summary>
    Public HostedResourceLookups As OidPrefixLookupStruct() = New OidPrefixLookupStruct() {
New OidPrefixLookupStruct("1.3.6.1.2.1.25.3.2.1.2.", "hrDeviceType", 0, 2),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.3.2.1.3.", "hrDeviceDescr", 0, 2),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.3.2.1.4.", "hrDeviceID"),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.3.2.1.5.", "hrDeviceStatus"),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.3.2.1.6.", "hrDeviceErrors")}

    ''' <summary>
    ''' These are hrStorageTable columns 2 to 7. Size and used are counts of allocation units, so
    ''' 1000 units of 4096 bytes come to 4096000 bytes.
    ''' </summary>
    Public HostedResourceStorageAreas As OidPrefixLookupStruct() = New OidPrefixLookupStruct() {
New OidPrefixLookupStruct("1.3.6.1.2.1.25.2.3.1.2.", "hrStorageType", 0, 2),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.2.3.1.3.", "hrStorageDescr", 0, 2),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.2.3.1.4.", "hrStorageAllocationUnits"),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.2.3.1.5.", "hrStorageSize"),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.2.3.1.6.", "hrStorageUsed"),
New OidPrefixLookupStruct("1.3.6.1.2.1.25.2.3.1.7.", "hrStorageAllocationFailures")}


    ''' <summary>
    ''' These are ifTable columns 2 to 22. ifPhysAddress is the only row with interpret code 4, and
    ''' every other row here ends up with 2, either passed explicitly or taken from the constructor
    ''' default.
    ''' </summary>
    Public InterfaceTableLookups As OidPrefixLookupStruct() = New OidPrefixLookupStruct() {
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.2.", "ifDescr", 0, 2),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.3.", "ifType"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.4.", "ifMtu"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.5.", "ifSpeed"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.6.", "ifPhysAddress", 0, 4),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.7.", "ifAdminStatus"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.8.", "ifOperStatus"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.9.", "ifLastChange"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.10.", "ifInOctects"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.11.", "ifInUcastPkts"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.12.", "ifInNucastPkts"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.13.", "ifInDiscards"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.14.", "ifInErrors"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.15.", "ifUnknownProtos"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.16.", "ifOutOctects"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.17.", "ifOutUcastPkts"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.18.", "ifOutNUCastPkts"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.19.", "ifOutDiscards"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.20.", "ifOutErrors"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.21.", "ifOutQLen"),
New OidPrefixLookupStruct("1.3.6.1.2.1.2.2.1.22.", "ifSpecific", 0, 2)}


    ''' <summary>
    ''' These are ifXTable columns starting at 1, because ifXEntry has no index column of its own.
    ''' The eight HC rows hold Counter64 values, which SNMPv1 cannot carry, so they require version
    ''' 2 and use interpret code 6. ifHighSpeed is marked the same way.
    ''' </summary>
    Public IfMibTableLookups As OidPrefixLookupStruct() = New OidPrefixLookupStruct() {
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.1.", "ifName", 0, 2),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.2.", "ifInMulticastPkts"),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.3.", "ifInBroadcastPkts"),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.4.", "ifOutMulticastPkts"),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.5.", "ifOutBroadcastPkts"),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.6.", "ifHCInOctets", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.7.", "ifHCInUcastPkts", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.8.", "ifHCInMulticastPkts", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.9.", "ifHCInBroadcastPkts", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.10.", "ifHCOutOctets", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.11.", "ifHCOutUcastPkts", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.12.", "ifHCOutMulticastPkts", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.13.", "ifHCOutBroadcastPkts", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.14.", "ifLinkUpDownTrapEnable"),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.15.", "ifHighSpeed", 2, 6),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.16.", "ifPromiscuousMode"),
New OidPrefixLookupStruct("1.3.6.1.2.1.31.1.1.1.17.", "ifConnectorPresent")}


    ''' <summary>
    ''' These are prtMarkerTable columns 2 to 15, with the index column skipped. Every row takes the
    ''' two-argument defaults.
    ''' </summary>
    Public PrinterMakerTableLookups As OidPrefixLookupStruct() = New OidPrefixLookupStruct() {
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.2.", "prtMarkerMarkTech"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.3.", "prtMarkerCounterUnit"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.4.", "prtMarkerLifeCount"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.5.", "prtMarkerPowerOnCount"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.6.", "prtMarkerProcessColorants"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.7.", "prtMarkerSpotColorants"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.8.", "prtMarkerAddressabilityUnit"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.9.", "prtMarkerAddressabilityFeedDir"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.10.", "prtMarkerAddressabilityXFeedDir"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.11.", "prtMarkerNorthMargin"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.12.", "prtMarkerSouthMargin"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.13.", "prtMarkerWestMargin"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.14.", "prtMarkerEastMargin"),
New OidPrefixLookupStruct("1.3.6.1.2.1.43.10.2.1.15.", "prtMarkerStatus")}

    ''' <summary>
    ''' These are prtMarkerSuppliesTable columns 3 to 9, because columns 1 and 2 are index columns.
    ''' Its supply type values use the numbering that strSuppliesTypeLookup is laid out for.
    ''' </summary>
    Public PrinterMakerSupplyTableLookups As OidPrefixLookupStruct() = New OidPrefixLookupStruct() {
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.11.1.1.3.", "prtMarkerSuppliesColorantIndex"),
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.11.1.1.4.", "prtMarkerSuppliesClass"),
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.11.1.1.5.", "prtMarkerSuppliesType"),
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.11.1.1.6.", "prtMarkerSuppliesDescription"),
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.11.1.1.7.", "prtMarkerSuppliesSupplyUnit"),
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.11.1.1.8.", "prtMarkerSuppliesMaxCapacity"),
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.11.1.1.9.", "prtMarkerSuppliesLevel")}

    ''' <summary>
    ''' These are prtMarkerColorantTable columns 3 to 5, again following the two index columns.
    ''' </summary>
    Public PrinterMakerColorantTableLookups As OidPrefixLookupStruct() = New OidPrefixLookupStruct() {
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.12.1.1.3.", "prtMarkerColorantRole"),
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.12.1.1.4.", "prtMarkerColorantValue"),
    New OidPrefixLookupStruct("1.3.6.1.2.1.43.12.1.1.5.", "prtMarkerColorantTonality")}



    ''' <summary>
    ''' This is a Structure, so copying an element out of one of the arrays yields a copy, and
    ''' changing a field on that copy leaves the array untouched.
    ''' </summary>
    Public Structure OidPrefixLookupStruct

        Public oid_prefix As String 'if the value ends in a '.' then its an oid prefix OTHERWISE its an absolute oid
        Public oid_name As String
        Public required_snmp_version As Integer
        ''' <summary>
        ''' The two- and three-argument constructors default this to 2, and the tables above pass 2,
        ''' 4 or 6.
        ''' </summary>
        Public oid_interpet_as_code As Integer
        ''' <summary>
        ''' The two- and three-argument constructors set this to an empty string, but the
        ''' four-argument constructor sets it to Nothing, so readers must handle both.
        ''' </summary>
        Public oid_inerpret_support As String

        Public Sub New(ByVal a As String, ByVal b As String)
            oid_prefix = a
            oid_name = b
            required_snmp_version = 0
            oid_interpet_as_code = 2
            oid_inerpret_support = ""
        End Sub

        Public Sub New(ByVal a As String, ByVal b As String, ByVal c As Integer)
            oid_prefix = a
            oid_name = b
            required_snmp_version = c
            oid_interpet_as_code = 2
            oid_inerpret_support = ""
        End Sub
        Public Sub New(ByVal a As String, ByVal b As String, ByVal c As Integer, ByVal interpret_as_code As Integer)
            oid_prefix = a
            oid_name = b
            required_snmp_version = c
            oid_interpet_as_code = interpret_as_code
            oid_inerpret_support = Nothing
        End Sub
        ''' <summary>
        ''' No table in this module uses this overload, and it is the only one that stores a
        ''' caller-supplied interpret support string.
        ''' </summary>
        Public Sub New(ByVal a As String, ByVal b As String, ByVal c As Integer, ByVal required_snmp_version As Integer, ByVal interpret_as_code As Integer, ByVal interpret_support As String)
            oid_prefix = a
            oid_name = b
            Me.required_snmp_version = c
            oid_interpet_as_code = interpret_as_code
            oid_inerpret_support = interpret_support
        End Sub


    End Structure
End Module
End Namespace
