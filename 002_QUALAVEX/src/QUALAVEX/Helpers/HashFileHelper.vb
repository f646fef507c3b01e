Imports QUALAVEX.Enums

Namespace QUALAVEX.Helpers
Public Class HashFileHelper : Implements IHashFileHelper
    Private ReadOnly _logger As ILogErrorModuleWrapper

    Public Sub New(logger As ILogErrorModuleWrapper)
        _logger = logger
    End Sub

    Public Function GetPluginHashListToUse(computerPluginHashList As List(Of String), globalPluginHashList As List(Of String)) As List(Of String) Implements IHashFileHelper.GetPluginHashListToUse
        Dim usedHashes As List(Of String)
        Dim whichHashesUsed As String
        ' The computer's own list is used only when it has at least one entry and its first entry
        ' is non-empty; otherwise the global list is taken as is, even if it is empty.
        If computerPluginHashList.Count <= 0 OrElse computerPluginHashList(0).Length <= 0 Then
            usedHashes = globalPluginHashList
            whichHashesUsed = "global plugin hash list"
        Else
            usedHashes = computerPluginHashList
            whichHashesUsed = "plugin hash file(s) downloaded by computer"
        End If

        ' A lowercased copy is both logged as one semicolon-joined string and returned, so the
        ' caller never receives the original casing.
        Dim allHashesLower = usedHashes.Select(Function(x) x.ToLower()).ToList()
        Dim allHashesStringLower = String.Join(";", allHashesLower.ToArray)

        _logger.LogAgentEvent(0, EventLogEntryType.Information, $"Using {whichHashesUsed} for plugin approval list. Hashes: [{allHashesStringLower}]")
        Return allHashesLower
    End Function

    Public Function GetOverrideValueFromHashList(pluginHashes As List(Of String)) As HashCheckOverride Implements IHashFileHelper.GetOverrideValueFromHashList
        ' An empty list is treated like an explicit approve-all override rather than as nothing
        ' approved.
        If pluginHashes.Count = 0 Then
            _logger.LogAgentEvent(0, EventLogEntryType.Warning, "No plugin hashes found. Allowing all hashes and NOT performing any checks against them.")
            Return HashCheckOverride.ApproveAll
        End If

        ' Only the first entry decides the override, after lowercasing. A list such as [someHash,
        ' AllDeniedHash] therefore yields PerformCheck.
        Dim pluginHashLower = pluginHashes(0).ToLower()
        Dim logEntry As String
        Dim hashOverrideValue As HashCheckOverride
        Select Case pluginHashLower
            Case AllApprovedHash
                logEntry = $"Override all hashes detected. Allowing all hashes and NOT performing any checks against them."
                hashOverrideValue = HashCheckOverride.ApproveAll
            ' An empty first entry approves everything, the same outcome as an empty list.
            Case ""
                logEntry = $"Empty hash detected. Allowing all hashes as a result and NOT performing any checks against them."
                hashOverrideValue = HashCheckOverride.ApproveAll
            Case AllDeniedHash
                logEntry = $"Override ""deny all hashes"" detected. Denying all hashes."
                hashOverrideValue = HashCheckOverride.DenyAll
            Case Else
                'No override value found, no log entry
                Return HashCheckOverride.PerformCheck
        End Select

        ' Every override outcome is logged as a Warning, approve-all included, since each one
        ' disables or bypasses the normal per-hash check.
        _logger.LogAgentEvent(0, EventLogEntryType.Warning, logEntry)
        Return hashOverrideValue
    End Function
End Class
End Namespace
