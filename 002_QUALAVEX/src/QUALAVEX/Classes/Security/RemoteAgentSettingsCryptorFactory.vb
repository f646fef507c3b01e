Imports MeldeLix.Utilities

Namespace QUALAVEX.Classes.Security
    ''' <summary>
    ''' Returns appropriate crypto instance given agent's operating system.
    ''' </summary>
    Public Class RemoteAgentSettingsCryptorFactory
        Implements QUALAVEX.Interfaces.Security.IRemoteAgentSettingsCryptorFactory

        Private logger As ILogErrorModuleWrapper
        Private utilityHelper As RemoteAgent.Service.Interfaces.IUtilityFunctions
        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="logger">ILogErrorModuleWrapper instance to which all logger calls are made.</param>
        ''' <param name="utilityHelper">Utility functions used to read the operating system version.</param>
        Public Sub New(ByVal logger As ILogErrorModuleWrapper, ByVal utilityHelper As RemoteAgent.Service.Interfaces.IUtilityFunctions)
            Me.logger = logger
            Me.utilityHelper = utilityHelper
        End Sub

        ''' <summary>
        ''' Returns appropriate crypto instance given agent's operating system.
        ''' </summary>
        ''' <param name="encryptedSystemPassword">The server password, encrypted with some key.</param>
        ''' <param name="encryptedComputerPassword">The computer password, encrypted with the server password (which serves as the key).</param>
        ''' <param name="key">The key.</param>
        Public Function CreateRemoteAgentSettingsCryptor(encryptedSystemPassword As String, encryptedComputerPassword As String, key As String) As Interfaces.Security.IRemoteAgentSettingsCryptor Implements Interfaces.Security.IRemoteAgentSettingsCryptorFactory.CreateRemoteAgentSettingsCryptor
            Dim crypto As QUALAVEX.Interfaces.Security.IRemoteAgentSettingsCryptor

            ' Any major version of 6 or higher always gets the Janus-based cryptor, whatever
            ' format the passwords use.
            If (utilityHelper.GetOSVersion().Major >= 6) Then
                'Vista+ : Use Janus.Cryptography.RemoteAgentSettingsCrypto
                logger.LogEvent("detected os as vista+", True, False)
                crypto = New RemoteAgentSettingsCryptor(encryptedSystemPassword, encryptedComputerPassword, key)
            Else
                ' Only the system password's format is checked; the computer password is assumed
                ' to match it.
                If IsValueInJanusFormat(encryptedSystemPassword) Then

                    logger.LogEvent("Legacy crypto password detected as janus, present", True, False)
                    crypto = New RemoteAgentSettingsCryptor(encryptedSystemPassword, encryptedComputerPassword, key)
                Else
                    'Anything under Vista: Use Security.EvvaLinSecurity for correct encrypt/decrypt
                    logger.LogEvent("XP and below: EvvaLinCryptor", True, False)
                    crypto = New LegacyRemoteAgentSettingsCryptor(encryptedSystemPassword, encryptedComputerPassword, key)
                End If
            End If
            Return crypto
        End Function

        ''' <summary>
        ''' Encrypts the server password if it is not already in Janus Crypto Format (IsValueInJanusFormat)
        ''' </summary>
        Public Function FormatServerPasswordForCryptoUse(serverPassword As String) As String Implements Interfaces.Security.IRemoteAgentSettingsCryptorFactory.FormatServerPasswordForCryptoUse
            Dim ApiCrypto As EvvaLinSecurity
            Dim pw As String = Nothing

            ' Values already in the 33-character Janus form are returned as they are.
            If (IsValueInJanusFormat(serverPassword)) Then
                Return serverPassword
            Else
                ApiCrypto = New EvvaLinSecurity("30700")


                Try
                    ' The test is a heuristic: if the legacy crypto turns the value into non-empty
                    ' text, the value is taken to be encrypted already.
                    pw = ApiCrypto.Decrypt(serverPassword)
                Catch ex As Exception
                    'throws various errors when the value is not encrypted
                End Try

                If Not String.IsNullOrEmpty(pw) Then
                    Return serverPassword
                Else
                    ' Reached for plain text and also for Nothing or empty input, since those
                    ' decrypt to nothing.
                    Return ApiCrypto.Encrypt(serverPassword)
                End If
            End If
        End Function

        ''' <summary>
        ''' Encrypts the computer password if it is not already in Janus Crypto Format (IsValueInJanusFormat).
        ''' Assumes the server password is encrypted with the legacy crypto.
        ''' </summary>
        Public Function FormatComputerPasswordForCryptoUse(computerPassword As String, serverPassword As String) As String Implements Interfaces.Security.IRemoteAgentSettingsCryptorFactory.FormatComputerPasswordForCryptoUse
            Dim api As EvvaLinSecurity
            Dim pw As String = Nothing
            If (IsValueInJanusFormat(computerPassword)) Then
                Return computerPassword
            Else
                ' If the server password is Janus, the computer password comes back unchanged,
                ' even if it is plain text.
                If (IsValueInJanusFormat(serverPassword)) Then


                    Return computerPassword
                End If

                api = New EvvaLinSecurity("30700")
                Try
                    pw = api.Decrypt(serverPassword)
                Catch ex As Exception
                    'not encrypted correctly this is really forbidden
                End Try

                ' Without a decrypted server password there is no key, so the value is returned
                ' unencrypted.
                If String.IsNullOrEmpty(pw) Then
                    Return computerPassword
                End If

                ' The computer password is keyed by the decrypted server password, as in
                ' LegacyRemoteAgentSettingsCryptor.ComputerPassword.
                api = New EvvaLinSecurity(pw)
                Dim computerPw As String = Nothing


                Try
                    computerPw = api.Decrypt(computerPassword)
                Catch ex As Exception
                    'throws various errors when the value is not encrypted
                End Try

                ' Unlike the server password check, an empty decrypt result counts as already
                ' encrypted; only a thrown error leads to encryption.
                If computerPw IsNot Nothing Then
                    Return computerPassword
                Else
                    Return api.Encrypt(computerPassword)
                End If
            End If
        End Function

        ''' <summary>
        ''' Regex check of string.
        ''' </summary>
        ''' <param name="value">String to check</param>
        ''' <returns>True if string matches, false otherwise.</returns>
        Public Function IsValueInJanusFormat(value As String) As Boolean Implements Interfaces.Security.IRemoteAgentSettingsCryptorFactory.IsValueInJanusFormat
            If String.IsNullOrEmpty(value) Then
                Return False
            Else
                ' Matches exactly 33 characters: 32 ASCII letters or digits followed by an
                ' uppercase Q. A lowercase q or 31 characters before it fail.
                Return New Text.RegularExpressions.Regex("^[a-zA-Z0-9]{32}Q$").IsMatch(value)
            End If
        End Function
    End Class
End Namespace
