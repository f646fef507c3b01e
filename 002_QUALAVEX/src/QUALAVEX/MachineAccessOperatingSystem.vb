' Reports facts about the machine's operating system: the pointer width of the current process,
' the version reported by the runtime, and a caption read through the WMI Win32_OperatingSystem
' class. IsOperatingSystemServer searches that caption for the word "server". Query failures are
' logged through the host and replaced by the fixed text "Windows OS".
Imports System.Management

Namespace QUALAVEX
Public Class MachineAccessOperatingSystem
    ''' <summary>
    ''' IntPtr.Size is the pointer width of the current process, so a 32-bit process running on a
    ''' 64-bit system reports 32.
    ''' </summary>
    Public Shared Function GetOperatingSystemBitSize(ByVal rah As IRemoteAgentHost) As Integer
        Select Case IntPtr.Size
            Case 8
                Return 64
            Case Else
                Return 32
        End Select
    End Function

    Public Shared Function GetOperatingSystemVersion(ByVal rah As IRemoteAgentHost) As Version
        Return Environment.OSVersion.Version
    End Function

    Public Shared Function IsOperatingSystemServer(ByVal rah As IRemoteAgentHost) As Boolean
        ' ToLower makes the search case-insensitive; the "Windows OS" fallback answers False.
        Return MachineAccessOperatingSystem.GetOperatingSystem(rah).ToLower.Contains("server")
    End Function

    Public Shared Function GetOperatingSystem(ByVal mah As IRemoteAgentHost) As String
        Try
            Using wmiClass As ManagementClass = New ManagementClass("Win32_OperatingSystem")
                Using instance As ManagementObjectCollection = wmiClass.GetInstances
                    Dim _GoodOS As Boolean = False
                    ' Returns from the first instance whose caption reads without error. After an
                    ' instance that throws, _GoodOS makes the loop skip the rest, and the Using
                    ' disposes each object either way.
                    For Each _obj As ManagementObject In instance
                        Using _obj
                            If _GoodOS Then
                                Continue For
                            End If
                            With _obj
                                Try
                                    Dim tmpOS As String = ""
                                    tmpOS = .Item("Caption").ToString
                                    If (tmpOS.IndexOf(" ") > -1) Then
                                        ' Drops the word before the first space, so a caption
                                        ' "A B C" becomes "B C".
                                        tmpOS = tmpOS.Substring(tmpOS.IndexOf(" ") + 1).Trim
                                    End If
                                    ' The suffix follows the width of the process, as in
                                    ' GetOperatingSystemBitSize, and not that of the system.
                                    If (IntPtr.Size = 8) Then
                                        tmpOS = (tmpOS + " 64bit")
                                    End If
                                    Return tmpOS
                                Catch ex As Exception
                                    mah.LogSectionEvent(1, 1, "Utilities.GetOperatingSystem.Folder : " + ex.Message)
                                End Try
                            End With
                            _GoodOS = True
                        End Using
                    Next
                End Using
            End Using
        Catch ex As Exception
            mah.LogSectionEvent(1, 1, "Utilities.GetOperatingSystem : " + ex.Message)
        End Try
        ' Reached when the query fails, returns no instances, or the first instance's caption
        ' throws.
        Return "Windows OS"
    End Function
End Class
End Namespace
