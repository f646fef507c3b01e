Imports EvteNo.Classes
Imports EvteNo.Classes.Models.Configuration
Imports Xunit

Public Class EvteNoTests

    <Theory>
    <InlineData("localhost:8080", "https://localhost:8080")>
    <InlineData("http://Agents.example.com", "https://agents.example.com")>
    <InlineData("agents.example.com:8443", "https://agents.example.com:8443")>
    <InlineData("https://a.example.com|a.example.com|b.example.com:81", "https://a.example.com|https://b.example.com:81")>
    Public Sub ServerValueGetsHttpsAndDropsRepeats(raw As String, expected As String)
        Assert.Equal(expected, New ServerConnectionInfo(raw).ServerValue)
    End Sub

    <Fact>
    Public Sub ServersTakesEntriesWithoutId()
        Dim info As New ServerConnectionInfo()
        info.Servers = New List(Of ServerConnectionInfoEntry) From {
            New ServerConnectionInfoEntry With {.ServerUrl = "b.example.com", .Rank = 1},
            New ServerConnectionInfoEntry With {.ServerUrl = "localhost:8080", .Rank = 0}}
        Assert.Equal("https://localhost:8080|https://b.example.com", info.ServerValue)

        info.PromoteServer(info.Servers(1).Id)
        Assert.Equal("https://b.example.com|https://localhost:8080", info.ServerValue)
    End Sub

End Class
