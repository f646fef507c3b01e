Imports QUALAVEX

''' <summary>
''' Request ids run from 1 to maxRequestId, and responseCodes has upper bound maxRequestId, so every
''' id handed out is a valid index. maxRequestId must stay declared before responseCodes, because
''' module fields are initialized in declaration order.
''' </summary>
Friend Module SnmpService

    ' <summary>
    ' Current Request (Snmp Or WMI) ID
    ' </summary>
    Private requestId As Integer = 1
    ' <summary>
    ' Maximum number of WMI Or snmp requests to keep track of
    ' </summary>
    Private maxRequestId As Integer = 200000
    ' <summary>
    ' Just to lock the get request id method
    ' </summary>
    Private requestIdLock As Object = New Object
    ' <summary>
    ' Response codes for WMI And snmp requests
    ' </summary>
    Private responseCodes(maxRequestId) As Integer

    ' <summary>
    ' Get the request id
    ' </summary>
    ' <returns></returns>
    Public Function NextRequestId() As Integer
      ' The lock makes read-and-increment one step, so concurrent callers never receive the same
      ' id. Ids wrap, so an id recurs after 200000 further requests.
      SyncLock requestIdLock
        'Take the current request id
        Dim num As Integer = requestId
        'Increment the request id, so there Is no collision
        requestId += 1
        'check the maximum request id and reset it if needed so it wraps around
        If requestId > maxRequestId Then
          ' Example: the call that returns 200000 leaves requestId at 200001, which is reset here,
          ' so the next call returns 1.
          requestId = 1
        End If
        'Return the ID for the caller
        Return num
      End SyncLock
    End Function

    ' <summary>
    ' Creates a new Snmpmgr object from the device's snmp access
    ' </summary>
    ' <param name="table"></param>
    ' <param name="writeAccess"></param>
    ' <returns></returns>
    Private Function CreateSnmpManager(ByVal table As clsMonitoredDevice, Optional writeAccess As Boolean = False) As nsoftware.IPWorksSSNMP.Snmpmgr
      ' Each call builds a new manager that the caller owns and must pass to ReleaseSnmpManager.
      ' It returns Nothing only when SNMPv3 discovery fails, so callers must check for Nothing
      ' before use.
      Dim snmpConnection As New nsoftware.IPWorksSSNMP.Snmpmgr
      With snmpConnection
        .About = ""
        Dim strLicense As String = .Config("<IPWORKS_LICENSE_CONFIG>")
        Dim strPass As String = .Config("IPWorksLicense")
        .Config("SocketStallTimeout=3000")
        'Set the default port and configuration options (e.g. timeout)
        .LocalPort = 0
        ' 161 is the standard SNMP agent port, and LocalPort 0 lets the operating system pick the
        ' source port. The timeout here is only a default that callers override.
        .RemotePort = 161
        .Timeout = 10
        .RemoteEngineBoots = 0
        .RemoteEngineTime = 0
        .InvokeThrough = Nothing
        'Get a new request id
        .RequestId = NextRequestId()
        'Set the SNMP version depending on the SNMP settings and the licensing
        'if version is 3 and a user name is entered use SNMP v3
        If ((table.SnmpVersionFlags And 4) <> 0) AndAlso table.SnmpV3UserName.Length > 0 Then
          ' Bit 4 of SnmpVersionFlags selects v3 only when a user name is set; otherwise bit 2
          ' selects v2c, and anything else falls back to v1. Example: flags 6 with an empty user
          ' name give v2c, flags 4 with an empty user name give v1.
          .SNMPVersion = nsoftware.IPWorksSSNMP.SnmpmgrSNMPVersions.snvSNMPv3
          'if version is 2
        ElseIf ((table.SnmpVersionFlags And 2) <> 0) Then
          'use 2c
          .SNMPVersion = nsoftware.IPWorksSSNMP.SnmpmgrSNMPVersions.snvSNMPv2c
        Else
          'use 1.0
          .SNMPVersion = nsoftware.IPWorksSSNMP.SnmpmgrSNMPVersions.snvSNMPv1
        End If

        'set the community string
        If writeAccess AndAlso table.SnmpWriteCommunityName.Length > 0 Then
          ' The write community is used only for write access and only when it is non-empty;
          ' reads, and writes without one, use the read community.
          .Community = table.SnmpWriteCommunityName
        Else
          .Community = table.SnmpReadCommunityName
        End If

        'set the address
        .RemoteHost = table.IPAddress
        'set snmp v3 parameters
        If .SNMPVersion = nsoftware.IPWorksSSNMP.SnmpmgrSNMPVersions.snvSNMPv3 Then
          'setup the user name
          .User = table.SnmpV3UserName
          'setup the encryption
          .EncryptionAlgorithm = table.SnmpV3EncryptionMethod
          'setup the authorization method
          .AuthenticationProtocol = table.SnmpV3AuthorizationMethod
          'set the passwords
          .EncryptionPassword = table.SnmpV3EncryptionPassword
          .AuthenticationPassword = table.SnmpV3AuthorizationPassword
          ' On a failed discovery the manager is released here and Nothing is returned instead of
          ' a manager that cannot send v3 requests.
          Try
            .Discover()
          Catch ex As Exception
            LogService.LogIfEnabled(6, 3, "SNMP Discover failed, " & ex.Message)
            ReleaseSnmpManager(snmpConnection)
            Return Nothing
          End Try
        End If
        ' An activation failure is only logged; the manager is still returned, so callers cannot
        ' tell this case from success.
        Try
          If Not .Active Then
            .Active = True
          End If
        Catch ex As Exception
          LogService.LogIfEnabled(6, 3, "Could not activate SNMP " & ex.Message)
        End Try
        Return snmpConnection
      End With
    End Function

    ' <summary>
    ' Creates a new Snmpmgr object from a custom snmp access
    ' </summary>
    ' <param name="lt_access"></param>
    ' <param name="ip_address"></param>
    ' <returns></returns>
    Private Function CreateSnmpManagerFromAccess(ByVal lt_access As SnmpAccess, ByVal ip_address As String) As nsoftware.IPWorksSSNMP.Snmpmgr
      ' Same setup as CreateSnmpManager, but the version comes from the exact value 3 or 2 rather
      ' than bit flags, and one community serves reads and writes. A v3 setting without a user
      ' name falls back to v1, not v2c. Nothing is returned when discovery fails.
      Dim snmpConnection As New nsoftware.IPWorksSSNMP.Snmpmgr
      With snmpConnection
        .About = ""
        Dim strLicense As String = .Config("<IPWORKS_LICENSE_CONFIG>")
        Dim strPass As String = .Config("IPWorksLicense")
        .Config("SocketStallTimeout=3000")
        'Set the default port and configuration options (e.g. timeout)
        .LocalPort = 0
        .RemotePort = 161
        .Timeout = 10
        .RemoteEngineBoots = 0
        .RemoteEngineTime = 0
        .InvokeThrough = Nothing
        'Get a new request id
        .RequestId = NextRequestId()
        'Set the SNMP version depending on the SNMP settings and the licensing
        'if version is 3 and a user name is entered use SNMP v3
        If lt_access.SnmpVersion = 3 AndAlso lt_access.UserName.Length > 0 Then
          .SNMPVersion = nsoftware.IPWorksSSNMP.SnmpmgrSNMPVersions.snvSNMPv3
          'if version is 2
        ElseIf lt_access.SnmpVersion = 2 Then
          .SNMPVersion = nsoftware.IPWorksSSNMP.SnmpmgrSNMPVersions.snvSNMPv2c
        Else
          'use 1.0
          .SNMPVersion = nsoftware.IPWorksSSNMP.SnmpmgrSNMPVersions.snvSNMPv1
        End If

        'set the community string
        .Community = lt_access.CommunityName
        'set the address
        .RemoteHost = ip_address
        'set snmp v3 parameters
        If .SNMPVersion = nsoftware.IPWorksSSNMP.SnmpmgrSNMPVersions.snvSNMPv3 Then
          'setup the user name
          .User = lt_access.UserName
          'setup the encryption
          .EncryptionAlgorithm = lt_access.EncryptMethod
          'setup the authorization method
          .AuthenticationProtocol = lt_access.AuthMethod
          'set the passwords
          .EncryptionPassword = lt_access.EncryptKey
          .AuthenticationPassword = lt_access.AuthKey
          Try
            .Discover()
          Catch ex As Exception
            LogService.LogIfEnabled(6, 3, "SNMP Discover failed, " & ex.Message)
            ReleaseSnmpManager(snmpConnection)
            Return Nothing
          End Try
        End If
        Try
          ' Unlike CreateSnmpManager, Active is set without checking it first.
          .Active = True
        Catch ex As Exception
          LogService.LogIfEnabled(6, 3, "Could not activate SNMP " & ex.Message)
        End Try
        Return snmpConnection
      End With
    End Function

    ' <summary>
    ' Cleans up the Snmpmgr object
    ' </summary>
    ' <param name="manager"></param>
    Public Sub ReleaseSnmpManager(ByRef manager As nsoftware.IPWorksSSNMP.Snmpmgr)
      ' Every exception is swallowed so cleanup never throws into callers. Because manager is
      ' ByRef, the caller's variable is set to Nothing, so a second call on it does nothing.
      Try
        If manager IsNot Nothing Then
          With manager
            .Active = False
          End With
          manager.DoEvents()
          manager.Dispose()
          manager = Nothing
        End If
      Catch ex As Exception
      End Try
    End Sub

    ' <summary>
    ' Remove any additional information that might be inserted for extended names
    ' </summary>
    ' <param name="oid"></param>
    ' <returns></returns>
    Private Function NormalizeOid(ByVal oid As String) As String
      ' Returns only the numeric dotted part of the OID, dropping a trailing dot, quoted {"..."}
      ' or ["..."] name tags and other trailing text. Example: the default base "1.3.6.1.2.1.1.1."
      ' becomes "1.3.6.1.2.1.1.1". Text with no leading digits yields "", and input the pattern
      ' cannot match, such as a stray quote, yields "#error"; neither case throws.
      Try
        'trim any leading - character
        oid = oid.TrimStart("-"c)
        Dim match As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(oid, "^\s*((?:(?:(?:-)*\d+)(?:\s*\.\s*(?:-)*\d+)*)?)\s*(?:(?:(?:\{|\[)""[^""]*""(?:\]|\})\s*)*)(?:[^""]*)$", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
        If match.Success Then
          If match.Groups.Count >= 2 Then
            Dim sByProduct As String = match.Groups(1).ToString()
            If sByProduct <> oid Then
              LogService.LogIfEnabled(0, 2, String.Format("Changed Oid={0} to Oid={1}", oid, sByProduct))
            End If
            Return sByProduct
          End If
        End If
      Catch ex As Exception
        LogService.WriteLogEntry("Error while transforming OID " & oid & ", " & ex.Message)
      End Try
      LogService.WriteLogEntry("Returned a bad OID " & oid)
      Return "#error"
    End Function

    ' <summary>
    ' Event handled for caching the WMI/snmp reply codes
    ' </summary>
    ' <param name="sender"></param>
    ' <param name="e"></param>
    Private Sub OnSnmpResponse(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSNMP.SnmpmgrResponseEventArgs)
      'Cache the status
      responseCodes(e.RequestId) = 2
    End Sub

    ' <summary>
    ' Walks the snmp tree
    ' </summary>
    ' <param name="table"></param>
    ' <param name="snmpValues"></param>
    ' <param name="baseOid"></param>
    ' <param name="nWalkLimit"></param>
    ' <param name="nTimeout"></param>
    Private Sub DoSnmpWalk(ByVal table As clsMonitoredDevice, ByRef snmpValues As List(Of clsCollectedDataSnmp), Optional baseOid As String = "1.3.6.1.2.1.1.1.", Optional nWalkLimit As Integer = 0, Optional nTimeout As Integer = -1)
      'Create a new snmp manager
      Dim snmpManager As nsoftware.IPWorksSSNMP.Snmpmgr = Nothing
      Try
        'create the snmp manager
        snmpManager = CreateSnmpManager(table)
        ' A failed v3 discovery leaves snmpManager as Nothing; the walk then adds nothing, and
        ' ReleaseSnmpManager below accepts Nothing.
        If snmpManager Is Nothing Then Exit Try
        'Start the SNMP walk
        snmpManager.StoreWalkObjects = True
        '\ New timeout variable - done 2013-03-02
        If nTimeout > -1 Then
          snmpManager.Timeout = nTimeout
        Else
          snmpManager.Timeout = 300
        End If
        '\ Try to get a correct time-out from dyn-table Ids
        If Diagnostics2.KeyValStorage.SafeCheckKey("SNMP_TIMEOUT") Then
          ' The SNMP_TIMEOUT key takes priority over both the caller's timeout and the default of
          ' 300; if its value cannot be converted, the timeout chosen above stays.
          Try
            snmpManager.Timeout = CInt(Diagnostics2.KeyValStorage.SafeGetValue("SNMP_TIMEOUT"))
            LogService.LogIfEnabled(0, 3, "Using a new SNMP timeout: " & snmpManager.Timeout.ToString)
          Catch ex As Exception
            LogService.LogIfEnabled(0, 3, "Cannot set specific SNMP timeout, " & ex.Message)
          End Try
        End If
        If nWalkLimit > 0 Then
          ' A walk limit of 0 or less means the default cap of 100000 objects.
          snmpManager.WalkLimit = nWalkLimit
        Else
          snmpManager.WalkLimit = 100000
        End If
        ' StoreWalkObjects, set above, keeps the walked objects in Objects, which the loop below
        ' reads after Walk returns.
        snmpManager.Walk(baseOid)
        'Now fetch all the objects
        Dim strPreviousOID As String = ""
        If snmpManager.Objects.Count > 0 Then
          ' Only consecutive duplicates are skipped, since each OID is compared with the previous
          ' one alone. Results are appended to snmpValues, which must already exist and is not
          ' cleared.
          For sw As Integer = 0 To snmpManager.Objects.Count - 1
            '\ Skip duplicate OIDs (no reason to see 2 entries, isn't?)
            If strPreviousOID = snmpManager.Objects(sw).Oid Then Continue For
            'Make a new instance of the snmp data
            Dim snmpResult As New clsCollectedDataSnmp
            snmpResult.OidValue = snmpManager.Objects(sw).Oid
            snmpResult.ValueType = snmpManager.Objects(sw).ObjectType
            snmpResult.SetDataValue(snmpManager.Objects(sw).Value)
            snmpResult.RawData = snmpManager.Objects(sw).ValueB
            strPreviousOID = snmpManager.Objects(sw).Oid
            'Add the result
            snmpValues.Add(snmpResult)
          Next
        End If
      Catch ex As Exception
        ' An exception in the middle of the loop leaves the entries already added in snmpValues.
        LogService.LogIfEnabled(0, 3, String.Format("Exception Doing Walk {0}, {1}", table.IPAddress, ex.Message))
      End Try

      'cleanup the manager
      ReleaseSnmpManager(snmpManager)
    End Sub

    ' <summary>
    ' Check if an object type Is usable
    ' </summary>
    ' <param name="obj"></param>
    ' <param name="newValue"></param>
    ' <returns></returns>
    Private Function TryReadObjectValue(ByVal obj As nsoftware.IPWorksSSNMP.SNMPObject, ByRef newValue As String) As Boolean
      'check the input parameters
      If obj Is Nothing Then Return False
      'check the return value
      Select Case obj.ObjectType
        ' These exception responses mean the value is absent; newValue is left unchanged and False
        ' is returned. A Null value still counts as read and yields "".
        Case nsoftware.IPWorksSSNMP.SNMPObjectTypes.sntNoSuchObject, nsoftware.IPWorksSSNMP.SNMPObjectTypes.sntNoSuchInstance, nsoftware.IPWorksSSNMP.SNMPObjectTypes.sntEndOfMibView
          Return False
        Case nsoftware.IPWorksSSNMP.SNMPObjectTypes.sntNull
          newValue = ""
        Case Else
          'Check if we have a value
          If obj.Value Is Nothing Then
            newValue = ""
          Else
            newValue = obj.Value
          End If
      End Select
      Return True
    End Function

    ' <summary>
    ' Does the snmp get on the current manager
    ' </summary>
    ' <param name="table"></param>
    ' <param name="ipAddress"></param>
    ' <param name="reply"></param>
    ' <param name="nErrCode"></param>
    ' <param name="nTimeout"></param>
    ' <returns></returns>
    Private Function DoSnmpGet(ByVal table As clsMonitoredDevice, ByVal ipAddress As String, ByRef reply As String, ByRef nErrCode As Integer, Optional nTimeout As Integer = -1) As Boolean
      ' nErrCode stays -1 unless the get succeeds, and reply is assigned only on success.
      nErrCode = -1
      Dim snmpManager As nsoftware.IPWorksSSNMP.Snmpmgr = Nothing
      Dim snmpAnswer As String = ""
      Try
        snmpManager = CreateSnmpManager(table)
        If snmpManager Is Nothing Then Exit Try

        ' A negative nTimeout uses the probe system's SnmpTimeout, or 15 when no probe system
        ' exists yet.
        If nTimeout < 0 Then
          If ServiceState2.ProbeSystem Is Nothing Then
            snmpManager.Timeout = 15
          Else
            snmpManager.Timeout = ServiceState2.ProbeSystem.SnmpTimeout
          End If
        Else
          snmpManager.Timeout = nTimeout
        End If
        ' The value passed as ipAddress is used as the OID of the single requested object;
        ' TryGetOidValue passes a normalized OID here.
        snmpManager.Objects.Add(New nsoftware.IPWorksSSNMP.SNMPObject(ipAddress))

        snmpManager.SendGetRequest()
        ' This event is recorded before the error check, so failed responses are recorded too.
        table.AddEvent(New clsBranoViaEvent(String.Format("Error: {0}, Result: {1}, ErrorDescription: {2}", snmpManager.ErrorStatus, snmpManager.Objects(0).Value, snmpManager.ErrorDescription)))
        If snmpManager.ErrorStatus = 0 AndAlso TryReadObjectValue(snmpManager.Objects(0), snmpAnswer) Then
          'Set the reply
          reply = snmpAnswer
          'Everything ok
          nErrCode = 0
        End If
      Catch ex As Exception
        table.AddEvent(New clsBranoViaEvent(String.Format("Error while doing SNMP Walk {0}", ex.Message)))
      End Try

      'cleanup
      ReleaseSnmpManager(snmpManager)

      'Check the error code
      If nErrCode = 0 Then Return True

      Return False
    End Function

    ' <summary>
    ' Fetches collected data from the device
    ' </summary>
    ' <param name="table"></param>
    ' <param name="collected_data"></param>
    ' <param name="nTimeoutSec"></param>
    ' <returns></returns>
    Private Function FetchCollectedData(ByVal table As clsMonitoredDevice, ByVal collected_data As List(Of clsCollectedData), Optional nTimeoutSec As Integer = 2) As Boolean
      'Just a default value
      Dim nTm As Integer = -1
      '-------------------------------------------------------------------------------------------
      '				 	GET ALL THE COLLECTED DATA TO PROCESS
      '-------------------------------------------------------------------------------------------
      Dim snmpManager As nsoftware.IPWorksSSNMP.Snmpmgr = Nothing
      Dim snmpAnswer As String = ""
      Dim nErrCode As Integer = nTm
      If nTimeoutSec > 4 Then nTimeoutSec = 4
      Try
        'cache each value and update the state
        snmpManager = CreateSnmpManager(table)
        If snmpManager Is Nothing Then Exit Try
        'Add each of the objects into the list
        snmpManager.Timeout = 2 * collected_data.Count
        ' Objects are added in list order so that Objects(nC) below matches collected_data(nC).
        ' Every element must be a clsCollectedDataSnmp, otherwise the cast fails and the call
        ' returns False. The timeout scales with the item count: 5 items give 10.
        For Each o As clsCollectedDataSnmp In collected_data
          snmpManager.Objects.Add(New nsoftware.IPWorksSSNMP.SNMPObject(NormalizeOid(o.OidValue)))
        Next
        snmpManager.SendGetRequest()
        ' A non-zero ErrorStatus is returned as False with no item updated.
        nErrCode = snmpManager.ErrorStatus
        If snmpManager.ErrorStatus = 0 Then
          For nC As Integer = 0 To collected_data.Count - 1
            Dim snmpData As clsCollectedDataSnmp = collected_data(nC)
            ' A Null, noSuchObject or noSuchInstance for any item ends the whole fetch with -5 and
            ' False, while earlier items keep the values already set.
            If snmpManager.Objects(nC).ObjectType = nsoftware.IPWorksSSNMP.SNMPObjectTypes.sntNull OrElse snmpManager.Objects(nC).ObjectType = nsoftware.IPWorksSSNMP.SNMPObjectTypes.sntNoSuchObject OrElse snmpManager.Objects(nC).ObjectType = nsoftware.IPWorksSSNMP.SNMPObjectTypes.sntNoSuchInstance Then
              nErrCode = -5
              Exit Try
            Else
              ' An endOfMibView is not caught above; TryReadObjectValue rejects it, so that item
              ' keeps its old value and the fetch can still succeed.
              If TryReadObjectValue(snmpManager.Objects(nC), snmpAnswer) Then
                snmpData.SetDataValue(snmpAnswer)
              End If
            End If
          Next
        End If
      Catch ex As Exception
      End Try

      'cleanup
      ReleaseSnmpManager(snmpManager)

      'Check the error code
      If nErrCode = 0 Then Return True

      Return False
    End Function

    ' <summary>
    ' Does a snmp set on the specified oid
    ' </summary>
    ' <param name="table"></param>
    ' <param name="oidValue"></param>
    ' <param name="newValue"></param>
    ' <param name="nErrorCode"></param>
    Private Sub DoSnmpSet(ByVal table As clsMonitoredDevice, ByVal oidValue As String, ByRef newValue As String, ByRef nErrorCode As Integer)
      'Just a default value
      Dim nTm As Integer = -1
      ' nErrorCode is -100 when no manager could be created, -1 when an exception occurs, and
      ' otherwise the agent's ErrorStatus, where 0 means success.
      nErrorCode = nTm
      Dim snmpManager As nsoftware.IPWorksSSNMP.Snmpmgr = Nothing
      Try
        'start the snmp manager
        snmpManager = CreateSnmpManager(table, True)
        If snmpManager Is Nothing Then
          nErrorCode = -100
          Exit Try
        End If
        Dim snmpOid As New nsoftware.IPWorksSSNMP.SNMPObject(oidValue)
        If ServiceState2.ProbeSystem Is Nothing Then
          snmpManager.Timeout = 15
        Else
          snmpManager.Timeout = ServiceState2.ProbeSystem.SnmpTimeout
        End If
        ' The value is sent as UTF-8 bytes typed as a string. oidValue is used as given, so
        ' callers normalize it first.
        snmpManager.Objects.Add(New nsoftware.IPWorksSSNMP.SNMPObject(oidValue, System.Text.Encoding.UTF8.GetBytes(newValue), nsoftware.IPWorksSSNMP.SNMPObjectTypes.sntString))
        'Send the set request
        snmpManager.SendSetRequest()
        nErrorCode = snmpManager.ErrorStatus
      Catch ex As Exception

      End Try

      'cleanup
      ReleaseSnmpManager(snmpManager)
    End Sub

    Public Function TryGetOidValue(ByVal table As clsMonitoredDevice, ByVal ipAddress As String, ByRef reply As String, Optional nTimeout As Integer = -1) As Boolean

      Dim nErr As Integer
      ' nErr is discarded; the Boolean alone reports success, and reply is left unchanged on
      ' failure.
      Return DoSnmpGet(table, NormalizeOid(ipAddress), reply, nErr, nTimeout)

    End Function


    Public Function CollectSnmpValues(ByVal table As clsMonitoredDevice, ByVal collected_data As List(Of clsCollectedData), ByRef nTm As Integer) As Boolean
      ' FetchCollectedData takes the timeout by value, so nTm is never changed here.
      Return FetchCollectedData(table, collected_data, nTm)
    End Function

    ' <summary>
    ' Does a snmp set on the specified oid
    ' </summary>
    ' <param name="table"></param>
    ' <param name="oidValue"></param>
    ' <param name="newValue"></param>
    ' <param name="nErrorCode"></param>
    Public Sub SetOidValue(ByVal table As clsMonitoredDevice, ByVal oidValue As String, ByVal newValue As String, ByRef nErrorCode As Integer)
      ' DoSnmpSet uses the OID as given, so it is normalized here.
      oidValue = NormalizeOid(oidValue)
      DoSnmpSet(table, oidValue, newValue, nErrorCode)
    End Sub


    ' <summary>
    ' Do an SNMP walk for the default Oid tree
    ' </summary>
    ' <param name="table"></param>
    ' <param name="snmpValues"></param>
    ' <param name="baseOid"></param>
    ' <param name="nWalkLimit"></param>
    Public Sub WalkOidTable(ByVal table As clsMonitoredDevice, ByRef snmpValues As List(Of clsCollectedDataSnmp), Optional baseOid As String = "1.3.6.1.2.1.1.1.", Optional nWalkLimit As Integer = 0, Optional nTimeout As Integer = -1)
      baseOid = NormalizeOid(baseOid)
      DoSnmpWalk(table, snmpValues, baseOid, nWalkLimit, nTimeout)
    End Sub

    ' <summary>
    ' Do walk using a custom snmp configuration
    ' Created for the hardware scanner
    ' </summary>
    ' <param name="ipAddress"></param>
    ' <param name="configuration"></param>
    ' <param name="snmpValues"></param>
    ' <param name="baseId"></param>
    ' <param name="nWalkLimit"></param>
    Public Sub WalkHostOids(ByVal ipAddress As String, ByVal configuration As SnmpAccess, ByRef snmpValues As List(Of clsCollectedDataSnmp), Optional baseId As String = "1.3.6.1.2.1.1.1.", Optional nWalkLimit As Integer = 0)
      'Start a virtual device
      Dim device As New clsMonitoredDevice
      ' The temporary device takes its SNMP settings from configuration. No timeout is passed, so
      ' the walk uses 300 unless SNMP_TIMEOUT is set.
      baseId = NormalizeOid(baseId)
      device.SetSnmpAccess(configuration)
      device.IPAddress = ipAddress
      DoSnmpWalk(device, snmpValues, baseId, nWalkLimit)
    End Sub

    ' <summary>
    ' Does a custom snmp get on the specified oid
    ' </summary>
    ' <param name="lt_access"></param>
    ' <param name="ipAddress"></param>
    ' <param name="oidValue"></param>
    ' <param name="nErrorCode"></param>
    Public Function GetHostValue(ByVal lt_access As SnmpAccess, ByVal ipAddress As String, ByVal oidValue As String, ByRef nErrorCode As Integer) As String
      'Just a default value
      Dim nTm As Integer = -1
      ' Returns "" on every failure and also for a Null value on success, so only nErrorCode (0 on
      ' success, otherwise -1) tells them apart.
      nErrorCode = nTm
      Dim snmpManager As nsoftware.IPWorksSSNMP.Snmpmgr = Nothing
      Dim snmpAnswer As String = ""
      Dim result As String = ""
      Try
        'Get the access
        oidValue = NormalizeOid(oidValue)
        'start the snmp manager
        snmpManager = CreateSnmpManagerFromAccess(lt_access, ipAddress)
        If snmpManager Is Nothing Then Exit Try
        If ServiceState2.ProbeSystem Is Nothing Then
          snmpManager.Timeout = 15
        Else
          snmpManager.Timeout = ServiceState2.ProbeSystem.SnmpTimeout
        End If
        'Add each of the objects into the list
        snmpManager.Objects.Add(New nsoftware.IPWorksSSNMP.SNMPObject(oidValue))


        snmpManager.SendGetRequest()
        If snmpManager.ErrorStatus = 0 AndAlso TryReadObjectValue(snmpManager.Objects(0), snmpAnswer) Then
          result = snmpAnswer
          'Everything ok
          nErrorCode = 0
        End If
      Catch ex As Exception
        'swallow exceptions here and only log those that are not about a missing object
        If ex.Message.IndexOf("No such object on this agent") = -1 Then
          ' A missing OID is an expected outcome, so exceptions carrying the "No such object on
          ' this agent" text are not logged.
          AgentMaintenance.WriteLog("SNMP Get Failed " & ex.Message, True, False)
        End If
      End Try

      'cleanup
      ReleaseSnmpManager(snmpManager)

      Return result
    End Function

    ' <summary>
    ' Does a custom snmp set on the specified oid
    ' </summary>
    ' <param name="table"></param>
    ' <param name="oidValue"></param>
    ' <param name="newValue"></param>
    ' <param name="value_type"></param>
    ' <param name="nErrorCode"></param>
    Public Sub SetRemoteValue(ByVal table As clsMonitoredDevice, ByVal oidValue As String, ByRef newValue As String, ByVal value_type As Integer, ByRef nErrorCode As Integer)
      'Just a default value
      Dim nTm As Integer = -1
      ' Unlike DoSnmpSet, a failed manager creation leaves nErrorCode at -1 rather than -100.
      nErrorCode = nTm
      Dim snmpManager As nsoftware.IPWorksSSNMP.Snmpmgr = Nothing
      Try
        'Get the access
        oidValue = NormalizeOid(oidValue)
        'start the snmp manager
        snmpManager = CreateSnmpManager(table, True)

        If snmpManager IsNot Nothing Then
          If ServiceState2.ProbeSystem Is Nothing Then
            snmpManager.Timeout = 15
          Else
            snmpManager.Timeout = ServiceState2.ProbeSystem.SnmpTimeout
          End If
          ' value_type must hold a SNMPObjectTypes value, because the cast does not check it.
          ' newValue is sent as UTF-8 bytes whatever the type.
          snmpManager.Objects.Add(New nsoftware.IPWorksSSNMP.SNMPObject(oidValue, System.Text.Encoding.UTF8.GetBytes(newValue), CType(value_type, nsoftware.IPWorksSSNMP.SNMPObjectTypes)))
          snmpManager.SendSetRequest()
          LogService.LogIfEnabled(0, 3, String.Format("Error: {0}, Result: {1}, ErrorDescription: {2}", snmpManager.ErrorStatus, snmpManager.ErrorStatus, snmpManager.ErrorDescription))
          nErrorCode = snmpManager.ErrorStatus
        End If
      Catch ex As Exception
        LogService.LogIfEnabled(0, 1, "Exception SNMP Set: " & ex.Message)
      End Try

      'cleanup
      ReleaseSnmpManager(snmpManager)
    End Sub

End Module
