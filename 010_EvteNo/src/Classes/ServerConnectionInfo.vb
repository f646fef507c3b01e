' Keeps an ordered list of server addresses, with each entry keyed by a Guid and ordered by its
' Rank. Both the pipe-separated text form and assigned entry lists are normalized: the address is
' lowercased, any http or https prefix is removed, and https is added back. One entry at a time
' can be moved to the front or to the back while the other ranks stay contiguous. NextRank records
' the highest rank handed out, and demotion relies on it to place an entry last.
Namespace Classes
Namespace Models.Configuration
<Serializable()>
Public Class ServerConnectionInfoEntry
	Public ServerUrl As String
	Public Rank As Int32
	Public Id As Guid
End Class
End Namespace


Public Class ServerConnectionInfo
    Private Servers_ As Dictionary(Of Guid, Models.Configuration.ServerConnectionInfoEntry)
    ''' <summary>
    ''' Highest rank assigned by the last parse or list assignment; DemoteServer treats it as the
    ''' last position.
    ''' </summary>
    Private NextRank As Integer = 0
	Public Sub New()
		Servers_ = New Dictionary(Of Guid, Models.Configuration.ServerConnectionInfoEntry)()
	End Sub
    Public Sub New(rawValue As String)
        Servers_ = ParseString(rawValue)
    End Sub
    Public Property ServerValue() As String
        Get
            If (Servers_ Is Nothing) Then
                Return String.Empty
            ElseIf (Servers_.Count = 0) Then
                Return String.Empty
            Else
                ' Entries are joined in rank order, so parsing this text again keeps the same
                ' order but gives every entry a new Id.
                Return String.Join("|", (From s In Servers_.Values Order By s.Rank Select s.ServerUrl).ToArray())
            End If
        End Get
        Set(value As String)
            Servers_ = ParseString(value)
        End Set
    End Property
    Public Property Servers() As List(Of Models.Configuration.ServerConnectionInfoEntry)
        Get
            Return (From e In Servers_.Values Order By e.Rank).ToList()
        End Get
        Set(value As List(Of Models.Configuration.ServerConnectionInfoEntry))
            Servers_ = New Dictionary(Of Guid, Models.Configuration.ServerConnectionInfoEntry)()
            If value Is Nothing Then
                NextRank = 0
                Return
            ElseIf (value.Count = 0) Then
                NextRank = 0
                Return
            Else
                ' Starting at -1 gives the first kept entry rank 0 and leaves NextRank at the last
                ' rank used.
                NextRank = -1
            End If

            Dim knownServers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each server In (From e In value Order By e.Rank)
                Dim serverUrl = server.ServerUrl.ToLower().Replace("https://", String.Empty).Replace("http://", String.Empty)
                serverUrl = ServerProtocol(serverUrl)

                If knownServers.Add(serverUrl) Then
                    NextRank += 1
                    server.ServerUrl = serverUrl
                    server.Rank = NextRank
                    If server.Id = Guid.Empty Then server.Id = Guid.NewGuid()
                    Servers_.Add(server.Id, server)
                End If
            Next

        End Set
    End Property
    Private Function ParseString(raw As String) As Dictionary(Of Guid, Models.Configuration.ServerConnectionInfoEntry)
		Dim result As New Dictionary(Of Guid, Models.Configuration.ServerConnectionInfoEntry)()
        If String.IsNullOrEmpty(raw) Then
            Return result
        Else
            raw = raw.ToLower().Replace("https://", String.Empty).Replace("http://", String.Empty)
            If InStr(raw, "|") > 0 Then
                'Have a list
                Dim distinctServers = (From s In raw.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries) Select ServerProtocol(s)).Distinct()
                NextRank = -1
                For Each srv In distinctServers
                    NextRank += 1
                    Dim srvid = Guid.NewGuid()
                    result.Add(srvid, New Models.Configuration.ServerConnectionInfoEntry() With {.ServerUrl = srv, .Rank = NextRank, .Id = srvid})
                Next
            Else
                result = New Dictionary(Of Guid, Models.Configuration.ServerConnectionInfoEntry)()
                Dim ID = Guid.NewGuid
                result.Add(ID, New Models.Configuration.ServerConnectionInfoEntry() With {.ServerUrl = ServerProtocol(raw), .Rank = 0, .Id = ID})
                NextRank = 0
            End If
        End If
        Return result
    End Function
    Private Function ServerProtocol(server As String) As String
        If server.StartsWith("https://") Then
            Return (server.Replace("https://", "https://"))
        ElseIf server.StartsWith("http://") Then
            Return (server.Replace("http://", "https://"))
        Else
            If (server.StartsWith("https://")) Then
                Return server
            ElseIf (server.StartsWith("localhost")) Then
                Return "https://" + server
            Else
                Return "https://" + server
            End If
        End If
    End Function
	Public Sub PromoteServer(serverId As Guid)
		' Unknown Ids are ignored.
		If Servers_.ContainsKey(serverId) Then
			Dim curEntry = Servers_(serverId)
            If curEntry.Rank = 0 Then
                Return
            End If
            ' Entries ranked ahead of the target each move back by one; for example, A0, B1, C2
            ' with C promoted gives C0, A1, B2.
            For Each srv In Servers_.Values.Where(Function(s) s.Rank < curEntry.Rank)
                srv.Rank += 1
            Next
            curEntry.Rank = 0
		End If
	End Sub
    Public Sub DemoteServer(serverId As Guid)
		If Servers_.ContainsKey(serverId) Then
			Dim curEntry = Servers_(serverId)
            If curEntry.Rank = NextRank Then
                Return
            End If
            ' Entries behind the target each move up by one and the target takes NextRank; for
            ' example, A0, B1, C2 with A demoted gives B0, C1, A2.
            For Each srv In Servers_.Values.Where(Function(s) s.Rank > curEntry.Rank)
                srv.Rank -= 1
            Next
            curEntry.Rank = NextRank
		End If

    End Sub

End Class
End Namespace
