' Holds one set of SNMP credentials: a community name for versions 1 and 2, or a user with
' authentication and encryption settings for version 3. HasValidSnmpConnectionInfo checks that the
' field the version needs is filled in. GetEncodedAccessString joins the version's fields with
' commas, passes each text field through EvvaLinStringEncode and encrypts the result.
' DecodeAccessString decrypts, splits on commas and decodes the same fields into a new instance,
' so the two must agree on field order.
Imports MeldeLix.Utilities.EvvaLinHash
Imports MeldeLix.Utilities.StringUtilities

Namespace QUALAVEX
Public Class SnmpAccess

    ''' <summary>
    ''' The community SNMP agents answer reads on when none is configured.
    ''' </summary>
    Public Const snmpDefaultCommunity As String = "public"

    ''' <summary>
    ''' New instances start as version 1 with the default community.
    ''' </summary>
    Private m_intVersion As Integer = 1
    Private m_strCommunityName As String = snmpDefaultCommunity
    ''' <summary>
    ''' The method numbers are stored and encoded as plain integers; nothing here checks their
    ''' range.
    ''' </summary>
    Private m_intEncryptMethod As Integer = 0
    Private m_strEncryptKey As String = ""
    Private m_intAuthMethod As Integer = 0
    Private m_strAuthKey As String = ""
    Private m_strUserName As String = ""

    Public Property SnmpVersion() As Integer
        Get
            Return m_intVersion
        End Get
        Set(ByVal value As Integer)
            m_intVersion = value
        End Set
    End Property

    Public Property CommunityName() As String
        Get
            Return m_strCommunityName
        End Get
        Set(ByVal value As String)
            m_strCommunityName = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_strUserName
        End Get
        Set(ByVal value As String)
            m_strUserName = value
        End Set
    End Property

    Public Property EncryptMethod() As Integer
        Get
            Return m_intEncryptMethod
        End Get
        Set(ByVal value As Integer)
            m_intEncryptMethod = value
        End Set
    End Property

    Public Property EncryptKey() As String
        Get
            Return m_strEncryptKey
        End Get
        Set(ByVal value As String)
            m_strEncryptKey = value
        End Set
    End Property

    Public Property AuthMethod() As Integer
        Get
            Return m_intAuthMethod
        End Get
        Set(ByVal value As Integer)
            m_intAuthMethod = value
        End Set
    End Property

    Public Property AuthKey() As String
        Get
            Return m_strAuthKey
        End Get
        Set(ByVal value As String)
            m_strAuthKey = value
        End Set
    End Property

    Sub New()
    End Sub

    Sub New(ByVal argVersion As Integer, argCommunity As String)
        Me.SnmpVersion = argVersion
        Me.CommunityName = argCommunity
    End Sub

    ''' <summary>
    ''' Sets version 3 while CommunityName keeps its default.
    ''' </summary>
    Sub New(ByVal argUser As String, argAuthMethod As Integer, argAuthKey As String, argEncryptMethod As Integer, argEncryptKey As String)
        Me.SnmpVersion = 3
        Me.UserName = argUser
        Me.EncryptMethod = argEncryptMethod
        Me.EncryptKey = argEncryptKey
        Me.AuthMethod = argAuthMethod
        Me.AuthKey = argAuthKey
    End Sub

    ''' <summary>
    ''' Versions 1 and 2 need a non-empty community and version 3 a non-empty user name; any other
    ''' version returns False. A Nothing name throws NullReferenceException instead of returning
    ''' False.
    ''' </summary>
    Public Function HasValidSnmpConnectionInfo() As Boolean

        Dim bResult As Boolean = False

        Select Case SnmpVersion
            Case 1, 2
                bResult = CommunityName.Length > 0
            Case 3
                bResult = UserName.Length > 0
        End Select

        Return bResult

    End Function

    Public Function GetEncodedAccessString() As String

        Dim strResult As String

        Select Case SnmpVersion
            Case 1, 2
                ' For version 2 with community "public", the text before encryption is "2,"
                ' followed by the encoded name.
                strResult = SnmpVersion.ToString & "," & EvvaLinStringEncode(CommunityName)
            Case 3
                ' Six fields in this order: version, user, encrypt method, encrypt key, auth
                ' method, auth key.
                strResult = String.Format("{0},{1},{2},{3},{4},{5}", SnmpVersion, _
                                          EvvaLinStringEncode(UserName), _
                                        EncryptMethod, _
                                        EvvaLinStringEncode(EncryptKey), _
                                        AuthMethod, _
                                        EvvaLinStringEncode(AuthKey))
            Case Else
                ' Unsupported versions still produce an encrypted string, holding this marker
                ' instead of fields.
                strResult = "ERR_NO_CRED"
        End Select

        Return Encrypt(strResult, "", "", "ENCRYPTION_KEY_PLACEHOLDER")

    End Function

    ''' <summary>
    ''' Starts from a default instance, so fields the string does not supply keep their defaults.
    ''' Fewer than two comma-separated fields leave version 1 and "public". A version 3 string with
    ''' fewer than six fields sets only the version, leaving an empty user that
    ''' HasValidSnmpConnectionInfo rejects.
    ''' </summary>
    Public Shared Function DecodeAccessString(argAccessString As String) As SnmpAccess

        Dim scResult As New SnmpAccess
        Dim strElements() As String = Split(Decrypt(argAccessString, "", "ENCRYPTION_KEY_PLACEHOLDER"), ",")

        ' Passing the property ByRef makes VB copy the parsed number back into SnmpVersion after
        ' the call.
        If strElements.Length > 1 AndAlso Integer.TryParse(strElements(0), scResult.SnmpVersion) Then
            Select Case scResult.SnmpVersion
                Case 1, 2
                    scResult.CommunityName = EvvaLinStringDecode(strElements(1))
                Case 3
                    ' Fields beyond the sixth are ignored.
                    If strElements.Length > 5 Then
                        scResult.UserName = EvvaLinStringDecode(strElements(1))
                        ' A method field that is not an integer sets the method to 0 through the
                        ' same ByRef copy-back.
                        Integer.TryParse(strElements(2), scResult.EncryptMethod)
                        scResult.EncryptKey = EvvaLinStringDecode(strElements(3))
                        Integer.TryParse(strElements(4), scResult.AuthMethod)
                        scResult.AuthKey = EvvaLinStringDecode(strElements(5))
                    End If
            End Select
        End If

        Return scResult

    End Function

End Class
End Namespace
