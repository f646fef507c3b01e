Imports MeldeLix.Utilities
Imports QUALAVEX
Imports QUALAVEX.Classes.Security
Imports Xunit

Public Class SettingsCryptoTests

    <Fact>
    Public Sub LegacyCryptorKeysTheComputerPasswordWithTheServerPassword()
        Dim serverEncrypted As String = New EvvaLinSecurity("30700").Encrypt("server secret")
        Dim computerEncrypted As String = New EvvaLinSecurity("server secret").Encrypt("computer secret")
        Dim cryptor As New LegacyRemoteAgentSettingsCryptor(serverEncrypted, computerEncrypted, Nothing)
        Assert.Equal("server secret", cryptor.SystemPassword)
        Assert.Equal("computer secret", cryptor.ComputerPassword)
        Assert.Equal("a|b", cryptor.Decrypt(cryptor.Encrypt("a|b")))
        Dim result As String = "unchanged"
        Assert.False(cryptor.TryDecrypt("not encrypted", result))
        Assert.Equal("unchanged", result)
    End Sub

    <Fact>
    Public Sub FactoryTakesJanusOnlyForJanusValuesWhereWindowsReportsNoVersion()
        Dim factory As New RemoteAgentSettingsCryptorFactory(New LogErrorModuleWrapper(), New RemoteAgent.Service.UtilityFunctions())
        Dim serverEncrypted As String = New EvvaLinSecurity("30700").Encrypt("server secret")
        Assert.IsType(Of LegacyRemoteAgentSettingsCryptor)(factory.CreateRemoteAgentSettingsCryptor(serverEncrypted, "", ""))
        ' A Janus value goes to the Janus cryptor, whose native library is not to be had here.
        Dim janusValue As String = New String("a"c, 32) & "Q"
        Assert.True(factory.IsValueInJanusFormat(janusValue))
        Assert.Throws(Of NullReferenceException)(Function() factory.CreateRemoteAgentSettingsCryptor(janusValue, "", ""))
    End Sub

End Class
