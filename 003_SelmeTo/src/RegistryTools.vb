Imports Microsoft.Win32

Friend Module RegistryTools
    Public Prefix As String = StringTable.awa(16566)

    Public Label As String = RegistryTools.Prefix & StringTable.awa(16544)

    ''' <summary>
    ''' Returns the instance value and sets Prefix, Label and AppState.RegistryLocation. The registry-location
    ''' switch is read only when the instance switch is first.
    ''' </summary>
    Public Function ParseArgs(ByVal e As String()) As String
        Dim str As String = Nothing
        Try
            AppState.RegistryLocation = StringTable.awa(16603)
            ' Substring(2) drops each switch's two-character lead.
            If (e IsNot Nothing AndAlso e.Length > 1 AndAlso e(0).StartsWith(StringTable.awa(16595)) AndAlso e(1).StartsWith(StringTable.awa(16588))) Then
                str = e(0).Substring(2)
                RegistryTools.Prefix = String.Format(StringTable.awa(16585), e(1).Substring(2))
                AppState.RegistryLocation = e(1).Substring(2)
            ElseIf (e IsNot Nothing AndAlso e.Length > 0 AndAlso e(0).StartsWith(StringTable.awa(16595))) Then
                str = e(0).Substring(2)
            Else
                str = StringTable.awa(16639)
            End If
            ' The Substring(2) call throws if str is shorter than two characters; the handler then
            ' restores the default instance and RegistryLocation.
            RegistryTools.Label = String.Format(StringTable.awa(16625), RegistryTools.Prefix, str.Substring(2))
        Catch exception As System.Exception
            str = StringTable.awa(16639)
            RegistryTools.Label = String.Format(StringTable.awa(16625), RegistryTools.Prefix, str.Substring(2))
            AppState.RegistryLocation = StringTable.awa(16603)
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Does nothing if source key e is missing. Errors are swallowed, so a copy may stop partway.
    ''' </summary>
    Public Sub CopyRegistryTree(ByVal e As String, ByVal m As String)
        Try
            Using registryKey As RegistryKey = Registry.LocalMachine.OpenSubKey(e)
                If (registryKey IsNot Nothing) Then
                    Using registryKey1 As RegistryKey = Registry.LocalMachine.CreateSubKey(m)
                        For Each value As String In registryKey.GetValueNames()
                            registryKey1.SetValue(value, registryKey.GetValue(value))
                        Next
                        registryKey1.Close()
                    End Using
                    ' Subkey names are read before the source closes, so recursion never holds the
                    ' parent key open.
                    Dim subKeyNames As String() = registryKey.GetSubKeyNames()
                    registryKey.Close()
                    For Each subKey As String In subKeyNames
                        RegistryTools.CopyRegistryTree(String.Format(StringTable.awa(16617), e, subKey), String.Format(StringTable.awa(16617), m, subKey))
                    Next
                End If
            End Using
        Catch exception As System.Exception
        End Try
    End Sub
End Module
