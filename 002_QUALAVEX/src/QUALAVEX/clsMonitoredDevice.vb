Namespace QUALAVEX
    ''' <summary>
    ''' A network device that the probe watches: its address and the SNMP settings SnmpService
    ''' reaches it with. SnmpVersionFlags bit 2 selects v2c, bit 4 v3 (with a user name), neither v1.
    ''' </summary>
    Public Class clsMonitoredDevice
        Public Property UniqueIdentifier As Integer
        Public Property IPAddress As String = ""
        Public Property SnmpVersionFlags As Integer
        Public Property SnmpReadCommunityName As String = ""
        Public Property SnmpWriteCommunityName As String = ""
        Public Property SnmpV3UserName As String = ""
        Public Property SnmpV3AuthorizationMethod As Integer
        Public Property SnmpV3AuthorizationPassword As String = ""
        Public Property SnmpV3EncryptionMethod As Integer
        Public Property SnmpV3EncryptionPassword As String = ""

        ''' <summary>
        ''' Takes the credentials of access: its community for reads and writes, or its v3 user.
        ''' </summary>
        Public Sub SetSnmpAccess(ByVal access As SnmpAccess)
            SnmpVersionFlags = If(access.SnmpVersion = 3, 4, If(access.SnmpVersion = 2, 2, 0))
            SnmpReadCommunityName = access.CommunityName
            SnmpWriteCommunityName = access.CommunityName
            SnmpV3UserName = access.UserName
            SnmpV3AuthorizationMethod = access.AuthMethod
            SnmpV3AuthorizationPassword = access.AuthKey
            SnmpV3EncryptionMethod = access.EncryptMethod
            SnmpV3EncryptionPassword = access.EncryptKey
        End Sub

        ''' <summary>
        ''' What happened with the device, oldest first.
        ''' </summary>
        Public ReadOnly Property Events As New List(Of clsBranoViaEvent)

        Public Sub AddEvent(ByVal probeEvent As clsBranoViaEvent)
            Events.Add(probeEvent)
        End Sub
    End Class
End Namespace
