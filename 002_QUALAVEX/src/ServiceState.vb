''' <summary>
''' Each helper here takes the lock on the ServiceState2 collection it reads or changes, so callers
''' need not hold those locks themselves. Objects handed back are the live entries, and callers keep
''' using them after the lock is released. The syncs find a node's child elements by name
''' (XmlNode.Item, GetElementsByTagName) rather than by XPath, which would read a name that is a
''' number (as the hidden texts are here) as a number.
''' </summary>
Module ServiceState
    ''' <summary>
    ''' Returns the first device whose UniqueIdentifier equals deviceId, or Nothing when none
    ''' matches. If SyncMonitoredDevices has added a duplicate identifier, the earlier entry in list
    ''' order wins.
    ''' </summary>
    Public Function FindDeviceById(ByVal deviceId As Integer) As QUALAVEX.clsMonitoredDevice
        SyncLock ServiceState2.MonitoredDevices
            Return ServiceState2.MonitoredDevices.FirstOrDefault(Function(p) p.UniqueIdentifier = deviceId)
        End SyncLock
    End Function
    ''' <summary>
    ''' Sets TryPushRightNow on every device present when the lock is taken. Devices that
    ''' SyncMonitoredDevices adds later start with the flag at its default value.
    ''' </summary>
    Public Sub EnableImmediatePush()
        SyncLock ServiceState2.MonitoredDevices
            For Each cli As QUALAVEX.clsMonitoredDevice In ServiceState2.MonitoredDevices
                cli.TryPushRightNow = True
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Matching uses String.Compare, which is case-sensitive. A Nothing ipAddress compares equal to
    ''' a device whose IPAddress is Nothing, so such a device can be returned.
    ''' </summary>
    Public Function FindDeviceByIp(ByVal ipAddress As String) As QUALAVEX.clsMonitoredDevice
        SyncLock ServiceState2.MonitoredDevices
            Return ServiceState2.MonitoredDevices.FirstOrDefault(Function(p) String.Compare(ipAddress, p.IPAddress) = 0)
        End SyncLock
    End Function
    ''' <summary>
    ''' Same lookup rules as FindDeviceByIp. The MAC text must match exactly, including case and
    ''' separators, so "AA-BB" and "aa:bb" are different keys.
    ''' </summary>
    Public Function FindDeviceByMac(ByVal macAddress As String) As QUALAVEX.clsMonitoredDevice
        SyncLock ServiceState2.MonitoredDevices
            Return ServiceState2.MonitoredDevices.FirstOrDefault(Function(p) String.Compare(macAddress, p.MacAddress) = 0)
        End SyncLock
    End Function
    ''' <summary>
    ''' Appends under the ThreadList lock. The list then holds both ManagedThread workers and other
    ''' thread kinds, such as MonitorThread, which the helpers below tell apart by type.
    ''' </summary>
    Public Sub AddThread(ByVal thread As QUALAVEX.clsThreadBase)
        SyncLock ServiceState2.ThreadList
            ServiceState2.ThreadList.Add(thread)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Scans in list order and returns the first ManagedThread that is not paused and whose
    ''' Accepts(filter) is true. Entries of other thread types are skipped. Returns Nothing when no
    ''' worker qualifies.
    ''' </summary>
    Public Function FindFreeWorkerThread(ByVal filter As ManagedThread.PermissionFlags) As ManagedThread
        SyncLock ServiceState2.ThreadList
            For Each thd As QUALAVEX.clsThreadBase In ServiceState2.ThreadList
                If TypeOf (thd) Is ManagedThread Then
                    Dim worker As ManagedThread = DirectCast(thd, ManagedThread)
                    If (Not worker.IsPaused) Then
                        If worker.Accepts(filter) Then
                            Return worker
                        End If
                    End If
                End If
            Next
            Return Nothing
        End SyncLock
    End Function
    ''' <summary>
    ''' Counts ManagedThread entries that are not paused. Unlike FindFreeWorkerThread it applies no
    ''' permission filter, so a worker counted here may still be refused by FindFreeWorkerThread.
    ''' </summary>
    Public Function GetFreeWorkerThreadCount() As Integer
        SyncLock ServiceState2.ThreadList
            Dim count As Integer = 0
            For Each thd As QUALAVEX.clsThreadBase In ServiceState2.ThreadList
                ' Entries that are not ManagedThread are skipped before the cast, so the
                ' DirectCast below cannot fail.
                If Not TypeOf (thd) Is ManagedThread Then Continue For
                If DirectCast(thd, ManagedThread).IsPaused = False Then
                    count += 1
                End If
            Next
            Return count
        End SyncLock
    End Function
    ''' <summary>
    ''' Counts ManagedThread entries for which both IsPaused is true and State equals the given
    ''' task. Entries of other types are never counted.
    ''' </summary>
    Public Function GetBusyWorkerThreadCount(ByVal state As ManagedThread.WorkerTask) As Integer
        SyncLock ServiceState2.ThreadList
            Dim tdp As ManagedThread
            Dim count As Integer = 0
            For Each thd As QUALAVEX.clsThreadBase In ServiceState2.ThreadList
                If TypeOf (thd) Is ManagedThread Then
                    tdp = DirectCast(thd, ManagedThread)
                    If tdp.IsPaused Then
                        If tdp.State = state Then
                            count += 1
                        End If
                    End If
                End If
            Next
            Return count
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns True as soon as one ManagedThread reports IsPaused. It returns False when the list
    ''' is empty or holds no ManagedThread.
    ''' </summary>
    Public Function AnyWorkerThreadsActive() As Boolean
        SyncLock ServiceState2.ThreadList
            For Each thd As QUALAVEX.clsThreadBase In ServiceState2.ThreadList
                If TypeOf (thd) Is ManagedThread Then
                    If DirectCast(thd, ManagedThread).IsPaused Then Return True
                End If
            Next
            Return False
        End SyncLock
    End Function
    ''' <summary>
    ''' Counts every ManagedThread whatever its paused state or permissions. Other thread types are
    ''' excluded.
    ''' </summary>
    Public Function GetTotalWorkerCount() As Integer
        SyncLock ServiceState2.ThreadList
            Dim count As Integer = 0
            For Each thd As QUALAVEX.clsThreadBase In ServiceState2.ThreadList
                If TypeOf (thd) Is ManagedThread Then
                    count += 1
                End If
            Next
            Return count
        End SyncLock
    End Function
    ''' <summary>
    ''' Unlike FindFreeWorkerThread, paused workers are counted too.
    ''' </summary>
    Public Function GetTotalWorkerCount(ByVal filter As ManagedThread.PermissionFlags) As Integer
        ' Counts ManagedThread entries whose Accepts(filter) is true, so the result depends only
        ' on permissions.
        SyncLock ServiceState2.ThreadList
            Dim count As Integer = 0
            For Each thd As QUALAVEX.clsThreadBase In ServiceState2.ThreadList
                If TypeOf (thd) Is ManagedThread Then
                    If DirectCast(thd, ManagedThread).Accepts(filter) Then count += 1
                End If
            Next
            Return count
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns the largest ThreadID among ManagedThread entries. For example, IDs 3, 7 and 5 give
    ''' 7. The result is 0 when there are no workers or when every ID is 0 or below, so callers
    ''' cannot tell those two cases apart.
    ''' </summary>
    Public Function FindHighestWorkerThreadNumber() As Integer
        SyncLock ServiceState2.ThreadList
            Dim maxPriority As Integer = 0
            Dim td As QUALAVEX.clsThreadBase
            Dim tdp As ManagedThread
            For Each td In ServiceState2.ThreadList
                ' TryCast yields Nothing for non-ManagedThread entries, so they are skipped
                ' without raising an exception.
                tdp = TryCast(td, ManagedThread)
                If tdp IsNot Nothing Then
                    tdp = DirectCast(td, ManagedThread)
                    If tdp.ThreadID > maxPriority Then
                        maxPriority = tdp.ThreadID
                    Else
                        Continue For
                    End If
                End If
            Next
            Return maxPriority
        End SyncLock
    End Function
    Public Function GetDesiredNumberScanOnlyThreads() As Integer
        Dim limit As Integer = 10
        If limit > 25.0# Then
            limit = 25
        End If
        Return limit
    End Function
    ''' <summary>
    ''' Returns the first MonitorThread in list order, or Nothing when there is none. The entry
    ''' stays in ThreadList.
    ''' </summary>
    Public Function FindFirstMonitorThread() As MonitorThread
        SyncLock ServiceState2.ThreadList
            For Each thd As QUALAVEX.clsThreadBase In ServiceState2.ThreadList
                If TypeOf (thd) Is MonitorThread Then
                    Return DirectCast(thd, MonitorThread)
                End If
            Next
            Return Nothing
        End SyncLock
    End Function
    ''' <summary>
    ''' Copies ThreadList into a local list under the lock, then releases the lock before any thread
    ''' is signalled or stopped. The stop calls below therefore run without holding the ThreadList
    ''' lock.
    ''' </summary>
    Public Sub StopAllThreads()
        Dim threadsToStop As New List(Of QUALAVEX.clsThreadBase)
        SyncLock ServiceState2.ThreadList
            For Each thd As QUALAVEX.clsThreadBase In ServiceState2.ThreadList
                threadsToStop.Add(thd)
            Next
        End SyncLock
        ' First pass clears KeeepRunning on every thread, so all of them receive the stop signal
        ' before AttemptToStopThread is called on any one of them.
        For Each thd As QUALAVEX.clsThreadBase In threadsToStop
            LogService.WriteLogEntry(StringTable.GetString(119435) + thd.ThreadName)
            thd.KeeepRunning = False
        Next
        ' Second pass calls AttemptToStopThread on each snapshot entry in the same order. Threads
        ' added to ThreadList after the snapshot was taken are not touched.
        For Each thd As QUALAVEX.clsThreadBase In threadsToStop
            LogService.WriteLogEntry(StringTable.GetString(119479) + thd.ThreadName)
            thd.AttemptToStopThread()
        Next
        ' A final log entry is written once both passes have finished.
        LogService.WriteLogEntry(StringTable.GetString(119634))
    End Sub
    ''' <summary>
    ''' With fromLocalList False the lookup goes to the settings cache through
    ''' GetDetectionTemplatesByGuid. Otherwise it filters the DeviceMap collection kept by
    ''' SyncDetectionTemplates, matching both the GUID (case-sensitive) and the protocol type.
    ''' </summary>
    Public Function GetDetectionTemplates(ByVal fromLocalList As Boolean, ByVal protocolType As Integer, ByVal appliesToGuid As String) As List(Of QUALAVEX.clsDetectionTemplate)
        If (fromLocalList = False) Then
            Return GetDetectionTemplatesByGuid(protocolType, appliesToGuid)
        Else
            Dim templates As New List(Of QUALAVEX.clsDetectionTemplate)
            ' The lock is taken on DeviceMap.SyncRoot, the same object SyncDetectionTemplates
            ' locks, so a sync cannot change the map during this scan.
            SyncLock ServiceState2.DeviceMap.SyncRoot
                ' Any exception during the scan is swallowed and the templates gathered so far are
                ' returned. A failure can therefore produce a partial list with no log entry.
                Try
                    For Each dt As QUALAVEX.clsDetectionTemplate In ServiceState2.DeviceMap
                        If String.Compare(appliesToGuid, dt.AppliesToGuid) = 0 And dt.ProtocolType = protocolType Then
                            templates.Add(dt)
                        End If
                    Next
                Catch ex As Exception
                End Try
            End SyncLock
            Return templates
        End If
    End Function
    ''' <summary>
    ''' Reads the template Hashtable stored in GlobalSettings and keeps each entry whose
    ''' AppliesToGuid matches exactly. An empty list is returned when the cache entry is absent or
    ''' an exception occurs.
    ''' </summary>
    Public Function GetDetectionTemplatesByGuid(ByVal protocolType As Integer, ByVal appliesToGuid As String) As List(Of QUALAVEX.clsDetectionTemplate)
        Dim templates As New List(Of QUALAVEX.clsDetectionTemplate)
        Try
            If (Not QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheDetectionTemplates) Is Nothing) Then
                Dim ht As Hashtable = DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheDetectionTemplates), Hashtable)
                ' Keys are read as Integer. A key of another type makes the loop throw, and the
                ' Catch below then logs the message and returns whatever was collected before the
                ' failure.
                For Each key As Integer In ht.Keys
                    Dim dt As QUALAVEX.clsDetectionTemplate = DirectCast(ht(key), QUALAVEX.clsDetectionTemplate)
                    If (String.Compare(appliesToGuid, dt.AppliesToGuid) = 0) Then
                        templates.Add(dt)
                    End If
                Next
            End If
        Catch ex As Exception
            AgentMaintenance.WriteLog(StringTable.GetString(119617) + ex.Message, True, False)
        End Try

        Return templates
    End Function
    ''' <summary>
    ''' With fromLocalList False the template comes from the ID-keyed Hashtable in GlobalSettings.
    ''' Otherwise the SessionMap kept by SyncCollectionTemplates is scanned. Both paths return
    ''' Nothing when nothing matches.
    ''' </summary>
    Public Function FindCollectionTemplateById(ByVal fromLocalList As Boolean, ByVal templateId As Integer) As QUALAVEX.clsCollectionTemplate
        If (fromLocalList = False) Then
            If (Not QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheCollectionTemplatesIDs) Is Nothing) Then
                Dim ht As Hashtable = DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheCollectionTemplatesIDs), Hashtable)
                ' ContainsKey uses the boxed Integer templateId, so this finds only entries whose
                ' keys were stored as Integer.
                If (ht.ContainsKey(templateId)) Then
                    Return DirectCast(ht(templateId), QUALAVEX.clsCollectionTemplate)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            ' SessionMap is locked on the collection object itself, the same object
            ' SyncCollectionTemplates locks.
            SyncLock ServiceState2.SessionMap
                ' An exception during the scan is logged and the method falls through to return
                ' Nothing.
                Try
                    For Each ct As QUALAVEX.clsCollectionTemplate In ServiceState2.SessionMap
                        If ct.TemplateId = templateId Then Return ct
                    Next
                Catch ex As Exception
                    LogService.WriteLogEntry(StringTable.GetString(119581) + ex.Message)
                End Try
            End SyncLock
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same two sources as FindCollectionTemplateById, but the match is on CollectionGuid. The
    ''' cache path walks every entry in the Hashtable, and because Hashtable enumeration order is
    ''' unspecified, a duplicated GUID may return either template.
    ''' </summary>
    Public Function FindCollectionTemplateByGuid(ByVal fromLocalList As Boolean, ByVal collectionGuid As String) As QUALAVEX.clsCollectionTemplate
        If (fromLocalList = False) Then
            If (Not QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheCollectionTemplatesIDs) Is Nothing) Then
                Dim ht As Hashtable = DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheCollectionTemplatesIDs), Hashtable)
                For Each key As Object In ht.Keys
                    Dim template As QUALAVEX.clsCollectionTemplate = DirectCast(ht(key), QUALAVEX.clsCollectionTemplate)
                    ' String.Compare is case-sensitive, so a GUID that differs only in letter case
                    ' does not match.
                    If (String.Compare(collectionGuid, template.CollectionGuid) = 0) Then
                        Return template
                    End If
                Next
            End If
            Return Nothing
        Else
            SyncLock ServiceState2.SessionMap
                Try
                    For Each ct As QUALAVEX.clsCollectionTemplate In ServiceState2.SessionMap
                        If String.Compare(collectionGuid, ct.CollectionGuid) = 0 Then Return ct
                    Next
                Catch ex As Exception
                    LogService.WriteLogEntry(StringTable.GetString(119581) + ex.Message)
                End Try
            End SyncLock
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Mark-and-sweep merge of the XML device list into MonitoredDevices. Every device is first
    ''' marked missing, each node with a usable identifier creates or updates a device and marks it
    ''' present, and devices still marked missing are then removed. The settings are saved only
    ''' after the sweep.
    ''' </summary>
    Public Sub SyncMonitoredDevices(ByVal deviceNodes As Xml.XmlNodeList)
        Dim node, n1 As Xml.XmlNode
        Dim uid As Integer
        Dim dev As QUALAVEX.clsMonitoredDevice
        SyncLock ServiceState2.MonitoredDevices
            Try
                ' Marking runs before any node is read. If deviceNodes is Nothing, nothing is
                ' marked present again, and the sweep below empties MonitoredDevices.
                For Each cli As QUALAVEX.clsMonitoredDevice In ServiceState2.MonitoredDevices
                    cli.DoesExist = False
                Next
                If deviceNodes IsNot Nothing Then
                    For Each n In deviceNodes
                        node = DirectCast(n, Xml.XmlNode)
                        ' XmlNode.Item looks up a child element by name, so a node without that
                        ' child is skipped completely and is not marked present.
                        n1 = node.Item(StringTable.GetString(12482))
                        If n1 Is Nothing Then Continue For
                        ' A non-numeric identifier makes TryParse fail, and the node is skipped
                        ' with no log entry.
                        If Integer.TryParse(n1.InnerText, uid) Then
                            dev = Nothing
                            ' Existing devices are matched by identifier before any child values
                            ' are applied, so a device keeps its object identity across syncs.
                            For Each cli As QUALAVEX.clsMonitoredDevice In ServiceState2.MonitoredDevices
                                If cli.UniqueIdentifier = uid Then
                                    dev = cli
                                    Exit For
                                End If
                            Next
                            If dev Is Nothing Then
                                dev = New QUALAVEX.clsMonitoredDevice
                                dev.UniqueIdentifier = uid
                                ServiceState2.MonitoredDevices.Add(dev)
                            End If
                            ' The device is marked present before its fields are read. If a child
                            ' field throws later, the Catch skips the sweep and the save, so
                            ' devices still marked missing stay in the list.
                            dev.DoesExist = True
                            n1 = node.FirstChild
                            While n1 IsNot Nothing
                                ' Child names are lowercased before matching, so the expected
                                ' names must be lowercase. Children that match no case are
                                ' ignored.
                                Select Case n1.Name.ToLower
                                    Case StringTable.GetString(9152)
                                        ' CInt throws on non-numeric text. That exception aborts
                                        ' the whole sync through the Catch, unlike the TryParse
                                        ' fields below, which keep their current value on bad
                                        ' text.
                                        dev.UniqueIdentifier = CInt(n1.InnerText)
                                    Case StringTable.GetString(119603)
                                        dev.IPAddress = n1.InnerText
                                    Case StringTable.GetString(12355)
                                        dev.MacAddress = n1.InnerText
                                    Case StringTable.GetString(12373)
                                        ' Integer.TryParse writes its out argument even on
                                        ' failure, so MacAddressMethod becomes 0 when the text is
                                        ' not a number. The same holds for every TryParse field
                                        ' below.
                                        Integer.TryParse(n1.InnerText, dev.MacAddressMethod)
                                    Case StringTable.GetString(119593)
                                        dev.SnmpReadCommunityName = n1.InnerText
                                    Case StringTable.GetString(119590)
                                        dev.SnmpWriteCommunityName = n1.InnerText
                                    Case StringTable.GetString(119763)
                                        dev.SnmpDetectionTree = n1.InnerText
                                    ' Several names below share an empty case, so they are
                                    ' consumed without changing the device. Only a case with a
                                    ' statement under it assigns a value.
                                    Case StringTable.GetString(119752)
                                    Case StringTable.GetString(22771)
                                        dev.DisplayName = n1.InnerText
                                    Case StringTable.GetString(119751)
                                        dev.SystemDescription = n1.InnerText
                                    Case StringTable.GetString(119795)
                                    Case StringTable.GetString(119785)
                                    Case StringTable.GetString(119778)
                                    Case StringTable.GetString(119707)
                                    Case StringTable.GetString(119699)
                                    Case StringTable.GetString(119694)
                                    Case StringTable.GetString(119687)
                                    Case StringTable.GetString(119731)
                                    Case StringTable.GetString(119725)
                                    Case StringTable.GetString(119712)
                                    Case StringTable.GetString(119896)
                                    Case StringTable.GetString(119895)
                                    Case StringTable.GetString(119876)
                                    Case StringTable.GetString(119935)
                                    Case StringTable.GetString(119926)
                                    Case StringTable.GetString(60702)
                                    Case StringTable.GetString(119918)
                                    Case StringTable.GetString(119908)
                                    Case StringTable.GetString(119824)
                                    Case StringTable.GetString(119821)
                                    Case StringTable.GetString(119864)
                                        Integer.TryParse(n1.InnerText, dev.Alert)
                                    Case StringTable.GetString(119858)
                                    Case StringTable.GetString(119848)
                                    Case StringTable.GetString(119853)
                                    Case StringTable.GetString(119845)
                                    Case StringTable.GetString(120010)
                                        Integer.TryParse(n1.InnerText, dev.CollectionTemplate)
                                    ' These two names are literal lowercase strings compared
                                    ' against the lowercased child name.
                                    Case "netflowtrackingperiod"
                                        Integer.TryParse(n1.InnerText, dev.NetFlowTrackingPeriod)
                                    Case "netflowtrackingflags"
                                        Integer.TryParse(n1.InnerText, dev.NetFlowTrackingFlags)
                                    Case StringTable.GetString(120057)
                                        Integer.TryParse(n1.InnerText, dev.SnmpVersionFlags)
                                    Case StringTable.GetString(99927)
                                        dev.SnmpV3UserName = n1.InnerText
                                    Case StringTable.GetString(99953)
                                        Integer.TryParse(n1.InnerText, dev.SnmpV3AuthorizationMethod)
                                    Case StringTable.GetString(99906)
                                        dev.SnmpV3AuthorizationPassword = n1.InnerText
                                    Case StringTable.GetString(99942)
                                        dev.SnmpV3EncryptionPassword = n1.InnerText
                                    Case StringTable.GetString(99848)
                                        Integer.TryParse(n1.InnerText, dev.SnmpV3EncryptionMethod)
                                    Case StringTable.GetString(120042)
                                        dev.AccessName = n1.InnerText
                                    Case StringTable.GetString(120033)
                                        dev.AccessPasswordEncrypted = n1.InnerText
                                    ' Each matching child appends one address, growing the array
                                    ' by one. Two such children on a device with no addresses give
                                    ' a two-element array in document order.
                                    Case StringTable.GetString(103569)
                                        If (dev.AssociatedIPAddresses Is Nothing) Then
                                            dev.AssociatedIPAddresses = New String() {n1.InnerText}
                                        Else
                                            ' Array.Resize copies into a new array one element
                                            ' longer and replaces the field, keeping the existing
                                            ' entries before the new one.
                                            Array.Resize(dev.AssociatedIPAddresses, dev.AssociatedIPAddresses.Length + 1)
                                            dev.AssociatedIPAddresses(dev.AssociatedIPAddresses.Length - 1) = n1.InnerText
                                        End If
                                End Select
                                n1 = n1.NextSibling
                            End While
                        End If
                    Next
                End If
                ' Removing an item inside For Each would invalidate the enumerator. Each pass
                ' therefore removes at most one missing device and restarts, stopping on the first
                ' pass that removes nothing. With devices A, B and C where B is missing, the first
                ' pass removes B and the second finds nothing.
                Dim removed As Boolean = False
                While True
                    removed = False
                    For Each cli As QUALAVEX.clsMonitoredDevice In ServiceState2.MonitoredDevices
                        If (Not cli.DoesExist) Then
                            ServiceState2.MonitoredDevices.Remove(cli)
                            removed = True
                            Exit For
                        End If
                    Next
                    If removed = False Then Exit While
                End While
                ' Settings are saved only when the whole merge and sweep succeed. Any exception
                ' before this point skips the save.
                QUALAVEX.clsLocalSettings.SaveSettings(64)
            Catch ex As Exception
                ' Exceptions are logged at level 1 and not rethrown, so callers cannot tell a
                ' failed sync from a successful one.
                LogService.LogIfEnabled(0, 1, StringTable.GetString(119952) + ex.Message)
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Merges known devices by identifier, either updating existing entries or adding new ones.
    ''' Entries absent from the XML are never removed here, so KnownDevices only grows.
    ''' </summary>
    Public Sub SyncKnownDevices(ByVal deviceNodes As Xml.XmlNodeList)
        SyncLock ServiceState2.KnownDevices
            Dim node, n1 As Xml.XmlNode
            Dim uid As Integer
            Dim dev As QUALAVEX.clsKnownDevice
            Try
                ' A Nothing deviceNodes makes For Each throw, and the Catch logs it. Nodes without
                ' the identifier child are skipped.
                For Each n As Xml.XmlNode In deviceNodes
                    node = n
                    n1 = node.Item(StringTable.GetString(119989))
                    If n1 Is Nothing Then Continue For
                    ' CInt throws on non-numeric identifier text. That stops processing of the
                    ' remaining nodes, but entries already updated keep their new values.
                    uid = CInt(n1.InnerText)
                    dev = Nothing
                    For Each cli As QUALAVEX.clsKnownDevice In ServiceState2.KnownDevices
                        If cli.UniqueId = uid Then
                            dev = cli
                            Exit For
                        End If
                    Next
                    If (dev Is Nothing) Then
                        dev = New QUALAVEX.clsKnownDevice
                        dev.UniqueId = uid
                        ServiceState2.KnownDevices.Add(dev)
                    End If
                    n1 = node.FirstChild
                    While n1 IsNot Nothing
                        ' Child names are lowercased before matching. CInt in the
                        ' default-collection case throws on bad text and aborts the rest of the
                        ' sync, just like the identifier.
                        Select Case n1.Name.ToLower
                            Case StringTable.GetString(31693)
                                dev.UniqueId = CInt(n1.InnerText)
                            Case StringTable.GetString(119976)
                                dev.DeviceName = n1.InnerText
                            Case StringTable.GetString(119975)
                                dev.KnowledgeCodes = n1.InnerText
                            Case StringTable.GetString(120150)
                                dev.DefaultCollection = CInt(n1.InnerText)
                            Case StringTable.GetString(120132)
                                dev.ParentGUID = n1.InnerText
                            Case StringTable.GetString(120179)
                                dev.GUID = n1.InnerText
                        End Select
                        n1 = n1.NextSibling
                    End While
                Next
            Catch ex As Exception
                LogService.LogIfEnabled(0, 1, StringTable.GetString(120180) + ex.Message)
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' With fromLocalList False the lookup goes to the Hashtable cache in GlobalSettings. Otherwise
    ''' it scans KnownDevices under its lock and returns the first entry whose UniqueId matches, or
    ''' Nothing.
    ''' </summary>
    Public Function FindKnownDeviceById(ByVal fromLocalList As Boolean, ByVal deviceId As Integer) As QUALAVEX.clsKnownDevice
        If fromLocalList = False Then
            Return LookupKnownDeviceById(deviceId)
        Else
            Dim dt As QUALAVEX.clsKnownDevice = Nothing
            SyncLock ServiceState2.KnownDevices
                For Each kd As QUALAVEX.clsKnownDevice In ServiceState2.KnownDevices
                    If kd.UniqueId = deviceId Then
                        dt = kd
                        Exit For
                    End If
                Next
            End SyncLock
            Return dt
        End If
    End Function
    ''' <summary>
    ''' Returns the cached device for deviceId, or Nothing when the cache setting is absent or has
    ''' no such key. The key must be a boxed Integer for ContainsKey to find it.
    ''' </summary>
    Public Function LookupKnownDeviceById(ByVal deviceId As Integer) As QUALAVEX.clsKnownDevice
        If (QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheKnownDevices) IsNot Nothing) Then
            Dim ht As Hashtable = DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheKnownDevices), Hashtable)
            If (ht.ContainsKey(deviceId)) Then
                Return DirectCast(ht(deviceId), QUALAVEX.clsKnownDevice)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same two sources as FindKnownDeviceById, matched by GUID with case-sensitive String.Compare.
    ''' A Nothing GUID matches a device whose GUID is also Nothing.
    ''' </summary>
    Public Function FindKnownDeviceByGuid(ByVal fromLocalList As Boolean, ByVal deviceGuid As String) As QUALAVEX.clsKnownDevice
        If fromLocalList = False Then
            Return LookupKnownDeviceByGuid(deviceGuid)
        Else
            Dim dt As QUALAVEX.clsKnownDevice = Nothing
            SyncLock ServiceState2.KnownDevices
                For Each kd As QUALAVEX.clsKnownDevice In ServiceState2.KnownDevices
                    If String.Compare(kd.GUID, deviceGuid) = 0 Then
                        dt = kd
                        Exit For
                    End If
                Next
            End SyncLock
            Return dt
        End If
    End Function
    ''' <summary>
    ''' Walks every cache entry and returns the first whose GUID matches. Keys are read as Integer,
    ''' and a key of another type throws, because this method has no Try.
    ''' </summary>
    Public Function LookupKnownDeviceByGuid(ByVal deviceGuid As String) As QUALAVEX.clsKnownDevice
        If (QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheKnownDevices) IsNot Nothing) Then
            Dim ht As Hashtable = DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.CacheKnownDevices), Hashtable)
            For Each key As Integer In ht.Keys
                Dim dev As QUALAVEX.clsKnownDevice = DirectCast(ht(key), QUALAVEX.clsKnownDevice)
                If String.Compare(dev.GUID, deviceGuid) = 0 Then
                    Return dev
                End If
            Next
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Same mark-and-sweep as SyncMonitoredDevices, applied to DeviceMap. Templates are found by
    ''' identifier through FindObject and added under their TemplateId. Those not mentioned in the
    ''' XML are removed at the end.
    ''' </summary>
    Public Sub SyncDetectionTemplates(ByVal templateNodes As Xml.XmlNodeList)
        SyncLock ServiceState2.DeviceMap.SyncRoot
            Dim node, n1, n2 As Xml.XmlNode
            Dim uid As Integer
            Dim dt As QUALAVEX.clsDetectionTemplateRequirement
            Dim dtp As QUALAVEX.clsDetectionTemplate
            Try
                ' Every template is marked invalid first, and only templates whose node has an
                ' identifier child are marked valid again.
                For Each ddt As QUALAVEX.clsDetectionTemplate In ServiceState2.DeviceMap
                    ddt.TemplateValid = False
                Next
                For Each n As Xml.XmlNode In templateNodes
                    node = n
                    n1 = node.Item(StringTable.GetString(119989))
                    If n1 IsNot Nothing Then
                        ' CInt throws on non-numeric identifier text. The Catch then skips the
                        ' sweep, so templates already marked invalid stay in the map.
                        uid = CInt(n1.InnerText)
                        dtp = DirectCast(ServiceState2.DeviceMap.FindObject(uid), QUALAVEX.clsDetectionTemplate)
                        If dtp Is Nothing Then
                            dtp = New QUALAVEX.clsDetectionTemplate(uid)
                            ServiceState2.DeviceMap.AddObject(dtp, dtp.TemplateId)
                        End If
                        dtp.TemplateValid = True
                        n1 = node.FirstChild
                        While n1 IsNot Nothing
                            ' Unlike the other syncs, child names here are matched without
                            ' lowercasing, so the letter case of each name must match exactly.
                            Select Case n1.Name
                                ' The identifier child is consumed by an empty case so that it
                                ' does not reach Case Else and get logged as unknown.
                                Case StringTable.GetString(119989)
                                Case StringTable.GetString(120081)
                                    Integer.TryParse(n1.InnerText, dtp.ProtocolType)
                                Case StringTable.GetString(120066)
                                    dtp.AppliesToGuid = n1.InnerText
                                Case StringTable.GetString(120124)
                                    dtp.ResultsInGuid = n1.InnerText
                                Case StringTable.GetString(120110)
                                    dtp.TemplateName = n1.InnerText
                                Case StringTable.GetString(120283)
                                    Integer.TryParse(n1.InnerText, dtp.DeviceType)
                                Case StringTable.GetString(120277)
                                    dtp.NewManufacturer = n1.InnerText
                                Case StringTable.GetString(120268)
                                    dtp.NewModel = n1.InnerText
                                Case StringTable.GetString(120261)
                                    ' GetElementsByTagName searches all descendants, not only
                                    ' direct children, so a matching element nested deeper is also
                                    ' read as a requirement.
                                    Dim nodeList As Xml.XmlNodeList = DirectCast(n1, Xml.XmlElement).GetElementsByTagName(StringTable.GetString(14033))
                                    If (nodeList IsNot Nothing) Then
                                        Dim newList As New List(Of QUALAVEX.clsDetectionTemplateRequirement)
                                        For Each req As Xml.XmlNode In nodeList
                                            ' Each requirement starts from a fresh object. Any
                                            ' field missing from its XML keeps the default the
                                            ' constructor gives it.
                                            dt = New QUALAVEX.clsDetectionTemplateRequirement(0)
                                            n2 = req.FirstChild
                                            While n2 IsNot Nothing
                                                Select Case n2.Name
                                                    Case StringTable.GetString(119989)
                                                        Integer.TryParse(n2.InnerText, dt.UniqueId)
                                                    Case StringTable.GetString(120296)
                                                        Integer.TryParse(n2.InnerText, dt.RuleNumber)
                                                    Case StringTable.GetString(120295)
                                                        dt.RequirementName = n2.InnerText
                                                    Case StringTable.GetString(120220)
                                                        Integer.TryParse(n2.InnerText, dt.RuleCode)
                                                    Case StringTable.GetString(120213)
                                                        dt.RuleArg1 = n2.InnerText
                                                    Case StringTable.GetString(120206)
                                                        dt.RuleArg2 = n2.InnerText
                                                    Case StringTable.GetString(120195)
                                                        dt.RuleArg3 = n2.InnerText
                                                    Case StringTable.GetString(120196)
                                                        dt.RuleArg4 = n2.InnerText
                                                End Select
                                                n2 = n2.NextSibling
                                            End While
                                            newList.Add(dt)
                                        Next
                                        ' The rebuilt list is passed to the template in one call,
                                        ' and only when the requirement container element is
                                        ' present. Templates whose XML lacks that element keep
                                        ' their current requirements.
                                        dtp.SynchornizeTemplateRequirementList(newList)
                                        newList = Nothing
                                    End If
                                Case StringTable.GetString(120319)
                                    dtp.TemplateGuid = n1.InnerText
                                ' Unrecognised child names are logged at level 3 and otherwise
                                ' ignored. They do not stop the template from being stored.
                                Case Else
                                    LogService.LogIfEnabled(0, 3, StringTable.GetString(120249) + n1.Name)
                            End Select
                            n1 = n1.NextSibling
                        End While
                    End If
                Next
                ' Starting lCount at Count + 1 ensures the loop body runs at least once. Each pass
                ' removes at most one invalid template, and the loop ends when a pass leaves Count
                ' unchanged. For example, 3 templates with 1 invalid: 4≠3 removes one, then 3≠2
                ' finds none, then 2=2 exits.
                Dim lCount As Integer = ServiceState2.DeviceMap.Count + 1
                Dim remove As QUALAVEX.clsDetectionTemplate
                While lCount <> ServiceState2.DeviceMap.Count
                    lCount = ServiceState2.DeviceMap.Count
                    remove = Nothing
                    For Each ddt As QUALAVEX.clsDetectionTemplate In ServiceState2.DeviceMap
                        If (ddt.TemplateValid = False) Then
                            remove = ddt
                            Exit For
                        End If
                    Next
                    If (remove IsNot Nothing) Then
                        ServiceState2.DeviceMap.RemoveObject(remove.TemplateId)
                    End If
                End While
            Catch ex As Exception
                LogService.LogIfEnabled(0, 1, StringTable.GetString(120226) + ex.Message)
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same mark-and-sweep as SyncDetectionTemplates, applied to SessionMap. Here child names are
    ''' lowercased, and the rule list is rebuilt from the nested elements of the rule container.
    ''' </summary>
    Public Sub SyncCollectionTemplates(ByVal templateNodes As Xml.XmlNodeList)
        SyncLock ServiceState2.SessionMap
            Dim node, n1, n2 As Xml.XmlNode
            Dim uid As Integer
            Dim dt As QUALAVEX.clsCollectionTemplateRule
            Dim ctp As QUALAVEX.clsCollectionTemplate
            Try
                For Each ct As QUALAVEX.clsCollectionTemplate In ServiceState2.SessionMap
                    ct.TemplateValid = False
                Next
                For Each n As Xml.XmlNode In templateNodes
                    node = n
                    n1 = node.Item(StringTable.GetString(119989))
                    If n1 IsNot Nothing Then
                        ' CInt throws on bad identifier text and aborts the sync before the sweep,
                        ' leaving every unmentioned template still marked invalid.
                        uid = CInt(n1.InnerText)
                        ctp = DirectCast(ServiceState2.SessionMap.FindObject(uid), QUALAVEX.clsCollectionTemplate)
                        If ctp Is Nothing Then
                            ctp = New QUALAVEX.clsCollectionTemplate(uid)
                            ServiceState2.SessionMap.AddObject(ctp, ctp.TemplateId)
                        End If
                        ctp.TemplateValid = True
                        n1 = node.FirstChild
                        While n1 IsNot Nothing
                            Select Case n1.Name.ToLower
                                ' The identifier child is consumed by an empty case, and unknown
                                ' names fall through with no log, unlike the detection sync.
                                Case StringTable.GetString(31693)
                                Case StringTable.GetString(120179)
                                    ctp.CollectionGuid = n1.InnerText
                                Case StringTable.GetString(120385)
                                    ctp.DeviceGuid = n1.InnerText
                                Case StringTable.GetString(120444)
                                    ctp.TemplateName = n1.InnerText
                                Case StringTable.GetString(120425)
                                    ' Any non-zero number sets the flag. For example, "2" gives
                                    ' True and "0" gives False, while non-numeric text throws and
                                    ' aborts the sync.
                                    ctp.IsLevelStop = CInt(n1.InnerText) <> 0
                                Case StringTable.GetString(120423)
                                    ctp.IsSubLevel = CInt(n1.InnerText) <> 0
                                Case StringTable.GetString(120338)
                                    ctp.CustomTableName = n1.InnerText
                                Case StringTable.GetString(120334)
                                    ctp.Indexes = n1.InnerText
                                Case StringTable.GetString(120326)
                                    ctp.RetrieveMethod = CInt(n1.InnerText)
                                Case StringTable.GetString(120374)
                                    ' As in the detection sync, GetElementsByTagName also matches
                                    ' nested descendants, not only direct children.
                                    Dim nodeList As Xml.XmlNodeList = DirectCast(n1, Xml.XmlElement).GetElementsByTagName(StringTable.GetString(14033))
                                    If (nodeList IsNot Nothing) Then
                                        Dim newList As New List(Of QUALAVEX.clsCollectionTemplateRule)
                                        For Each req As Xml.XmlNode In nodeList
                                            dt = New QUALAVEX.clsCollectionTemplateRule(0)
                                            n2 = req.FirstChild
                                            While n2 IsNot Nothing
                                                ' Most rule fields use CInt or CBool, so one
                                                ' malformed value throws and stops the whole sync.
                                                ' The rule list is then never handed to the
                                                ' template.
                                                Select Case n2.Name.ToLower
                                                    Case StringTable.GetString(31693)
                                                        dt.CollectionTemplateId = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120360)
                                                        dt.RuleNum = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120352)
                                                        dt.GetName = n2.InnerText
                                                    Case StringTable.GetString(120536)
                                                        dt.GetCode = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120528)
                                                        dt.RuleArg1 = n2.InnerText
                                                    Case StringTable.GetString(120533)
                                                        dt.RuleArg2 = n2.InnerText
                                                    Case StringTable.GetString(120526)
                                                        dt.RuleArg3 = n2.InnerText
                                                    Case StringTable.GetString(120515)
                                                        dt.RuleArg4 = n2.InnerText
                                                    Case StringTable.GetString(120516)
                                                        dt.CheckInterval = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120566)
                                                        dt.HistoryInterval = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120550)
                                                        ' CBool accepts "True"/"False" and numeric text,
                                                        ' where any non-zero number gives True. Other text
                                                        ' throws.
                                                        dt.IsActive = CBool(n2.InnerText)
                                                    Case StringTable.GetString(120479)
                                                        dt.ParseAs = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120471)
                                                        dt.ParseSupport = n2.InnerText
                                                    Case StringTable.GetString(120448)
                                                        dt.RequiredSnmpVersion = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120508)
                                                        dt.MonitorInterval = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120492)
                                                        dt.comparisonOperator = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120659)
                                                        dt.comparisonValue = n2.InnerText
                                                    Case StringTable.GetString(120643)
                                                        dt.useExpression = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120701)
                                                        dt.alertID = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120685)
                                                        dt.alertStyleID = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120600)
                                                        dt.ticketCategoryID = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120587)
                                                        dt.reportCategoryID = CInt(n2.InnerText)
                                                    Case StringTable.GetString(120634)
                                                        dt.scriptToRunID = CInt(n2.InnerText)
                                                End Select
                                                n2 = n2.NextSibling
                                            End While
                                            newList.Add(dt)
                                        Next
                                        ctp.SynchornizeTemplateRequirementList(newList)
                                        newList = Nothing
                                    End If
                            End Select
                            n1 = n1.NextSibling
                        End While
                    End If
                Next
                ' Same one-removal-per-pass sweep as in SyncDetectionTemplates, so the loop ends
                ' on the first pass that removes nothing.
                Dim lCount As Integer = ServiceState2.SessionMap.Count + 1
                Dim remove As QUALAVEX.clsCollectionTemplate
                While lCount <> ServiceState2.SessionMap.Count
                    lCount = ServiceState2.SessionMap.Count
                    remove = Nothing
                    For Each ctr As QUALAVEX.clsCollectionTemplate In ServiceState2.SessionMap
                        If (ctr.TemplateValid = False) Then
                            remove = ctr
                            Exit For
                        End If
                    Next
                    If (remove IsNot Nothing) Then
                        ServiceState2.SessionMap.RemoveObject(remove.TemplateId)
                    End If
                End While
            Catch ex As Exception
                ' Errors are logged at level 1 and swallowed, so the caller gets no indication of
                ' a partial sync.
                LogService.LogIfEnabled(0, 1, StringTable.GetString(120630) + ex.Message)
            End Try
        End SyncLock
    End Sub
    Private Sub BackgroundWork()
    End Sub
    ''' <summary>
    ''' IsBackground lets the process exit without waiting for this thread. No reference to the
    ''' thread is kept, so it cannot be joined or stopped from here.
    ''' </summary>
    Public Sub StartBackgroundThread()
        Dim thd As New Threading.Thread(AddressOf BackgroundWork)
        thd.IsBackground = True
        thd.Priority = Threading.ThreadPriority.BelowNormal
        thd.Start()
    End Sub
    Private Sub LowPriorityWork()
    End Sub
    ''' <summary>
    ''' Same settings as StartBackgroundThread, with the properties set in a different order before
    ''' Start. Nothing depends on that order.
    ''' </summary>
    Public Sub StartLowPriorityThread()
        Dim thd As New Threading.Thread(AddressOf LowPriorityWork)
        thd.Priority = Threading.ThreadPriority.BelowNormal
        thd.IsBackground = True
        thd.Start()
    End Sub
    ''' <summary>
    ''' The path is BasePath plus a table string plus fileName, expanded by ExpandEvvaLinPath.
    ''' Passing False to the StreamWriter overwrites any existing file. Failures close the writer
    ''' and are dropped without a log entry.
    ''' </summary>
    Public Sub WriteTextFile(ByVal fileName As String, ByVal content As String)
        Dim sr As IO.StreamWriter = Nothing
        Try
            sr = New IO.StreamWriter(SystemTasks.ExpandEvvaLinPath(QUALAVEX.Settings.BasePath + StringTable.GetString(37746) + fileName), False)
            sr.Write(content)
            sr.Close()
        Catch ex As Exception
            Try
                If sr IsNot Nothing Then sr.Close()
            Catch
            End Try
            sr = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns True and sets content only when the whole file was read. On any failure content
    ''' keeps the value the caller passed in, and the error is logged.
    ''' </summary>
    Public Function TryReadTextFile(ByVal fileName As String, ByRef content As String) As Boolean
        Dim sr As IO.StreamReader = Nothing
        Dim fileText As String = ""
        Dim success As Boolean = False
        Try
            ' The path comes from a format string filled with BasePath and fileName. The second
            ' StreamReader argument, False, turns off byte-order-mark detection.
            sr = New IO.StreamReader(SystemTasks.ExpandEvvaLinPath(String.Format(StringTable.GetString(53653), QUALAVEX.Settings.BasePath, fileName)), False)
            fileText = sr.ReadToEnd()
            sr.Close()
            content = fileText
            success = True
        Catch ex As Exception
            LogService.LogIfEnabled(0, 1, String.Format(StringTable.GetString(120778), fileName, ex.Message))
        End Try
        Return success
    End Function
    ''' <summary>
    ''' Splits on ";" into entries and each entry on "="; only entries with exactly one "=" are
    ''' kept. For example, "a=1;b=2;c;d=x=y" gives {a:1, b:2}.
    ''' </summary>
    Public Function ParseKeyValuePairs(ByVal text As String) As Dictionary(Of String, String)
        Dim pairs As New Dictionary(Of String, String)
        Try
            If Not String.IsNullOrEmpty(text) Then
                For Each kv As String In text.Split(";")
                    Dim kvp() As String = kv.Split("=")
                    If kvp.Length = 2 Then
                        ' Dictionary.Add throws on a repeated key. The Catch then ends parsing and
                        ' returns the pairs collected before the duplicate.
                        pairs.Add(kvp(0), kvp(1))
                    End If
                Next
            End If
        Catch
        End Try

        Return pairs
    End Function
    ''' <summary>
    ''' -1 returns a fixed table string. Other values are scaled by 100000 TimeSpan ticks of 100 ns
    ''' each, so each unit is 10 ms. For example, 100 gives 10,000,000 ticks, and the result is
    ''' "00:00:01".
    ''' </summary>
    Public Function FormatTicksAsTimeSpan(ByVal ticks As Long) As String
        If ticks = -1 Then Return StringTable.GetString(2560)
        Dim ts As New TimeSpan(ticks * 100000L)
        Return ts.ToString()
    End Function
    ''' <summary>
    ''' Resolves host through DNS, falling back to parsing host as a literal IP. It then sends an
    ''' ARP request for each address, and because every pass overwrites mac, the last address's
    ''' result is returned. Failures return an empty string.
    ''' </summary>
    Public Function ResolveMacAddress(ByVal host As String) As String
        Dim mac As String = String.Empty
        Dim ip As Net.IPHostEntry = Nothing
        Try
            ip = Net.Dns.GetHostEntry(host)
        Catch ex As Exception
            LogService.LogIfEnabled(5, 3, String.Format(StringTable.GetString(120814), ex.Message))
        End Try
        Try
            ' When the DNS lookup failed, host is tried as an IP literal. If IPAddress.Parse
            ' throws, the second Catch logs it and the method returns the empty string.
            If ip Is Nothing Then
                ip = New Net.IPHostEntry
                ip.AddressList = New Net.IPAddress() {Net.IPAddress.Parse(host)}
            End If
            For Each addr As Net.IPAddress In ip.AddressList
                Dim entry(3) As String
                entry(1) = addr.ToString()
                ' Only the first six bytes are formatted. BitConverter.ToString writes them as
                ' hyphen-separated uppercase hex pairs, for example "00-1A-2B-3C-4D-5E".
                Dim macRet(6) As Byte
                Dim macLen As Integer = macRet.Length
                MiriTix.Utilities.LibWrap.SendARP(MiriTix.Utilities.LibWrap.inet_addr(addr.ToString()), 0, macRet, macLen)
                Dim macAddr As String = System.BitConverter.ToString(macRet, 0, 6)
                entry(2) = macAddr
                mac = macAddr
            Next
        Catch ex As Exception
            LogService.LogIfEnabled(5, 3, String.Format(StringTable.GetString(116804), ex.Message, host))
        End Try
        Return mac
    End Function
    ''' <summary>
    ''' Nothing leaves RetryCodes unchanged, an empty string clears it to Nothing, and other text
    ''' replaces it. Entries that fail to parse become 0, so "5,x,7" gives {5, 0, 7}, with one slot
    ''' per comma-separated entry.
    ''' </summary>
    Public Sub ParseIntList(ByVal codes As String)
        If (codes Is Nothing) Then
            Exit Sub
        ElseIf (codes.Length = 0) Then
            ServiceState2.RetryCodes = Nothing
        Else
            Dim strArrayCustCodes() As String = codes.Split(",")
            Dim customCodes(strArrayCustCodes.Length - 1) As Integer
            Dim custCode As Integer
            Dim index As Integer = 0

            For Each s As String In strArrayCustCodes
                If (Integer.TryParse(s, custCode)) Then
                    customCodes(index) = custCode
                Else
                    customCodes(index) = 0
                End If
                index += 1
            Next
            ServiceState2.RetryCodes = customCodes
        End If
    End Sub
    Public Sub CopyPublicProperties(ByVal source As Object, ByVal target As Object)
        For Each property_info As System.Reflection.PropertyInfo In source.GetType().GetProperties(System.Reflection.BindingFlags.Public)
        Next
    End Sub
    ''' <summary>
    ''' Each progress entry is written on its own line, joined into one log message. The flag
    ''' chooses between an unconditional log entry and a level-1 conditional one.
    ''' </summary>
    Public Sub LogProgressList(ByVal tracker As QUALAVEX.clsProgressTracker, Optional ByVal reportAsSystemEntry As Boolean = False)
        Dim progress As New System.Text.StringBuilder
        For Each entry In tracker.progress_list
            progress.AppendLine(entry)
        Next
        If (reportAsSystemEntry) Then
            LogService.WriteLogEntry(progress.ToString)
        Else
            LogService.LogIfEnabled(0, 1, progress.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Adds exactly one entry in every case. When the queue already holds entries it is appended in
    ''' the first block and the method returns. Otherwise result is still empty, so the second block
    ''' appends it. The caller's NameValueCollection is stored by reference, not copied.
    ''' </summary>
    Public Function QueueTransmissionRecord(ByVal commandCode As Integer, ByVal values As System.Collections.Specialized.NameValueCollection) As String
        Dim result As String = ""
        SyncLock ServiceState2.ProbeEntries
            If ServiceState2.ProbeEntries.Count > 0 Then
                Dim t As New ProbeEntry
                t.CommandCode = commandCode
                t.Parameters = values
                ServiceState2.ProbeEntries.Add(t)
                result = StringTable.GetString(62062)
            End If
        End SyncLock
        If result.Length > 0 Then
            Return result
        End If
        If result.Length <= 2 Then
            SyncLock ServiceState2.ProbeEntries
                Dim t As New ProbeEntry
                t.CommandCode = commandCode
                t.Parameters = values
                ServiceState2.ProbeEntries.Add(t)
                result = StringTable.GetString(62062)
            End SyncLock
        End If
        Return result
    End Function
    ''' <summary>
    ''' While the queue holds entries and allowQueue is True, the call joins the queue and returns
    ''' Nothing without contacting the server. Otherwise it sends one signed request and turns any
    ''' returned commands into entries on ProbeCommands.
    ''' </summary>
    Public Function SendToServerViaXml(ByVal commandCode As Integer, ByVal values As System.Collections.Specialized.NameValueCollection, Optional ByVal allowQueue As Boolean = True) As QUALAVEX.clsXmlTransmissionDocument
        Dim response As QUALAVEX.clsXmlTransmissionDocument = Nothing
        Dim queued As Boolean = False
        If (allowQueue) Then
            SyncLock ServiceState2.ProbeEntries
                ' Queuing happens only when entries are already waiting. This keeps requests in
                ' order behind earlier ones that are still pending.
                If (ServiceState2.ProbeEntries.Count > 0) Then
                    Dim entry As New ProbeEntry
                    LogService.LogIfEnabled(0, 2, StringTable.GetString(116785) + commandCode.ToString())
                    entry.CommandCode = commandCode
                    entry.Parameters = New Collections.Specialized.NameValueCollection
                    ' The values are copied into a new collection, so later changes by the caller
                    ' do not alter the queued entry.
                    For Each key As String In values.Keys
                        entry.Parameters.Add(key, values(key))
                    Next
                    ' When the queue holds more than 50 entries the oldest is dropped before
                    ' appending. Once it reaches 51 it stays at 51: 51 becomes 50 after the drop,
                    ' then 51 after the add.
                    If (ServiceState2.ProbeEntries.Count > 50) Then
                        ServiceState2.ProbeEntries.RemoveAt(0)
                    End If
                    ServiceState2.ProbeEntries.Add(entry)
                    queued = True
                End If
            End SyncLock
        End If
        If queued Then
            Return response
        End If
        Try
            Dim request As New QUALAVEX.clsXmlTransmissionDocument
            Dim enc As New MeldeLix.Utilities.EvvaLinSecurity(CStr(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.SvrPass)))
            Dim timestamp As String
            Dim counter As Integer = 0
            Dim rawResponse As String
            Dim readableResponse As String
            request.CreateRequestNodes()
            request.SetMetaDataComputerId(CType(DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID), Object), String))
            request.SetMetaDataVersion(CommandBuilder.EncodeValue(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major & StringTable.GetString(34036) & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor))
            request.SetMetaDataClientId(CType(DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ClientId), Object), String))
            request.SetMetaDataLocationId(CType(DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.LocationId), Object), String))
            request.SetMetaDataCommandCode(commandCode.ToString())
            ' Whole seconds since the Unix epoch in UTC, rounded to the nearest second by
            ' Convert.ToInt64. The same string is hashed into the password below and sent
            ' alongside the request.
            timestamp = Convert.ToInt64((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds).ToString()
            Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                ' The password field is the Base64 SHA-256 of the timestamp text, encrypted with
                ' the server password from settings. It therefore changes every second, and the
                ' server can check it against the timestamp sent with it.
                request.SetMetaDataPassword(enc.Encrypt(Convert.ToBase64String(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(timestamp)))))
            End Using
            Dim stFlags As Integer = 0
            ' Bit 1 of the status flags carries the paused state. No other bits are set here.
            If (ServiceState2.IsPaused) Then
                stFlags = stFlags Or 1
            End If
            request.SetMetaDataStatusFlags(stFlags)
            request.AddStatusToRequest(StringTable.GetString(116931), ServiceState2.ServicePath)
            ' Count is read before the lock and checked again inside it. Events queued by
            ' AddSystemEvent are sent oldest first, at most 10 per request, and the rest wait for
            ' later requests.
            If ServiceState2.ProbeEvents.Count > 0 Then
                SyncLock ServiceState2.ProbeEvents
                    While counter < 10 And (ServiceState2.ProbeEvents.Count > 0)
                        Dim e As QUALAVEX.clsBranoViaEvent = ServiceState2.ProbeEvents(0)
                        ServiceState2.ProbeEvents.RemoveAt(0)
                        counter += 1
                        request.AddEventToRequest(e.EventText, e.EventLevel, e.EventDate)
                    End While
                End SyncLock
            End If
            request.AddNamedValueCollectionToRequest(values)
            ' When tracking is on, the outgoing XML is recorded before sending, and the readable
            ' response is recorded below. The final flag tells requests (True) from responses
            ' (False).
            If QUALAVEX.BranoViaLibrary.BranoViaSystem.transmissionTracking Then
                SyncLock QUALAVEX.BranoViaLibrary.BranoViaSystem.transmissionList
                    QUALAVEX.BranoViaLibrary.BranoViaSystem.transmissionList.AddLast(New QUALAVEX.clsTransmissionTracker(request.XmlDoc.OuterXml, commandCode, True))
                End SyncLock
            End If
            Dim x As New System.Collections.Specialized.NameValueCollection
            x.Set(StringTable.GetString(116978), timestamp)
            x.Add(StringTable.GetString(116972), request.ConvertToEncodedString())
            ' The encoded request is sent together with the timestamp. The text passed with it is
            ' built from table strings, the computer ID and the encoded request length.
            rawResponse = CommandBuilder.SendRequest(x, StringTable.GetString(98358) + CType(DirectCast(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID), Object), String) & StringTable.GetString(62798) & x(StringTable.GetString(116972)).Length)
            ' A response of two characters or fewer is treated as failure. The request is then
            ' queued with the caller's original values collection and Nothing is returned, which
            ' makes later calls queue behind it.
            If rawResponse.Length > 2 Then
                readableResponse = QUALAVEX.clsXmlTransmissionDocument.ConvertServerResponseToReadableString(rawResponse)
                If QUALAVEX.BranoViaLibrary.BranoViaSystem.transmissionTracking Then
                    SyncLock QUALAVEX.BranoViaLibrary.BranoViaSystem.transmissionList
                        QUALAVEX.BranoViaLibrary.BranoViaSystem.transmissionList.AddLast(New QUALAVEX.clsTransmissionTracker(readableResponse, commandCode, False))
                    End SyncLock
                End If
                response = New QUALAVEX.clsXmlTransmissionDocument
                response.ParseServerReturnString(readableResponse)
                ' Each child of the commands node becomes one command. Its ID and code use
                ' TryParse, so bad text leaves 0, and parameters are decoded from the third
                ' recognised child.
                If response.CommandsNode IsNot Nothing Then
                    Dim commandNode As Xml.XmlNode = response.CommandsNode.FirstChild
                    While commandNode IsNot Nothing
                        Dim command As New QUALAVEX.clsProbeCommand
                        Dim child As Xml.XmlNode = commandNode.FirstChild
                        While child IsNot Nothing
                            Select Case child.Name
                                Case StringTable.GetString(58461)
                                    Integer.TryParse(child.InnerText, command.CommandId)
                                Case StringTable.GetString(58455)
                                    Integer.TryParse(child.InnerText, command.CommandCode)
                                Case StringTable.GetString(58447)
                                    command.DecodeParameters(child.InnerText)
                            End Select
                            child = child.NextSibling
                        End While
                        SyncLock ServiceState2.ProbeCommands
                            ServiceState2.ProbeCommands.Add(command)
                        End SyncLock
                        commandNode = commandNode.NextSibling
                    End While
                    ' The command nodes are cleared after being moved to ProbeCommands, so the
                    ' returned document no longer contains them.
                    response.CommandsNode.RemoveAll()
                End If
            Else
                SyncLock ServiceState2.ProbeEntries
                    Dim t As New ProbeEntry
                    LogService.LogIfEnabled(0, 2, String.Format(StringTable.GetString(116889), commandCode))
                    t.CommandCode = commandCode
                    t.Parameters = values
                    ServiceState2.ProbeEntries.Add(t)
                    Return (Nothing)
                End SyncLock
            End If
        Catch ex As Exception
            LogService.LogIfEnabled(0, 1, StringTable.GetString(117085) + ex.Message)
            Return Nothing
        End Try

        Return response
    End Function
    ''' <summary>
    ''' Only the pause branch records LastUpdate. The other branch returns before reaching it.
    ''' </summary>
    Public Sub SetServiceFlags(ByVal pause As Boolean)
        Select Case pause
            Case True
                ServiceState2.IsElevated = False
                ServiceState2.IsPaused = True
                Exit Select
            Case Else
                ' In both branches IsElevated is set to the opposite of IsPaused.
                ServiceState2.IsElevated = True
                ServiceState2.IsPaused = False
                Exit Sub
        End Select

        ServiceState2.LastUpdate = Date.Now
    End Sub
    ''' <summary>
    ''' Maps the listed comparators to table strings. Any other value returns an empty string.
    ''' </summary>
    Public Function ComparatorToText(ByVal comparator As MeldeLix.Constants.modEnums.Comparors) As String
        Dim result As String = ""
        Select Case comparator
            Case MeldeLix.Constants.modEnums.Comparors.NotEqualTo
                result = StringTable.GetString(117118)
            Case MeldeLix.Constants.modEnums.Comparors.Contains
                result = StringTable.GetString(117117)
            Case MeldeLix.Constants.modEnums.Comparors.EqualTo
                result = StringTable.GetString(117104)
            Case MeldeLix.Constants.modEnums.Comparors.GreaterThan
                result = StringTable.GetString(117111)
            Case MeldeLix.Constants.modEnums.Comparors.LessThan
                result = StringTable.GetString(117098)
            Case MeldeLix.Constants.modEnums.Comparors.LessThanEqualTo
                result = StringTable.GetString(117097)
        End Select

        Return result
    End Function
    ''' <summary>
    ''' The event is logged at its own level and queued. SendToServerViaXml later removes queued
    ''' events, up to 10 per request.
    ''' </summary>
    Public Sub AddSystemEvent(ByVal eventText As String, ByVal level As QUALAVEX.clsBranoViaEvent.ProbeEventLevel)
        Dim e As New QUALAVEX.clsBranoViaEvent(eventText, level)
        LogService.LogIfEnabled(0, level, eventText)
        SyncLock ServiceState2.ProbeEvents
            ServiceState2.ProbeEvents.Add(e)
        End SyncLock
    End Sub
    Public Function GetComputerIdSetting() As Integer
        'Returns the computer id setting
        'with -1 = no settings
        'and -2 = no computer id entry
        If QUALAVEX.Settings.GlobalSettings Is Nothing Then
            Return -1
        ElseIf Not QUALAVEX.Settings.GlobalSettings.ContainsKey(EvvaLin.Interfaces.GSettings.ID) Then
            Return -2
        Else
            ' CInt throws when the stored ID is not numeric. The -1 and -2 codes cover only a
            ' missing settings table or a missing key.
            Return CInt(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.ID))
        End If
    End Function

End Module
