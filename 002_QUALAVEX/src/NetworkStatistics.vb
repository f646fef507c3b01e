Imports MiriTix.Utilities

Module NetworkStatistics
    ''' <summary>
    ''' Swaps the two low-order bytes so a port stored in network byte order reads as a host number:
    ''' 36895 gives 36895 \ 256 + (36895 Mod 256) * 256 = 144 + 31 * 256 = 8080, and 20480 gives 80
    ''' + 0 = 80.
    ''' </summary>
    Private Function ReverseShort(ByRef value As Integer) As Integer
        Dim result As Integer
        Try
            result = value \ 256 + (value Mod 256) * 256
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, String.Format("Failed to convert port {1}: {0}", ex.Message, value))
            result = 0
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Picks one interface and records its gateway, first IPv4 address and MAC in GlobalSettings,
    ''' with the MAC also kept in Settings.SavedMac. Both passes use only the first interface that
    ''' qualifies, because each one leaves its loop after writing.
    ''' </summary>
    Public Sub CaptureGatewayInfo()
        Try
            For Each interf As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                If (interf.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up) Then
                    Dim interfProps As Net.NetworkInformation.IPInterfaceProperties = interf.GetIPProperties
                    If (interfProps.GatewayAddresses.Count <> 0) Then
                        If (interfProps.GatewayAddresses.Item(0).Address.ToString <> "0.0.0.0") Then
                            QUALAVEX.Settings.GlobalSettings.Item(EvvaLin.Interfaces.GSettings.GATEWAY) = interfProps.GatewayAddresses.Item(0).Address.ToString
                            Dim addr As Net.NetworkInformation.UnicastIPAddressInformation
                            For Each addr In interfProps.UnicastAddresses
                                ' Only IPv4 addresses qualify; if the interface has none,
                                ' IpAddress keeps whatever value it already held.
                                If addr.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                    QUALAVEX.Settings.GlobalSettings.Item(EvvaLin.Interfaces.GSettings.IpAddress) = addr.Address.ToString
                                    Exit For
                                End If
                            Next
                            QUALAVEX.Settings.SavedMac = interf.GetPhysicalAddress.ToString
                            QUALAVEX.Settings.GlobalSettings.Item(EvvaLin.Interfaces.GSettings.LastLocalMac) = QUALAVEX.Settings.SavedMac
                            Exit For
                        End If
                    End If
                End If
            Next

            If String.IsNullOrEmpty(DirectCast(QUALAVEX.Settings.GlobalSettings.Item(EvvaLin.Interfaces.GSettings.IpAddress), String)) Then
                For Each netI As Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                    If (netI.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up) Then
                        Dim AdapProps As Net.NetworkInformation.IPInterfaceProperties = netI.GetIPProperties
                        If (AdapProps.GatewayAddresses.Count > 0) Then
                            QUALAVEX.Settings.GlobalSettings.Item(EvvaLin.Interfaces.GSettings.GATEWAY) = AdapProps.GatewayAddresses.Item(0).Address.ToString
                        End If

                        For Each addr As Net.NetworkInformation.UnicastIPAddressInformation In AdapProps.UnicastAddresses
                            If addr.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                QUALAVEX.Settings.GlobalSettings.Item(EvvaLin.Interfaces.GSettings.IpAddress) = addr.Address.ToString
                                Exit For
                            End If
                        Next
                        ' The MAC is saved even when this interface had no IPv4 address.
                        QUALAVEX.Settings.SavedMac = netI.GetPhysicalAddress.ToString
                        QUALAVEX.Settings.GlobalSettings.Item(EvvaLin.Interfaces.GSettings.LastLocalMac) = QUALAVEX.Settings.SavedMac
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Error getting gateway address." & ex.Message)
        End Try
    End Sub

    Public Function GetDnsServers() As String
        Dim retDNS As String = ""

        Try
            For Each NI As Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                If (NI.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up AndAlso NI.GetIPProperties.GatewayAddresses.Count > 0) Then
                    If (NI.GetIPProperties.GatewayAddresses.Item(0).Address.ToString <> "0.0.0.0") Then
                        retDNS = Net.Dns.GetHostName & "|" & NI.GetIPProperties.DnsSuffix & "|"

                        For Each DNSS As Net.IPAddress In NI.GetIPProperties.DnsAddresses
                            ' IPv6 DNS servers are left out, so an interface with only IPv6
                            ' servers yields just the host name and suffix.
                            If (DNSS.AddressFamily = Net.Sockets.AddressFamily.InterNetwork) Then
                                retDNS = retDNS & DNSS.ToString & "|"
                            End If
                        Next
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Error getting DNS data." & ex.Message)
        End Try

        Return retDNS
    End Function

    ''' <summary>
    ''' Turns cumulative interface byte counters into per-second rates in kilobytes. On Windows the
    ''' non-loopback rows of the interface table are summed into Down and Up, which are ByRef and
    ''' added to with +=, so any value the caller passes in becomes part of the total. On other
    ''' hosts the passed values are used as the totals unchanged. The Static locals keep the
    ''' previous totals and sample time between calls.
    ''' </summary>
    Public Sub SampleTrafficRates(ByRef Down As Long, ByRef Up As Long)
        Try
            Static LastInternetTest As DateTime
            Static LastUpload As Int64, LastDownload As Int64

            If CompatibilityChecker.IsCompat(MeldeLix.Constants.modEnums.Compatiblity.ISWindows) Then
                Dim DataPtr As IntPtr = Nothing
                Dim DataSize As UInt32 = Nothing
                ' Called first with a null buffer only to learn the table size; any code other
                ' than 122 from this call counts as failure, and the second call must return 0.
                Dim ret As Integer = LibWrap.GetIfTable(IntPtr.Zero, DataSize, False)
                Dim row As MIB_IFROW
                Try
                    If (ret = 122) Then
                        DataPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(Convert.ToInt32(DataSize))
                        ret = LibWrap.GetIfTable(DataPtr, DataSize, False)
                    Else
                        Throw New ComponentModel.Win32Exception(ret)
                    End If

                    If (ret <> 0) Then
                        Throw New ComponentModel.Win32Exception(ret)
                    Else
                        ' The buffer starts with an Int32 row count followed by that many
                        ' MIB_IFROW records laid end to end, so RowPtr begins past the count and
                        ' steps by the marshalled row size.
                        Dim NumEntries As Integer = Runtime.InteropServices.Marshal.ReadInt32(DataPtr)
                        Dim RowPtr As Integer = DataPtr.ToInt32 + Runtime.InteropServices.Marshal.SizeOf(GetType(Integer))
                        For i As Integer = 1 To NumEntries
                            row = CType(Runtime.InteropServices.Marshal.PtrToStructure(New IntPtr(RowPtr), GetType(MIB_IFROW)), MIB_IFROW)
                            ' MIB_IF_TYPE_LOOPBACK = 24
                            If (Convert.ToInt32(row.dwType) <> 24) Then
                                ' Each counter is divided by 1024 before summing, so totals are
                                ' whole kilobytes and any remainder under 1 KB per interface is
                                ' dropped.
                                Down += (Convert.ToInt64(row.dwInOctets) \ 1024)
                                Up += (Convert.ToInt64(row.dwOutOctets) \ 1024)
                            End If
                            RowPtr += Runtime.InteropServices.Marshal.SizeOf(GetType(MIB_IFROW))
                        Next
                        RowPtr = 0
                        row = Nothing
                    End If
                Catch ex As Exception
                    ' The failure is logged and not rethrown, so the rate step below still runs on
                    ' whatever had been summed.
                    AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Failed to read the interface table." & ex.Message)
                Finally
                    ' The pointer stays zero when the sizing call failed, so it is freed only
                    ' after an allocation.
                    If (DataPtr.ToInt32 <> 0) Then Runtime.InteropServices.Marshal.FreeHGlobal(DataPtr)
                    DataSize = 0
                    ret = 0
                    DataPtr = Nothing
                End Try
            End If

            ' Comparing a DateTime with Nothing tests for its default value, so this branch runs
            ' on the first call: it stores the totals as a baseline and reports zero, because no
            ' interval exists yet.
            If (LastInternetTest = Nothing) Then
                LastDownload = Down : LastUpload = Up
                LastInternetTest = Now
                Up = 0 : Down = 0
                Exit Sub
            ElseIf (LastDownload > Down Or LastUpload > Up) Then
                LastDownload = Down : LastUpload = Up
                LastInternetTest = Now
                Up = 0 : Down = 0
                Exit Sub
            Else
                Dim DiffD As Int64
                Dim DiffU As Int64
                Const DefaultDiv As Int64 = 1

                ' Get Old Values
                DiffU = Up - LastUpload
                DiffD = Down - LastDownload

                ' Record Last
                LastDownload = Down : LastUpload = Up

                ' Modify Current
                Dim Div As Double = Math.Max(DefaultDiv, Now.Subtract(LastInternetTest).TotalSeconds)
                LastInternetTest = Now
                ' Div is the elapsed time floored at 1 second, which avoids dividing by zero, and
                ' CType rounds it to the nearest whole number. Example: baseline Down 1000 KB, now
                ' 1600 KB, 3.2 s elapsed gives Div 3 and Down = 600 \ 3 = 200 KB/s.
                Up = DiffU \ CType(Div, Int64)
                Down = DiffD \ CType(Div, Int64)
            End If
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Failed to retrieve bandwidth information." & ex.Message)
            ' Any failure outside the table read reports zero rates but leaves the Static baseline
            ' as it was.
            Up = 0 : Down = 0
        End Try
    End Sub

    ''' <summary>
    ''' Lists listening TCP ports and bound UDP ports as one string. Each TCP port is followed by
    ''' ";" and each UDP port by ";U" with nothing after it, for example "80;443;53;U137;U".
    ''' Non-Windows hosts get "0;", and a failure partway returns whatever was gathered before it.
    ''' </summary>
    Public Function GetOpenPorts() As String
        Dim retVal As String = "0;"

        If CompatibilityChecker.IsCompat(MeldeLix.Constants.modEnums.Compatiblity.ISWindows) Then
            '// NOTE: Current limits ports to 10,000
            Dim buffer0 As IntPtr = System.IntPtr.Zero
            Try
                retVal = ""
                Dim int_buffer_len As Integer
                ' The first call passes a zero pointer only to learn the required length in
                ' int_buffer_len; the second call fills the buffer allocated to that length.
                LibWrap.GetTcpTable(buffer0, int_buffer_len, True)
                buffer0 = Runtime.InteropServices.Marshal.AllocHGlobal(int_buffer_len)
                LibWrap.GetTcpTable(buffer0, int_buffer_len, True)

                Dim mib As _MIB_TCPROW
                Dim mibT As _MIB_UDPROW
                Dim index As Integer
                ' The row count is worked out from the buffer length rather than read from the
                ' table: the 4-byte count at its start is subtracted, the rest is divided by the
                ' row size, and the result is rounded up.
                For index = 0 To CInt(System.Math.Ceiling(CDbl(int_buffer_len - 4) / CDbl(Runtime.InteropServices.Marshal.SizeOf(GetType(_MIB_TCPROW))))) - 1
                    Dim lngPortPtr As New IntPtr(buffer0.ToInt32 + 4 + (index * Runtime.InteropServices.Marshal.SizeOf(GetType(_MIB_TCPROW))))
                    mib = New _MIB_TCPROW()
                    mib.dwLocalAddr = 0
                    mib.dwState = 0
                    mib.dwLocalPort = 0
                    mib.dwRemoteAddr = 0
                    mib.dwRemotePort = 0

                    mib = CType(Runtime.InteropServices.Marshal.PtrToStructure(lngPortPtr, GetType(_MIB_TCPROW)), _MIB_TCPROW)
                    ' Only LISTEN rows are kept, and a port already in the list, the first one
                    ' included, is not added again.
                    If (mib.dwState = CInt(MeldeLix.Constants.modEnums.MIB_TCP_STATE.MIB_TCP_STATE_LISTEN)) Then
                        Try
                            ' Wrapping both the list and the candidate in ";" makes the search
                            ' match whole entries. With retVal "80;443;", the text ";80;443;"
                            ' contains ";80;", but port 8 searches for ";8;" and is not found.
                            If ((";" & retVal).IndexOf(";" & CStr(ReverseShort(mib.dwLocalPort)) & ";") = -1) Then
                                retVal = retVal & CStr(ReverseShort(mib.dwLocalPort)) & ";"
                            End If
                        Catch
                            ' If the search throws, the port is appended without the duplicate
                            ' check.
                            retVal = retVal & CStr(ReverseShort(mib.dwLocalPort)) & ";"
                        End Try
                    End If
                Next index

                int_buffer_len = 0
                Runtime.InteropServices.Marshal.FreeHGlobal(buffer0)
                ' Setting buffer0 to zero after the free means the Finally block's FreeHGlobal,
                ' which does nothing for a zero pointer, cannot release the TCP buffer a second
                ' time.
                buffer0 = IntPtr.Zero
                LibWrap.GetUdpTable(buffer0, int_buffer_len, True)
                buffer0 = Runtime.InteropServices.Marshal.AllocHGlobal(int_buffer_len)
                LibWrap.GetUdpTable(buffer0, int_buffer_len, True)
                For index = 0 To CInt(System.Math.Ceiling(CDbl(int_buffer_len - 4) / CDbl(Runtime.InteropServices.Marshal.SizeOf(GetType(_MIB_UDPROW))))) - 1
                    Dim lngPortPtrT As New IntPtr(buffer0.ToInt32 + 4 + (index * Runtime.InteropServices.Marshal.SizeOf(GetType(_MIB_UDPROW))))
                    mibT = New _MIB_UDPROW()
                    mibT.dwLocalAddr = 0
                    mibT.dwLocalPort = 0
                    mibT = CType(Runtime.InteropServices.Marshal.PtrToStructure(lngPortPtrT, GetType(_MIB_UDPROW)), _MIB_UDPROW)
                    ' Replacing each U with "U;" splits the joined entries for the search:
                    ' "53;U137;U" becomes "53;U;137;U;", so ";137;U" is found whole. TCP entries
                    ' never end in ";U", so a UDP port equal to a listening TCP port is still
                    ' added.
                    Try
                        ' UDP ports are kept only if they are between 1 and 10000 and not already
                        ' listed with the ";U" suffix, which the next entry follows directly.
                        If (((";" & retVal.Replace("U", "U;")).IndexOf(";" & CStr(ReverseShort(mibT.dwLocalPort)) & ";U") = -1) AndAlso ReverseShort(mibT.dwLocalPort) <= 10000 AndAlso ReverseShort(mibT.dwLocalPort) > 0) Then
                            retVal += CStr(ReverseShort(mibT.dwLocalPort)) & ";U"
                        End If
                    Catch ex As Exception
                        retVal += CStr(ReverseShort(mibT.dwLocalPort)) & ";U"
                    End Try
                Next
                mibT = Nothing
                int_buffer_len = 0
                mib = Nothing
                index = 0
            Catch ex As Exception
                AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Failed to get list of open ports." & ex.Message)
            Finally
                Runtime.InteropServices.Marshal.FreeHGlobal(buffer0)
                buffer0 = Nothing
            End Try
        End If

        Return retVal
    End Function

    Public Function GetGatewaySubnetMask() As String
        Dim retVal As String = ""

        Try
            If CompatibilityChecker.IsCompat(MeldeLix.Constants.modEnums.Compatiblity.ISWindows) Then
                Dim g_lst As String = CStr(QUALAVEX.Settings.GlobalSettings.Item(EvvaLin.Interfaces.GSettings.GATEWAY))
                Dim ptrSize As Integer = Nothing
                ' Passing Nothing asks only for the size; 0 and 111 are the only codes accepted
                ' from this call, and any other code ends the lookup.
                Dim retCode As Integer = MiriTix.Utilities.LibWrap.GetAdaptersInfo(Nothing, ptrSize)
                If ((retCode <> 0) And (retCode <> 111)) Then
                    Return "0.0.0.0"
                End If
                ' VB array bounds are inclusive, so New Byte(ptrSize) creates ptrSize + 1 bytes.
                Dim ptr As Byte() = New Byte(ptrSize) {}
                ' The records link to each other by addresses inside ptr, so it stays pinned until
                ' the walk ends.
                Dim pinned As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(ptr, Runtime.InteropServices.GCHandleType.Pinned)
                Dim adapInfo As MiriTix.Utilities.IPAdapterInfo = Nothing
                retCode = MiriTix.Utilities.LibWrap.GetAdaptersInfo(ptr, ptrSize)
                If (retCode <> 0) Then
                    pinned.Free()
                    adapInfo = Nothing
                    ptr = Nothing
                    Return "0.0.0.0"
                End If
                ' Only the first record is copied into the managed structure here; each later
                ' record is reached through the NextPointer address held in the one before it.
                MiriTix.Utilities.LibWrap.CopyMemoryIPAdapterInfo(adapInfo, ptr, Runtime.InteropServices.Marshal.SizeOf(adapInfo))
                Dim ptr_i_p As IntPtr = Nothing
                Do ' loop get all 
                    ' The match is an exact string comparison, so the saved gateway must be in the
                    ' same text form that the adapter record holds.
                    If adapInfo.GatewayList.IPAddressString = g_lst Then
                        retVal = adapInfo.IPAddressList.IPMaskString
                        Exit Do
                    Else

                        ptr_i_p = adapInfo.NextPointer
                        ' A zero NextPointer marks the last record and ends the loop, with retVal
                        ' still empty if nothing matched.
                        If (ptr_i_p <> IntPtr.Zero) Then
                            MiriTix.Utilities.LibWrap.CopyMemoryIPAdapterInfoP(adapInfo, ptr_i_p, Runtime.InteropServices.Marshal.SizeOf(adapInfo))
                        End If
                    End If
                Loop While (ptr_i_p <> IntPtr.Zero)

                ' release resources
                pinned.Free()
                g_lst = Nothing
                ptrSize = Nothing
                ptr = Nothing
                adapInfo = Nothing
                ptr_i_p = Nothing
            End If
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, "Failed to get list of open ports." & ex.Message)
            Return "0.0.0.0"
        End Try

        Return retVal
    End Function


End Module
