Namespace QUALAVEX
    ''' <summary>
    ''' The probe's local copies of what the server sent. SaveSettings(NetworkDevices) writes the
    ''' device list to strCacheFileNetworkDevices in the base folder, a line "id,address,name" per
    ''' device.
    ''' </summary>
    Public NotInheritable Class clsLocalSettings
        Public Const NetworkDevices As Integer = 64

        Public Shared Sub SaveSettings(ByVal which As Integer)
            If (which And NetworkDevices) = 0 Then Return
            Dim lines As New List(Of String)
            SyncLock listFoundDevices
                For Each device As clsMonitoredDevice In listFoundDevices
                    lines.Add(String.Join(",", device.UniqueIdentifier, device.IPAddress, device.DisplayName))
                Next
            End SyncLock
            IO.File.WriteAllLines(IO.Path.Combine(SystemTasks.ExpandEvvaLinPath(Settings.BasePath), strCacheFileNetworkDevices), lines)
        End Sub
    End Class
End Namespace
