' Sends a status report to the server as named parameters, then passes the server's reply to
' QUALAVEX.AgentCommands.ProcessIncomingCommands so that any commands in the reply are handled.
' Any exception is logged rather than thrown. A second routine formats the Server, Port,
' LocationID and ID settings into one string, hashes it, and returns the hex digest paired with
' the ID, so the result changes when any of those four settings changes.
Imports EvvaLin.Interfaces

Module AgentStatusReporter
  Public LastRunTimes(5) As Date

  Public Sub SendStatusReport(status As Integer, commandCount As Integer, identifier As String)
    Dim parameters = New Collections.Specialized.NameValueCollection
    Try
      parameters.Add(StringTable.fmf(98207), status.ToString())

      If commandCount > 0 Then
        parameters.Add(StringTable.fmf(125047), StringTable.fmf(34978))
        ' The count is sent reduced by one. For example, 3 is sent as 2 and 1 is sent as 0. A zero
        ' or negative count takes the Else branch instead.
        parameters.Add(StringTable.fmf(125034), Math.Max(commandCount - 1, 0).ToString())
      Else
        parameters.Add(StringTable.fmf(125047), StringTable.fmf(37704))
        parameters.Add(StringTable.fmf(125034), StringTable.fmf(37704))
      End If

      parameters.Add(StringTable.fmf(98194), identifier)

      Dim data As String = CommandBuilder.SendInfo(15, parameters, "")
      Dim outParams As Collections.Generic.List(Of String) = Nothing
      QUALAVEX.AgentCommands.ProcessIncomingCommands(data, outParams)
      parameters = Nothing
    Catch ex As Exception
      ' The exception's source and message are written to the log, and the report is silently
      ' dropped.
      AgentMaintenance.WriteLog(String.Format(StringTable.fmf(98198), ex.Source, ex.Message), False, False)
    End Try
  End Sub

  Public Function BuildSettingsFingerprint() As String
    Dim settingsText As String = String.Format(StringTable.fmf(98239), QUALAVEX.Settings.GlobalSettings(GSettings.Server), QUALAVEX.Settings.GlobalSettings(GSettings.Port), QUALAVEX.Settings.GlobalSettings(GSettings.LocationID), QUALAVEX.Settings.GlobalSettings(GSettings.ID))
    Dim checksum As String = Nothing
    Dim hasher As New MeldeLix.Utilities.EvvaLinHash
    hasher.ComputeHash(Text.Encoding.UTF8.GetBytes(settingsText))
    checksum = BitConverter.ToString(hasher.GetDigestBytes()).Replace(StringTable.fmf(48089), "")
    Return String.Format(StringTable.fmf(94301), checksum, QUALAVEX.Settings.GlobalSettings(GSettings.ID))
  End Function
End Module
