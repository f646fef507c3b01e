Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Friend Module SettingsHelper

    ''' <summary>
    ''' Flips the chosen global setting between True and False, or sets it to forcedEnabledState
    ''' when forceEnabled is set, then returns a message string with the new value. Failures are
    ''' logged and returned as a message rather than thrown.
    ''' </summary>
    Friend Function ApplyGlobalSetting(ByVal mSettingIndex As EvvaLin.Interfaces.GSettings, Optional ByRef mRestartConfig As Integer = 0, Optional ByVal forceEnabled As Boolean = False, Optional ByVal forcedEnabledState As Boolean = True) As String
        Try
            If forceEnabled Then
                QUALAVEX.Settings.GlobalSettings(mSettingIndex) = forcedEnabledState
            ElseIf CBool(QUALAVEX.Settings.GlobalSettings(mSettingIndex)) Then
                QUALAVEX.Settings.GlobalSettings(mSettingIndex) = False
            Else
                QUALAVEX.Settings.GlobalSettings(mSettingIndex) = True
            End If
            ' Setting the next deferred full refresh five minutes in the past makes it already due
            ' when next checked.
            Diagnostics2.NextDeferredFullRefresh.SetValue(Now.AddMinutes(-5))
            ' The ByRef restart flag is cleared on every successful path.
            mRestartConfig = 0
            Select Case mSettingIndex
                Case EvvaLin.Interfaces.GSettings.scripting_enabled
                    ' Four named settings each get their own message prefix, and any other setting
                    ' falls to Case Else. Example: scripting_enabled that was True becomes False,
                    ' so the result ends in "False".
                    Return StringTable.GetString(137788) & (CBool(QUALAVEX.Settings.GlobalSettings(mSettingIndex))).ToString
                Case EvvaLin.Interfaces.GSettings.tickets_enabled
                    Return StringTable.GetString(137945) & (CBool(QUALAVEX.Settings.GlobalSettings(mSettingIndex))).ToString
                Case EvvaLin.Interfaces.GSettings.assets_enabled
                    Return StringTable.GetString(137933) & (CBool(QUALAVEX.Settings.GlobalSettings(mSettingIndex))).ToString
                Case EvvaLin.Interfaces.GSettings.network_monitors_enabled
                    Return StringTable.GetString(137961) & (CBool(QUALAVEX.Settings.GlobalSettings(mSettingIndex))).ToString
                Case Else
                    ' Here the Boolean is joined by & directly, which also yields its text form.
                    Return StringTable.GetString(137864) & CBool(QUALAVEX.Settings.GlobalSettings(mSettingIndex))
            End Select
        Catch ex As Exception
            ' The trace records the setting's enum name along with every argument.
            Diagnostics2.Log.WriteTraceException(ex, StringTable.GetString(137871), New Object() {[Enum].GetName(GetType(EvvaLin.Interfaces.GSettings), mSettingIndex), mRestartConfig, forceEnabled, forcedEnabledState})
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, StringTable.GetString(138092) & ex.Message)
            Return StringTable.GetString(138008) & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds Diagnostics2.aryGlobalSettings from the split text, choosing a branch by the
    ''' settings_refreshed flag and the length of mValue. It returns a message string, or an empty
    ''' string on error or when no branch returns.
    ''' </summary>
    Friend Function LoadQueueFromText(ByVal mValue As String, Optional ByRef mRestartConfig As Integer = 0) As String
        Try
            ' Empty input while the flag is set only clears the flag and leaves the list
            ' untouched.
            If CBool(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.settings_refreshed)) AndAlso mValue.Length = 0 Then
                QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.settings_refreshed) = False
                mRestartConfig = 0
                Return StringTable.GetString(138044)
            ElseIf Not CBool(QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.settings_refreshed)) AndAlso mValue.Length > 1 Then
                ' IndexOf > 0 needs the separator after the first character, so a separator at
                ' position 0, or none at all, falls through to the final Return "".
                If mValue.IndexOf(StringTable.GetString(40801)) > 0 Then
                    ' A suffix, with one token replaced by the separator, is appended before
                    ' splitting, so the list ends with its extra elements.
                    Dim varData() As String = Split(mValue & StringTable.GetString(138029).Replace(StringTable.GetString(35341), StringTable.GetString(40801)), StringTable.GetString(40801))
                    Diagnostics2.aryGlobalSettings = New ArrayList
                    Diagnostics2.aryGlobalSettings.AddRange(varData)
                    QUALAVEX.Settings.GlobalSettings(EvvaLin.Interfaces.GSettings.settings_refreshed) = True
                    ' The updater runs as a background thread so it does not keep the process
                    ' alive, and the one-second sleep gives it time to start before returning.
                    Diagnostics2.thdSettingsUpdater = New Threading.Thread(AddressOf Diagnostics2.threadSettingsUpdater)
                    Diagnostics2.thdSettingsUpdater.Priority = Threading.ThreadPriority.Normal
                    Diagnostics2.thdSettingsUpdater.IsBackground = True
                    Diagnostics2.thdSettingsUpdater.Start()
                    Threading.Thread.Sleep(1000)
                    mRestartConfig = 0
                    Return StringTable.GetString(138295)
                End If
            Else
                ' Reached when the flag is set and input is non-empty, or the flag is clear and
                ' input has at most one character. serverOnline is True only while the list is
                ' rebuilt.
                Diagnostics2.serverOnline = True
                Dim varData() As String = Split(mValue & StringTable.GetString(138029).Replace(StringTable.GetString(35341), StringTable.GetString(40801)), StringTable.GetString(40801))
                Diagnostics2.aryGlobalSettings = New ArrayList
                Diagnostics2.aryGlobalSettings.AddRange(varData)
                Diagnostics2.serverOnline = False
                mRestartConfig = 0
                Return StringTable.GetString(138276)
            End If
        Catch ex As Exception
            Diagnostics2.Log.WriteTraceException(ex, StringTable.GetString(138442), New Object() {mValue, mRestartConfig})
            AgentMaintenance.LogTraced(AgentConstants.LogSection.Generic, AgentConstants.LogLevel.Errors, StringTable.GetString(138092) & ex.Message)
            Return ""
        End Try
        ' Reached only when the flag is clear and the separator check fails.
        Return ""
    End Function
End Module
