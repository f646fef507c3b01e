''' <summary>
''' Reads or writes one INI entry described by a pipe-delimited spec, expanding the file path first.
''' Each function wraps its work in DisableWowRedirection and RevertWowRedirection, and turns any
''' exception into a log entry plus a fixed result string. A missing file is skipped without
''' logging.
''' </summary>
Friend Module IniFileHelpers
    Friend Function SetIniValue(ByVal spec As String, Optional ByRef status As Integer = 0) As String
        CompatibilityChecker.DisableWowRedirection()
        Dim result As String
        Try
            ' Fields are path, section, key and, for writes, a value. For example
            ' "a.ini|Main|Port|80" writes Port under Main. A spec with too few fields throws, and
            ' the Catch below handles it.
            Dim parts As String() = spec.Split(New Char() {"|"c})
            Dim fields As String() = parts
            Dim iniPath As String = SystemTasks.ExpandEvvaLinPath(fields(0))
            If System.IO.File.Exists(iniPath) Then
                Dim ini As New MiriTix.Utilities.IniFile(iniPath)
                ini.WriteString(fields(1), fields(2), QUALAVEX.Settings.EvvaLinReplacements(fields(3)))
                ' If the file is absent, status keeps the caller's value, yet the success string
                ' is still returned.
                status = 0
            End If
            result = StringTable.fmf(37896)
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, StringTable.fmf(144940) & spec & StringTable.fmf(40955) & ex.Message)
            result = StringTable.fmf(35449)
        End Try
        ' Runs after both success and a caught failure, so it always pairs with DisableWowRedirection above.
        CompatibilityChecker.RevertWowRedirection()
        Return result
    End Function

    Friend Function GetIniValue(ByVal spec As String, Optional ByRef status As Integer = 0) As String
        CompatibilityChecker.DisableWowRedirection()
        Dim result As String
        Try
            Dim found As String = ""
            Dim parts As String() = spec.Split(New Char() {"|"c})
            Dim fields As String() = parts
            Dim iniPath As String = SystemTasks.ExpandEvvaLinPath(fields(0))
            If System.IO.File.Exists(iniPath) Then
                Dim ini As New MiriTix.Utilities.IniFile(iniPath)
                Dim value As String = ini.GetString(fields(1), fields(2), StringTable.fmf(145117))
                ' A zero-length lookup leaves found empty and status untouched.
                If value.Length > 0 Then
                    found = value
                    status = 0
                End If
            End If
            result = found
        Catch ex As Exception
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, StringTable.fmf(145098) & spec & StringTable.fmf(40955) & ex.Message)
            result = StringTable.fmf(145146)
        End Try
        CompatibilityChecker.RevertWowRedirection()
        Return result
    End Function
End Module
